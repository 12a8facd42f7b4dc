''' <summary>
''' The memory pane: the board's memory as read by the last dump.
''' </summary>
Public Class MemP
    Inherits DebItem
End Class
