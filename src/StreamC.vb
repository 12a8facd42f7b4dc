''' <summary>
''' An empty class with no members beyond those every object has.
''' </summary>
Public Class StreamC
End Class
