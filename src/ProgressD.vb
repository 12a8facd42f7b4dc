Public Class ProgressD
    Inherits Form
End Class
