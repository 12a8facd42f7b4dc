Public Class WidgetDialog
    Inherits Form
End Class
