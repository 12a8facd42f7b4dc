Public Class ChEdit
    Inherits Form
End Class
