''' <summary>
''' The profile pane: how often each method of the running program was seen.
''' </summary>
Public Class profilerp
    Inherits DebItem
End Class
