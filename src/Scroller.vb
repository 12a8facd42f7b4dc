''' <summary>
''' A scrolling panel around one pane.
''' </summary>
Public Class Scroller
    Inherits Panel
    Public Sub New(ByVal di As DebItem)
        Controls.Add(di)
    End Sub
End Class
