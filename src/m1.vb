Public Class m1
    Inherits Form
End Class
