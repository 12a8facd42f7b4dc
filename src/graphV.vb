Public Class graphV
    Inherits vpwidget.wc
    Public Sub New()
        MyBase.New("graph", "graph", String.Empty, True, False)
    End Sub
End Class
