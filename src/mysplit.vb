''' <summary>
''' A node of the IDE's pane layout: two panels split by a percentage.
''' </summary>
Public Class mysplit
    Inherits Control
End Class
