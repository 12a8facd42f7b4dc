''' <summary>
''' The link to an Arduino board (compiler id 8).
''' </summary>
Public Class ardC
    Inherits ComlinkC
    Public Overrides Function tostr() As String
        Return "ardC"
    End Function
End Class
