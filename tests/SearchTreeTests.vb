Imports System.Reflection
Imports SearchTreeLib

''' <summary>
''' The mouse is raised through the grid's own protected OnMouse* methods, as its window would
''' call them.
''' </summary>
Public Class SearchTreeTests
  Implements IDisposable

  Private ReadOnly frm As New Form()
  Private ReadOnly grid As New SearchTree()

  ''' <summary>
  ''' Each test gets a new form and grid, shown first so that the grid has a window and a laid-out
  ''' size before any cell bounds or hit tests are read.
  ''' </summary>
  Public Sub New()
    frm.Size = New Size(600, 400)
    grid.Dock = DockStyle.Fill
    frm.Controls.Add(grid)
    frm.Show()
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    frm.Close()
  End Sub

  ''' <summary>
  ''' Five rows are added with "a" in the first column only; DoEvents then lets pending messages
  ''' run, so layout and scroll bars are settled before the test measures anything.
  ''' </summary>
  Private Sub Bind(ByVal columns As Integer)
    Dim table As New DataTable("t")
    For i As Integer = 1 To columns
      table.Columns.Add("c" & i)
    Next
    For i As Integer = 1 To 5
      table.Rows.Add("a")
    Next
    grid.DataSource = table
    Application.DoEvents()
  End Sub

  ''' <summary>
  ''' Down, move and up are sent as one sequence; with equal start and end points it acts as a
  ''' click.
  ''' </summary>
  Private Sub Drag(ByVal x As Integer, ByVal y As Integer, ByVal toX As Integer, ByVal toY As Integer)
    Mouse("OnMouseDown", x, y)
    Mouse("OnMouseMove", toX, toY)
    Mouse("OnMouseUp", toX, toY)
  End Sub

  Private Sub Mouse(ByVal name As String, ByVal x As Integer, ByVal y As Integer)
    Dim args As New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
    GetType(SearchTree).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grid, New Object() {args})
  End Sub

  <Fact>
  Public Sub EdgesCannotBeDragged()
    Bind(3)
    Dim cell As Rectangle = grid.GetCellBounds(0, 0)
    ' One point is just inside the right edge of cell (0, 0) in the header band above it, the
    ' other at its bottom in the row-header area; both must hit-test as resize zones for the drags
    ' to test anything.
    Dim colEdge As New Point(cell.Right - 2, cell.Top - 5)
    Dim rowEdge As New Point(cell.Left - 10, cell.Bottom - 1)
    Assert.Equal(DataGrid.HitTestType.ColumnResize, grid.HitTest(colEdge).Type)
    Assert.Equal(DataGrid.HitTestType.RowResize, grid.HitTest(rowEdge).Type)

    Drag(colEdge.X, colEdge.Y, colEdge.X + 40, colEdge.Y)
    Drag(rowEdge.X, rowEdge.Y, rowEdge.X, rowEdge.Y + 40)
    Assert.Equal(cell, grid.GetCellBounds(0, 0))

    ' Away from an edge the mouse is handed on unchanged: a click selects the cell.
    Dim other As Rectangle = grid.GetCellBounds(2, 1)
    ' A zero-length drag inside cell (2, 1) is a plain click, so that cell becomes current.
    Drag(other.X + 5, other.Y + 5, other.X + 5, other.Y + 5)
    Assert.Equal(New DataGridCell(2, 1), grid.CurrentCell)
  End Sub

  <Fact>
  Public Sub HScrollBarShowsOnlyOnceTheColumnsOverflow()
    Bind(2)
    Assert.False(grid.HScrollBarVisible)
    Assert.Equal(0, grid.HScrollBarHeight)
    ' Twenty columns are wider than the 600-pixel form while two fit, so the height goes from 0 to
    ' the system scroll bar height.
    Bind(20)
    Assert.True(grid.HScrollBarVisible)
    Assert.Equal(SystemInformation.HorizontalScrollBarHeight, grid.HScrollBarHeight)
  End Sub
End Class
