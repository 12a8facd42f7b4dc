''' <summary>
''' The link to an Aseba robot (compiler id 256).
''' </summary>
Public Class conAsebaC
    Inherits ComlinkC
    Public Overrides Function tostr() As String
        Return "conAsebaC"
    End Function
End Class
