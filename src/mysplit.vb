''' <summary>
''' A node of the IDE's pane layout: two panels split by a percentage, with a bar between them
''' that can be dragged. A dragged size is kept in mdbg.layouts under loc.
''' </summary>
Public Class mysplit
    Inherits Control
    Public panel1, panel2 As Control
    ''' <summary>
    ''' Path of the node in the layout tree, such as "root-1-2".
    ''' </summary>
    Public loc As String
    ''' <summary>
    ''' Debug modes (bit mask) in which panel2 shows; 255 always.
    ''' </summary>
    Public enab As Integer
    Public panel2collapsed As Boolean
    ''' <summary>
    ''' True: panel1 above panel2; False: panel1 left of panel2.
    ''' </summary>
    Public orientation As Boolean
    ''' <summary>
    ''' Share of panel1 in percent.
    ''' </summary>
    Public splitper As Integer = 50
    Private Const bar As Integer = 4
    Private dragging As Boolean

    ''' <summary>
    ''' Lays the panels out at splitper (panel1 alone while panel2 is collapsed) and does the same
    ''' for the nodes below. A split without a size yet (or collapsed to nothing) leaves its panels
    ''' as they are: shrunk to nothing, their anchored panes would lose their margins (the memory
    ''' pane its scroll bar's room).
    ''' </summary>
    Public Sub doResize()
        If panel1 Is Nothing OrElse Width = 0 OrElse Height = 0 Then Return
        Dim full As Integer = If(orientation, Height, Width)
        Dim a As Integer = If(panel2collapsed, full, Math.Max(0, Math.Min(full - bar, full * splitper \ 100)))
        panel2.Visible = Not panel2collapsed
        If orientation Then
            panel1.SetBounds(0, 0, Width, a)
            panel2.SetBounds(0, a + bar, Width, Math.Max(0, full - a - bar))
        Else
            panel1.SetBounds(0, 0, a, Height)
            panel2.SetBounds(a + bar, 0, Math.Max(0, full - a - bar), Height)
        End If
        For Each c As Control In New Control() {panel1, panel2}
            If TypeOf c Is mysplit Then CType(c, mysplit).doResize()
        Next
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        doResize()
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Not panel2collapsed Then Cursor = If(orientation, Cursors.HSplit, Cursors.VSplit)
        If Not dragging Then Return
        Dim full As Integer = Math.Max(1, If(orientation, Height, Width))
        splitper = Math.Max(5, Math.Min(95, If(orientation, e.Y, e.X) * 100 \ full))
        mdbg.layouts(loc) = splitper
        doResize()
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        dragging = e.Button = MouseButtons.Left And Not panel2collapsed
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        dragging = False
    End Sub
End Class
