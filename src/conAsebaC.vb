Public Class conAsebaC
    Inherits ComlinkC
End Class
