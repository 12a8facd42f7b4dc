''' <summary>
''' The DDE server's settings and its macro command (the handlers are in ddeServer.vb).
''' </summary>
Partial Public Class ddeServerC
    ''' <summary>
    ''' Names of the settings a client pokes (items starting with q); each names its entry of bt.
    ''' </summary>
    Public Shared bs As New List(Of String) From {"qsep", "qinterval"}
    ''' <summary>
    ''' bt(0) separates the names of "list" and the values of an item; bt(1) is the advise period in ms.
    ''' </summary>
    Public Shared bt() As String = {",", "100"}
    ''' <summary>
    ''' The clipboard formats served: CF_TEXT.
    ''' </summary>
    Public Shared bu() As Integer = {1}

    ''' <summary>
    ''' macro[name]: loads the board program name and connects (linkerc.loadprop), on the UI thread.
    ''' </summary>
    Public Sub loadprop(ByVal o As Object)
        d.fn = CStr(o)
        ProgressD.run(md, d.fn, 5000, AddressOf linkG.loadprop, String.Empty, Nothing)
    End Sub
End Class
