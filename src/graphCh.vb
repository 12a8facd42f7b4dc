Public Class graphCh
End Class
