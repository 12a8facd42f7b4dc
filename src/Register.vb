''' <summary>
''' The trial period: it has run out.
''' </summary>
Public Class Register
    Public Shared Function daysleft() As Integer
        Return 0
    End Function
End Class
