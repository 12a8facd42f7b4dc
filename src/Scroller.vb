''' <summary>
''' A scrolling panel around one pane: the pane keeps the panel's width and sets its own height.
''' </summary>
Public Class Scroller
    Inherits Panel
    Private ReadOnly di As DebItem
    Public Sub New(ByVal di As DebItem)
        Me.di = di
        Controls.Add(di)
    End Sub
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        di.Width = ClientSize.Width
    End Sub
End Class
