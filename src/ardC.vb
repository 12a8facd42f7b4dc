Public Class ardC
    Inherits ComlinkC
End Class
