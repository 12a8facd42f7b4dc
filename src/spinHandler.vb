''' <summary>
''' The Spin compiler's (bstc) messages for cPropGCC: "file(line:col) : error : text" fills the
''' compile error and fails the step.
''' </summary>
Public Class spinHandler
    Inherits compHandler
    Public Sub New(ByVal o As Object)
        MyBase.New(o)
        pat = "^(.+?)\((\d+)(?::\d+)?\)\s*:\s*error\s*:\s*(.*)$"
    End Sub
End Class
