''' <summary>
''' The robot runner of an Arduino board: it has none of the robot commands, and each reports so.
''' </summary>
Public Class ardsimc
    Inherits runC
End Class
