''' <summary>
''' Chooses a widget type among the registered ones; type is preset to the current one.
''' </summary>
Public Class WidgetDialog
    Inherits Form
    Private lb As New ListBox With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' The preset type, returned while the list has no selection, such as when the preset is not
    ''' among the registered types.
    ''' </summary>
    Private t As String

    Public Sub New()
        Text = "Widget type"
        ' The list is filled once, at construction, with widgetl's keys sorted by name.
        lb.Items.AddRange(widgetl.Keys.OrderBy(Function(k) k).Cast(Of Object).ToArray)
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
        ' Setting DialogResult closes the modal dialog, so a double click acts like OK.
        AddHandler lb.DoubleClick, Sub() DialogResult = DialogResult.OK
        Controls.AddRange(New Control() {lb, ok, cancel})
        AcceptButton = ok
        CancelButton = cancel
    End Sub
    Public Property type As String
        Get
            Return If(lb.SelectedItem Is Nothing, t, CStr(lb.SelectedItem))
        End Get
        Set(ByVal value As String)
            t = value
            lb.SelectedItem = value
        End Set
    End Property
End Class
