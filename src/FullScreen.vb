''' <summary>
''' An empty form type with no members of its own, so it behaves as a plain Form.
''' </summary>
Public Class FullScreen
    Inherits Form
End Class
