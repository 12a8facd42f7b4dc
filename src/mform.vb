''' <summary>
''' The editor's own main form in its stand-alone use; Editor.InitializeComponent2 takes the
''' resources of its menus from this type.
''' </summary>
Public Class mform
    Inherits Form
End Class
