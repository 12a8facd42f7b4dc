''' <summary>
''' The files pane: the source files of the current folder.
''' </summary>
Public Class filesP
    Inherits DebItem
    Public Sub newDir(ByVal dir As String)
        Throw New NotImplementedException()
    End Sub
End Class
