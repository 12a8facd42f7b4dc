''' <summary>
''' The round check marks of the widgets: x and y are the top left of the circle, r its diameter.
''' </summary>
Public Class CheckCircle
    Public Shared Sub draw(ByVal g As Graphics, ByVal b As Brush, ByVal x As Integer, ByVal y As Integer, ByVal r As Integer)
        g.FillEllipse(b, x, y, r, r)
    End Sub
    Public Shared Sub drawOutline(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal r As Integer)
        g.DrawEllipse(Pens.Gray, x, y, r, r)
    End Sub
    ''' <summary>
    ''' The circle, filled when on, with text after it.
    ''' </summary>
    Public Shared Sub drawct(ByVal g As Graphics, ByVal isOn As Boolean, ByVal b As Brush, ByVal x As Integer, ByVal y As Integer, ByVal r As Integer, ByVal text As String, ByVal f As Font)
        If isOn Then draw(g, b, x, y, r)
        drawOutline(g, x, y, r)
        g.DrawString(text, f, Brushes.Black, x + r + 2, y + (r - f.Height) \ 2)
    End Sub
    ''' <summary>
    ''' True when p is on the circle; isOn then toggles.
    ''' </summary>
    Public Shared Function hit(ByVal x As Integer, ByVal y As Integer, ByVal r As Integer, ByVal p As Point, ByRef isOn As Boolean) As Boolean
        If Not New Rectangle(x, y, r, r).Contains(p) Then Return False
        isOn = Not isOn
        Return True
    End Function
End Class
