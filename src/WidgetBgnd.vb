Public Class WidgetBgnd
    Inherits UserControl
End Class
