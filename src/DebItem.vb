'custom resize item for display in scrollable container
Public Class DebItem
    Inherits System.Windows.Forms.UserControl
    Public noupd As Boolean
    Public Overridable Sub upd()

    End Sub
    Public Overridable Sub resiz()
    End Sub

    Public Overridable Sub newfw()

    End Sub
    Public Overridable Sub updscroll(sender As Object, e As EventArgs)

    End Sub
End Class
