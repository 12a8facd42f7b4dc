Public Class PortManager
End Class
