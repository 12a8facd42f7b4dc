Public Class scalerc
End Class
