Public Class hfile
    Inherits Form
End Class
