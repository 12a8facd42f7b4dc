''' <summary>
''' The objects pane: the compiled program's objects and the compiler's report.
''' </summary>
Public Class objectsP
    Inherits DebItem
    Public Sub clr()
        Throw New NotImplementedException()
    End Sub
    Public Sub updt(ByVal s As String)
        Throw New NotImplementedException()
    End Sub
    Public Function side() As String
        Throw New NotImplementedException()
    End Function
End Class
