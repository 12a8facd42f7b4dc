''' <summary>
''' The terminal pane: bytes from the board, and typed bytes sent to it.
''' </summary>
Public Class terminalP
    Inherits DebItem
    Public Sub New(ByVal f As Font)
        Font = f
    End Sub
End Class
