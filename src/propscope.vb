Public Class propscope
End Class
