''' <summary>
''' A compilerC device kind named by text; setdevice picks it for .py sources.
''' </summary>
Public Class rpiC
    Inherits compilerC
    Public Shared text As String = "rpiC"
End Class
