Public Class Widget_Library
End Class
