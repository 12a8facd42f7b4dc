''' <summary>
''' Keeps the chosen port: the device dialog's update under the name the link uses.
''' </summary>
Public Class PortManager
    Public Shared Function updateport() As Boolean
        Return botdata2.updateport()
    End Function
End Class
