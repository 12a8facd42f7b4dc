Public Class MessageBox2
End Class
