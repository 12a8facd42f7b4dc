''' <summary>
''' The debugger's watch pane: the variables of the last stop.
''' </summary>
Public Class watchP
    Inherits DebItem
End Class
