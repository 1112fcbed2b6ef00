Imports RichTextBoxExLib
Imports SearchTreeLib

''' <summary>
''' Shows both controls: keywords searched in the text above, and a grid below whose scroll bar
''' state is shown beneath it.
''' </summary>
Public Class MainForm
  Inherits Form

  Private ReadOnly txtText As New clsRichTextBoxEx()
  Private ReadOnly txtKeyword As New TextBox()
  Private ReadOnly chkAgreementWord As New CheckBox()
  Private ReadOnly btnSearch As New Button()
  Private ReadOnly grdTree As New SearchTree()
  Private ReadOnly lblScrollBar As New Label()

  Public Shared Sub Main()
    Application.Run(New MainForm())
  End Sub

  Public Sub New()
    Text = "RichTextBoxExLib and SearchTreeLib"
    Size = New Size(640, 480)

    Dim pnlSearch As New FlowLayoutPanel()
    pnlSearch.Dock = DockStyle.Top
    pnlSearch.Height = 32
    txtKeyword.Width = 300
    chkAgreementWord.Text = "AgreementWord"
    chkAgreementWord.AutoSize = True
    btnSearch.Text = "Search"
    pnlSearch.Controls.AddRange(New Control() {txtKeyword, chkAgreementWord, btnSearch})
    AddHandler chkAgreementWord.CheckedChanged, AddressOf chkAgreementWord_CheckedChanged
    AddHandler btnSearch.Click, AddressOf btnSearch_Click

    txtText.Dock = DockStyle.Top
    txtText.Height = 180
    txtText.Text = "Type or paste text here, then search it for words or for a ""quoted phrase""."

    Dim table As New DataTable("Sample")
    For i As Integer = 1 To 6
      table.Columns.Add("Column" & i)
    Next
    For i As Integer = 1 To 5
      table.Rows.Add("Row " & i, "a", "b", "c", "d", "e")
    Next
    grdTree.Dock = DockStyle.Fill
    grdTree.DataSource = table
    AddHandler grdTree.Resize, AddressOf grdTree_Resize

    lblScrollBar.Dock = DockStyle.Bottom

    ' The Fill control is added first, so that it takes the room the docked ones leave.
    Controls.AddRange(New Control() {grdTree, lblScrollBar, txtText, pnlSearch})
  End Sub

  Private Sub chkAgreementWord_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
    txtText.AgreementWord = chkAgreementWord.Checked
  End Sub

  Private Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs)
    ' ShowKeyword only adds highlighting, so the last search's is cleared first.
    txtText.Keyword = ""
    txtText.Keyword = txtKeyword.Text
    txtText.ShowKeyword()
  End Sub

  Private Sub grdTree_Resize(ByVal sender As Object, ByVal e As EventArgs)
    lblScrollBar.Text = "HScrollBarVisible: " & grdTree.HScrollBarVisible & ", HScrollBarHeight: " & grdTree.HScrollBarHeight
  End Sub
End Class
