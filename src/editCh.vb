''' <summary>
''' One channel row of the value editor widget.
''' </summary>
Public Class editCh
End Class
