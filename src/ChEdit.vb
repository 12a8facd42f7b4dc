''' <summary>
''' Edits channel chn of the device: its value (sent to the device when changed), unit, scale and
''' limits. Closing hides it for the next channel.
''' </summary>
Public Class ChEdit
    Inherits Form
    ''' <summary>
    ''' The channel record taken from d.dat.ch when chn is set; apply writes the edited unit, scale
    ''' and limits into it.
    ''' </summary>
    Private c As extch
    Private n As Integer
    ''' <summary>
    ''' The value text as shown when chn was last set; apply sends box 0 to the device only when its
    ''' text differs from this.
    ''' </summary>
    Private oldv As String
    Private box(4) As TextBox

    Public Sub New()
        Dim keys() As String = {"value", "unit", "scale", "min", "max"}
        Dim t As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2}
        For i As Integer = 0 To 4
            t.Controls.Add(New Label With {.Text = keys(i), .AutoSize = True, .Anchor = AnchorStyles.Left})
            box(i) = New TextBox With {.Width = 120}
            t.Controls.Add(box(i))
        Next
        Dim ok As New Button With {.Text = "Apply"}
        AddHandler ok.Click, AddressOf apply
        t.Controls.Add(ok, 1, 5)
        Controls.Add(t)
        AcceptButton = ok
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ClientSize = New Size(200, 175)
    End Sub
    Public Property chn As Integer
        Get
            Return n
        End Get
        Set(ByVal value As Integer)
            n = value
            c = d.dat.ch(n)
            Text = c.name
            oldv = c.inbase(False)
            box(0).Text = oldv
            box(1).Text = c.unit
            box(2).Text = c.scale.ToString
            box(3).Text = If(Double.IsNaN(c.minv), String.Empty, c.minv.ToString)
            box(4).Text = If(Double.IsNaN(c.maxv), String.Empty, c.maxv.ToString)
        End Set
    End Property
    Private Sub apply(ByVal sender As Object, ByVal e As EventArgs)
        c.unit = box(1).Text.Trim
        ' When pval gives 0 for the scale text, the scale becomes 1 instead of 0.
        c.scale = If(pval(box(2).Text) = 0, 1, pval(box(2).Text))
        ' An empty min or max box stores NaN, which the chn setter turns back into an empty box.
        c.minv = If(box(3).Text.Trim = String.Empty, Double.NaN, pval(box(3).Text))
        c.maxv = If(box(4).Text.Trim = String.Empty, Double.NaN, pval(box(4).Text))
        If box(0).Text <> oldv Then extd.sendStrToCh(c, box(0).Text)
        ' Setting chn again reloads every box and takes the current value text as oldv, so a
        ' second Apply with no edits sends nothing.
        chn = n
    End Sub
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' A user close is cancelled and the form only hidden, keeping this instance and its boxes
        ' for the next channel; other close reasons go ahead.
        If e.CloseReason = CloseReason.UserClosing Then e.Cancel = True : Hide()
        MyBase.OnFormClosing(e)
    End Sub
End Class
