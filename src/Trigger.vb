Public Class Trigger
    Public Shared extval As Integer
End Class
