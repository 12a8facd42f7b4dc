Public Class aviseC
End Class
