Public Class asebaC
    Inherits compilerC
    Public Shared text As String = "asebaC"
End Class
