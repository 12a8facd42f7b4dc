Public Class Reg
    Inherits Form
End Class
