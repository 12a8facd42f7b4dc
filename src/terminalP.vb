''' <summary>
''' The terminal pane: shows the bytes the board sends (the ring extd.terminalIn, written at
''' extd.termIdx) and sends each typed character to the board with extd.sendterm.
''' </summary>
Public Class terminalP
    Inherits DebItem
    Private WithEvents tb As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .BackColor = Color.White, .ScrollBars = ScrollBars.Vertical}
    Private last As Integer
    Public Sub New(ByVal f As Font)
        Font = f
        Controls.Add(tb)
    End Sub
    ''' <summary>
    ''' From the watch thread: appends what arrived in the ring since the last call, a CR or LF
    ''' ending a line.
    ''' </summary>
    Public Overrides Sub upd()
        Dim n As Integer = extd.termIdx
        If n = last OrElse Not IsHandleCreated Then Return
        Dim b As New List(Of Byte)
        While last <> n
            b.Add(extd.terminalIn(last))
            last = (last + 1) Mod extd.terminalIn.Length
        End While
        Dim s As String = System.Text.Encoding.GetEncoding(1252).GetString(b.ToArray).Replace(vbCrLf, vbCr).Replace(vbLf, vbCr).Replace(vbCr, vbCrLf)
        BeginInvoke(New MethodInvoker(Sub() tb.AppendText(s)))
    End Sub
    ''' <summary>
    ''' A typed character goes to the board while it is linked.
    ''' </summary>
    Private Sub typed(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles tb.KeyPress
        If d.connected Then extd.sendterm(CByte(AscW(e.KeyChar) And 255))
        e.Handled = True
    End Sub
End Class
