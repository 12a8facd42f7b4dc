Public Class UserErrMsg
    Inherits Form
End Class
