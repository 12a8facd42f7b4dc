''' <summary>
''' The memory pane: the board's memory as read by the last dump (extd.allmem), eight bytes a
''' row in hex and as characters, from the row the side scroll bar gives.
''' </summary>
Public Class MemP
    Inherits DebItem
    Private top As Integer
    Public Sub New()
        DoubleBuffered = True
    End Sub
    Public Overrides Sub upd()
        Invalidate()
    End Sub
    Public Overrides Sub updscroll(ByVal sender As Object, ByVal e As EventArgs)
        top = CType(sender, ScrollBar).Value
        Invalidate()
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim m() As Byte = extd.allmem
        Dim a As Integer = top * 8, y As Integer
        While y < Height AndAlso a < m.Length
            Dim h As New System.Text.StringBuilder(String.Format("{0:X4}:", a)), c As New System.Text.StringBuilder
            For i As Integer = a To Math.Min(a + 7, m.Length - 1)
                h.AppendFormat(" {0:X2}", m(i))
                c.Append(If(m(i) >= 32 AndAlso m(i) < 127, ChrW(m(i)), "."c))
            Next
            e.Graphics.DrawString(h.ToString & "  " & c.ToString, Font, Brushes.Black, 0, y)
            y += Font.Height
            a += 8
        End While
    End Sub
End Class
