''' <summary>
''' An Aseba (Thymio) robot: Aseba event scripts (.aesl) and the conAsebaC link (id 256).
''' </summary>
Public Class asebaC
    Inherits compilerC
    Public Shared text As String = "asebaC"
    Public Sub New()
        ext = ".aesl"
        id = 256
    End Sub
End Class
