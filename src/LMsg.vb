Public Class LMsg
    Inherits Form
End Class
