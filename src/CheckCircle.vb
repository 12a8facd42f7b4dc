Public Class CheckCircle
End Class
