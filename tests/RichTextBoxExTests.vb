Imports RichTextBoxExLib

' Tests run one at a time: each opens its own Form on the test's thread.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Mono keeps the bold font per character but gives back only the last SelectionBackColor set,
''' so the highlight is read as bold, one character at a time.
''' </summary>
Public Class RichTextBoxExTests
  Implements IDisposable

  Private ReadOnly frm As New Form()
  Private ReadOnly box As New clsRichTextBoxEx()

  Public Sub New()
    box.Dock = DockStyle.Fill
    frm.Controls.Add(box)
    frm.Show()
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    frm.Close()
  End Sub

  Private Function Highlight(ByVal text As String, ByVal keyword As String) As String
    box.Clear()
    box.Text = text
    box.Keyword = keyword
    box.ShowKeyword()
    Return Marks()
  End Function

  ''' <summary>
  ''' "x" for a bold character, "." for a plain one; the last character is left out, since Mono
  ''' reads the font of the one before it there.
  ''' </summary>
  Private Function Marks() As String
    Dim s As String = ""
    For i As Integer = 0 To box.TextLength - 2
      box.Select(i, 1)
      s &= If(box.SelectionFont.Bold, "x", ".")
    Next
    Return s
  End Function

  <Fact>
  Public Sub WordsAreHighlightedWhateverTheirCaseAndWidth()
    Assert.Equal("xxx.....xxx.....xxx..xxx...........", Highlight("Cat and DOG and ｃａｔ, Ｄｏｇ; bird here.", "cat dog"))
    ' The last colour set is the second slot's, for "dog".
    Assert.Equal(Color.FromArgb(160, 255, 255).ToArgb(), box.SelectionBackColor.ToArgb())
  End Sub

  <Fact>
  Public Sub FifthSlotKeepsTheRestOfTheWords()
    Assert.Equal("xx.xx.xx.xx.xxx.........", Highlight("aa bb cc dd e f, e x f y.", "aa bb cc dd e f"))
    Assert.Equal(Color.FromArgb(255, 102, 255).ToArgb(), box.SelectionBackColor.ToArgb())
  End Sub

  <Fact>
  Public Sub QuotedPhraseMatchesAsAWholeWithEitherSpace()
    Assert.Equal("..xxxxxxx....xxxxxxx..................", Highlight("a big cat, a big" & ChrW(&H3000) & "cat, a big dog, a cat.", """big cat"""))
  End Sub

  <Fact>
  Public Sub AgreementWordMatchesThePhraseOnlyAsAWholeWord()
    Assert.Equal("xxx.xxx.xxx........xxx.xxx..xxx", Highlight("cat cat catalog bobcat cat, cat.", """cat"""))
    box.AgreementWord = True
    Assert.Equal("xxx.xxx................xxx..xxx", Highlight("cat cat catalog bobcat cat, cat.", """cat"""))
    ' A phrase that starts with a non-word character is found through the separator
    ' alternatives: at the start, between two separators and at the end of the text.
    Assert.Equal("xxxx...xxxx.........xxx", Highlight("#tag x #tag y #tags #tag", """#tag"""))
  End Sub

  <Fact>
  Public Sub EmptyKeywordClearsTheWholeText()
    ' Before any Keyword is set there is nothing to highlight.
    box.Text = "cat and dog."
    box.ShowKeyword()
    Assert.Equal("...........", Marks())
    For Each sEmpty As String In New String() {"", " " & ChrW(&H3000) & " "}
      Highlight("cat and dog.", "cat dog")
      box.Keyword = sEmpty
      Assert.Equal("...........", Marks())
      Assert.Equal(box.BackColor.ToArgb(), box.SelectionBackColor.ToArgb())
      ' The old keywords are gone too: searching again highlights nothing.
      box.ShowKeyword()
      Assert.Equal("...........", Marks())
    Next
  End Sub
End Class
