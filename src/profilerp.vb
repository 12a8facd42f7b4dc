''' <summary>
''' The profile pane: how often each method of the running program was seen, as a share of all
''' samples (d.cfg.functprofile, counted by the link while the program runs).
''' </summary>
Public Class profilerp
    Inherits DebItem
    Public Sub New()
        DoubleBuffered = True
    End Sub
    Public Overrides Sub upd()
        Invalidate()
    End Sub
    ''' <summary>
    ''' One row per method seen: a bar of its share, its name (from a debuglogic debugger) and the
    ''' share in percent. Counts are kept by the stack's entries, method index + 1; 0 is none.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If d Is Nothing Then Return
        Dim p() As Integer = CType(d.cfg.functprofile.Clone, Integer())
        Dim total As Double = p.Sum(Function(x) CDbl(x)), y As Integer
        If total <= 0 Then Return
        For i As Integer = 0 To p.Length - 1
            If p(i) = 0 Then Continue For
            Dim sh As Double = p(i) / total
            Dim n As String = If(TypeOf adb Is debuglogic, CType(adb, debuglogic).funcname(i - 1), "func_" & (i - 1))
            e.Graphics.FillRectangle(Brushes.LightSteelBlue, 0, y, CInt(Width * sh), Font.Height - 1)
            e.Graphics.DrawString(String.Format("{0}  {1:0.0}%", n, sh * 100), Font, Brushes.Black, 0, y)
            y += Font.Height
        Next
        Dim h As Integer = If(Parent Is Nothing, y, Math.Max(y, Parent.ClientSize.Height))
        ' The height changes after this paint: a change during it loses what was drawn.
        If Height <> h Then BeginInvoke(New MethodInvoker(Sub() Height = h))
    End Sub
End Class
