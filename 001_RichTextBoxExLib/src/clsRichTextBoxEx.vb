' Highlights search keywords inside a RichTextBox by giving matching text a colored background and
' a bold font. Setting Keyword normalizes the input and stores either one quoted phrase or up to
' five space-separated words. ShowKeyword must then be called to apply the highlighting, and it
' builds a regular expression for each entry through HanZenEscape. ShowKeyword adds highlighting
' on top of existing formatting and never removes any; highlights are cleared only when Keyword is
' set to a blank value. AgreementWord matters only for phrase searches, where it limits hits to
' whole tokens.
Imports System.Text.RegularExpressions

Public Class clsRichTextBoxEx
  Inherits RichTextBox

  ''' <summary>
  ''' Caps how many words are kept from one Keyword value; it also matches the number of highlight
  ''' colors, since word index p picks COLOR_KEYWORD(p).
  ''' </summary>
  Const MAX_JK_FREEWORD As Integer = 5

  Private pv_sKeyword(MAX_JK_FREEWORD - 1) As String
  Private pv_bAgreementWord As Boolean = False
  ''' <summary>
  ''' One background color per keyword slot, indexed the same way as pv_sKeyword; phrase mode always
  ''' uses the first color.
  ''' </summary>
  Private COLOR_KEYWORD() As Color = { _
    ColorTranslator.FromOle(RGB(255, 255, 102)), _
    ColorTranslator.FromOle(RGB(160, 255, 255)), _
    ColorTranslator.FromOle(RGB(153, 255, 153)), _
    ColorTranslator.FromOle(RGB(255, 153, 153)), _
    ColorTranslator.FromOle(RGB(255, 102, 255)) _
  }
  ''' <summary>
  ''' Matches one character that is not an ASCII or full-width letter, digit or underscore. Kana,
  ''' kanji and punctuation therefore count as token separators here, unlike with the Unicode-aware
  ''' \b.
  ''' </summary>
  Const TOKEN_CHAR As String = "[^0-9A-Za-z_＿０-９Ａ-Ｚａ-ｚ]"

  Public Property AgreementWord() As Boolean
    'getter
    Get
      Return pv_bAgreementWord
    End Get
    'setter
    Set(ByVal value As Boolean)
      pv_bAgreementWord = value
    End Set
  End Property

  ''' <summary>
  ''' Only stores the keywords; nothing is highlighted until ShowKeyword runs, except that a blank
  ''' value clears all highlighting at once.
  ''' </summary>
  Public WriteOnly Property Keyword() As String
    Set(ByVal value As String)

      Dim i As Integer
      For i = LBound(pv_sKeyword) To UBound(pv_sKeyword)
        pv_sKeyword(i) = ""
      Next

      value = Trim(value.Replace(ChrW(&H3000), " "))
      While 0 < InStr(value, "  ", CompareMethod.Text)
        value = value.Replace("  ", " ")
      End While

      If value = "" Then
        '=====空文字だったら、全部元に戻して処理抜け。

        With Me
          If .TextLength > 0 Then
            .SuspendLayout()
            .HideSelection = True

            .Select(0, .TextLength)
            .SelectionBackColor = .BackColor
            ' Resetting the font to Regular over the whole text also removes the bold that
            ' ShowKeyword applies.
            .SelectionFont = New Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            .Select(0, 0)

            .ResumeLayout()
          End If
        End With

        Exit Property
      End If

      ' A value such as "red cat", surrounded by double quotes, is kept whole with its quotes in
      ' slot 0; ShowKeyword detects phrase mode from those quotes.
      If """" = value.Substring(0, 1) And """" = value.Substring(value.Length - 1, 1) Then
        '=====文字列全体がダブルクォーテーションで括られていたら、「一致検索モード」とする

        'ダブルクォーテーションが全範囲にあったら
        '0番だけ格納
        pv_sKeyword(LBound(pv_sKeyword)) = value

      Else
        ' Split replaces the array, so it may hold fewer than five entries; with the limit, "a b c
        ' d e f" gives five entries, the last being "e f".
        pv_sKeyword = Split(value, " ", MAX_JK_FREEWORD, CompareMethod.Text)

      End If
    End Set
  End Property
  Public Function ShowKeyword() As Boolean

    Dim bPhrase As Boolean

    ' Requiring a length over 1 means a lone quote character is searched as an ordinary word.
    If Len(pv_sKeyword(LBound(pv_sKeyword))) > 1 Then
      If """" = pv_sKeyword(LBound(pv_sKeyword)).Substring(0, 1) And """" = pv_sKeyword(LBound(pv_sKeyword)).Substring(pv_sKeyword(LBound(pv_sKeyword)).Length - 1, 1) Then
        bPhrase = True
        ' The quotes are stripped from the stored entry itself, so a later call without setting
        ' Keyword again searches the same text in word mode, without whole-token checks.
        pv_sKeyword(LBound(pv_sKeyword)) = pv_sKeyword(LBound(pv_sKeyword)).Substring(1, pv_sKeyword(LBound(pv_sKeyword)).Length - 2)
      Else
        bPhrase = False
      End If
    Else
      bPhrase = False
    End If


    With Me
      If .TextLength > 0 Then
        .SuspendLayout()

        Dim sKeyword As String
        If bPhrase Then
          'キーワードリストを正規表現に変換
          sKeyword = pv_sKeyword(LBound(pv_sKeyword))


          If sKeyword <> "" Then
            sKeyword = HanZenEscape(sKeyword, bPhrase)
            .HideSelection = True

            ' Each pass matches against the text from iContSearchStartPos onward, so mth.Index is
            ' relative to that offset and is added back to get a position in the full text.
            If pv_bAgreementWord Then
              Dim sContSearchStr As String = .Text
              Dim iContSearchLen As Integer = .TextLength
              Dim iContSearchStartPos As Integer = 0          ' スタート（連続ヒットに対応）

              Dim iContSearchHitLen As Integer

              Do While iContSearchStartPos < iContSearchLen
                '一つ見つけたら
                Dim mth As Match
                mth = Regex.Match(sContSearchStr.Substring(iContSearchStartPos), sKeyword, RegexOptions.IgnoreCase)

                If mth.Success Then '一致する文字が見つかったら
                  ' The match length shows which alternative of the pattern hit. Keyword length
                  ' means a \b or ^…$ match with no delimiter; two more means a delimiter on each
                  ' side; one more means a delimiter at one end. For example, with "cat" in "a
                  ' cat.", the match is " cat." at index 1 with length 5, so the hit starts at 2
                  ' with length 3.
                  If mth.Length = pv_sKeyword(LBound(pv_sKeyword)).Length Then
                    'ぴったりだったら

                    'スタート
                    iContSearchStartPos = iContSearchStartPos + mth.Index
                    'レングス
                    iContSearchHitLen = mth.Length

                  ElseIf mth.Length = pv_sKeyword(LBound(pv_sKeyword)).Length + 2 Then
                    '先頭がTOKEN_CHAR 末尾がTOKEN_CHAR
                    '先頭の一文字進める
                    iContSearchStartPos = iContSearchStartPos + (mth.Index + 1)
                    '前後の区切り文字二文字分を引く
                    iContSearchHitLen = mth.Length - 2
                  ElseIf mth.Length = pv_sKeyword(LBound(pv_sKeyword)).Length + 1 Then
                    '片方がCR or NullCharだった場合
                    Dim mthB As Match
                    'search開始
                    mthB = Regex.Match(sContSearchStr.Substring(iContSearchStartPos + mth.Index, mth.Length), HanZenEscape(pv_sKeyword(LBound(pv_sKeyword)), False), RegexOptions.IgnoreCase)
                    ' The pattern without boundaries is rerun inside the matched text to find
                    ' where the keyword itself begins, whether the extra character came before or
                    ' after it.
                    If mthB.Success Then
                      '先頭が区切り文字
                      iContSearchStartPos = iContSearchStartPos + (mth.Index + mthB.Index)
                      iContSearchHitLen = mthB.Length
                    Else
                      MessageBox.Show("文字列の解析に不具合がありました。(1)「" & mth.Value & "」")
                      Exit Do
                    End If
                  Else
                    MessageBox.Show("文字列の解析に不具合がありました。(2)「" & mth.Value & "」")
                    Exit Do
                  End If

                Else    '一致する文字が見つからなかったら
                  Exit Do
                End If


                ' Positions are absolute here. After highlighting, the search resumes one
                ' character past the hit, e.g. 2+3+1 = 6 in "a cat.", which ends the loop at the
                ' text length.
                .Select(iContSearchStartPos, iContSearchHitLen)

                .SelectionBackColor = COLOR_KEYWORD(LBound(pv_sKeyword))
                .SelectionFont = New Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)

                '次の検索の準備
                iContSearchStartPos = iContSearchStartPos + (iContSearchHitLen + 1) '１をのぞく区切り文字の分を足す       '検索スタート（連続ヒットに対応）

              Loop

            Else
              ' Without AgreementWord, the phrase is matched anywhere, including inside longer
              ' words.
              Dim mths As MatchCollection
              mths = Regex.Matches(.Text, sKeyword, RegexOptions.IgnoreCase)


              For Each mth As Match In mths
                .Select(mth.Index, mth.Length)
                .SelectionBackColor = COLOR_KEYWORD(LBound(pv_sKeyword))
                .SelectionFont = New Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
              Next
            End If

            .Select(0, 0)
          End If

        Else
          '=====単語単位検索

          '配列の添字がそのまま色番号になる
          Dim p As Integer
          ' Stops at the first empty slot. Each word is matched anywhere in the text, even with
          ' AgreementWord set, because bPhrase is False here.
          For p = LBound(pv_sKeyword) To UBound(pv_sKeyword)
            sKeyword = pv_sKeyword(p)
            If sKeyword = "" Then Exit For
            sKeyword = HanZenEscape(sKeyword, bPhrase)

            Dim mths As MatchCollection
            mths = Regex.Matches(.Text, sKeyword, RegexOptions.IgnoreCase)

            .HideSelection = True

            For Each mth As Match In mths
              .Select(mth.Index, mth.Length)
              .SelectionBackColor = COLOR_KEYWORD(p)
              .SelectionFont = New Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
            Next
            .Select(0, 0)
          Next
        End If

        .ResumeLayout()
      End If
    End With
  End Function

  ''' <summary>
  ''' Each character of sStr becomes a class accepting its half-width and full-width forms in both
  ''' cases, e.g. "a" becomes "[aAａＡ]". Only with bPhrase and AgreementWord both set is the result
  ''' wrapped to match whole tokens.
  ''' </summary>
  Private Function HanZenEscape(ByVal sStr As String, ByVal bPhrase As Boolean) As String

    Dim sTmp As String
    Dim sChr As String
    Dim i As Integer

    sTmp = ""
    For i = 0 To sStr.Length - 1
      sChr = StrConv(sStr.Substring(i, 1), VbStrConv.Narrow, 0).ToLower
      sTmp = sTmp & "[" & Regex.Escape(sChr & sChr.ToUpper & StrConv(sChr, VbStrConv.Wide, 0) & StrConv(sChr.ToUpper, VbStrConv.Wide, 0)) & "]"

    Next

    ' Regex.Escape turns a space into "\ " but leaves U+3000 as it is, so a space yields exactly
    ' this class; the following lines likewise swap the apostrophe and double-quote classes for
    ' ones accepting the ASCII mark or U+2019 / U+201D.
    sTmp = Replace(sTmp, "[\ \ " & ChrW(&H3000) & ChrW(&H3000) & "]", "[\ " & ChrW(&H3000) & "]", 1, -1, CompareMethod.Text) '半角文字と全角文字のスペースを混在検索できるようにする
    sTmp = Replace(sTmp, "[''＇＇]", "['’]", 1, -1, CompareMethod.Text) 'シングルクオテーションも一文字は常に半角か全角かで含める
    sTmp = Replace(sTmp, "[""""" & ChrW(&HFF02) & ChrW(&HFF02) & "]", "[""" & ChrW(&H201D) & "]", 1, -1, CompareMethod.Text) '同上ダブルクオート

    ' The delimiters become part of the match, which is why ShowKeyword compares match lengths
    ' against the keyword length.
    If bPhrase And pv_bAgreementWord Then
      sTmp = "(\b" & sTmp & "\b)|(^" & sTmp & "$)|(^" & sTmp & TOKEN_CHAR & ")|(" & TOKEN_CHAR & sTmp & "$)|(" & TOKEN_CHAR & sTmp & TOKEN_CHAR & ")"
    End If

    HanZenEscape = sTmp
  End Function
End Class
