Public Class Plugins
End Class
