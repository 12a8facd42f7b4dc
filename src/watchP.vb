''' <summary>
''' The debugger's watch pane: the variables of the last stop, one row each.
''' </summary>
Public Class watchP
    Inherits DebItem
    Public Sub New()
        DoubleBuffered = True
    End Sub
    Public Overrides Sub upd()
        Invalidate()
    End Sub
    ''' <summary>
    ''' Draws "name = value" and the address of each variable in wl; the pane grows to its rows
    ''' so a Scroller around it can scroll them.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim y As Integer
        For Each v As DebuggerVar In wl.ll.ToArray
            e.Graphics.DrawString(String.Format("{0} = {1}  {2}", v.name, v.value, v.address), Font, Brushes.Black, 0, y)
            y += Font.Height
        Next
        Dim h As Integer = If(Parent Is Nothing, y, Math.Max(y, Parent.ClientSize.Height))
        ' The height changes after this paint: a change during it loses what was drawn.
        If Height <> h Then BeginInvoke(New MethodInvoker(Sub() Height = h))
    End Sub
End Class
