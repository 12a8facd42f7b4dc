Public Class propBasic
    Inherits compilerC
    Public Shared text As String = "propBasic"
End Class
