' Extends a grid so that mouse down, move and up events are rewritten before the base class
' handles them. Any point on a column or row resize border is moved left or up off it, so that
' border cannot be dragged. Two read-only properties read the horizontal scroll bar among the
' child controls.
Option Explicit On 
Option Strict On

Imports System.Windows.Forms

Partial Public Class SearchTree

    ''' <summary>
    ''' While False, column resize borders are hidden from the base mouse handling, and nothing here
    ''' sets it True.
    ''' </summary>
    Private pv_bColumnResizable As Boolean = False
    Private pv_bRowResizable As Boolean = False

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

#Region "DISABLE RESIZE"

    ' The overridden OnMouse* event methods disable 
    '      • column resize capability in the header and 
    '      • row resize capability in the left hand margin.

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(ReplaceMouseEventArgs(e))
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(ReplaceMouseEventArgs(e))
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(ReplaceMouseEventArgs(e))
    End Sub

    ''' <summary>
    ''' Steps x back one pixel while the hit test reports ColumnResize, then y for RowResize using
    ''' the already moved x, and copies button, clicks and delta unchanged.
    ''' </summary>
    Protected Function ReplaceMouseEventArgs(ByVal e As System.Windows.Forms.MouseEventArgs) As System.Windows.Forms.MouseEventArgs
        Dim x As Integer = e.X
        Dim y As Integer = e.Y
        If Not pv_bColumnResizable Then
            While Me.HitTest(x, y).Type = DataGrid.HitTestType.ColumnResize
                x -= 1
            End While
        End If
        If Not pv_bRowResizable Then
            While Me.HitTest(x, y).Type = DataGrid.HitTestType.RowResize
                y -= 1
            End While
        End If
        ReplaceMouseEventArgs = New System.Windows.Forms.MouseEventArgs(e.Button, e.Clicks, x, y, e.Delta)
    End Function

    Public Shadows ReadOnly Property HScrollBarVisible() As Boolean
        Get           ' PROVISIONAL
            Dim ctl As System.Windows.Forms.Control
            ' With no HScrollBar child the result stays False, and if there are several the last
            ' one wins.
            For Each ctl In Me.Controls
                If TypeOf ctl Is HScrollBar Then
                    HScrollBarVisible = ctl.Visible
                End If
            Next
        End Get
    End Property

    Public ReadOnly Property HScrollBarHeight() As Integer
        Get           ' PROVISIONAL
            Dim ctl As System.Windows.Forms.Control
            ' Stays 0 when no HScrollBar child exists.
            Dim n As Integer
            For Each ctl In Me.Controls
                If TypeOf ctl Is HScrollBar Then
                    n = ctl.Height()
                End If
            Next
            Return n
        End Get
    End Property

#End Region

End Class
