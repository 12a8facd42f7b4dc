''' <summary>
''' A compilerC device kind known by its shared text, adding nothing else.
''' </summary>
Public Class robotcC
    Inherits compilerC
    Public Shared text As String = "robotcC"
End Class
