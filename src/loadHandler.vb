''' <summary>
''' The loader's (gdb) messages for cPropGCC: a line telling of an error becomes the build message
''' and fails the upload.
''' </summary>
Public Class loadHandler
    Inherits propgccHandler
    Public Sub New(ByVal o As Object)
        MyBase.New(o)
    End Sub
    Public Overrides Sub upd(ByVal s As String)
        If s Is Nothing Then Return
        MyBase.upd(s)
        If s.IndexOf("error", StringComparison.OrdinalIgnoreCase) < 0 Then Return
        d.lresult.build = s
        CType(obj, cPropGCC).failt(s)
    End Sub
End Class
