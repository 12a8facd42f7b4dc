Namespace Global.vpwidget
    Public Class ErrMsg
        Inherits Form
    End Class
End Namespace
