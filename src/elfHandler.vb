''' <summary>
''' Handler whose console output is ignored; the rest is inherited.
''' </summary>
Public Class elfHandler
	Inherits propgccHandler
	Public Sub New(ByVal o As Object)
		MyBase.New(o)
	End Sub
	Public Overrides Sub console(ByVal s As String)
	End Sub
End Class
