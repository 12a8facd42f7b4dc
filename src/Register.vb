Public Class Register
End Class
