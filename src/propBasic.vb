''' <summary>
''' PropBasic programs (.pbas) for the Propeller, over its Conduit2C link.
''' </summary>
Public Class propBasic
    Inherits compilerC
    Public Shared text As String = "propBasic"
    Public Sub New()
        ext = ".pbas"
        id = 1
    End Sub
End Class
