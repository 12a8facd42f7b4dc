''' <summary>
''' What the IDE keeps for one editor tab.
''' </summary>
Public Class tabdata
End Class
