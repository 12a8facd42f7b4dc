' Dialog that shows the connection log and port statistics, refreshed by a timer. OK and Cancel
' close it with the matching result.
Imports System.Windows.Forms
Imports vpwidget.globals

Public Class ConnectionInfo

    Public Sub New()
        InitializeComponent() ' This call is required by the designer.
        Timer1_Tick(Nothing, Nothing)
    End Sub
    Private Sub okb(sender As System.Object, e As System.EventArgs) _
    Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cb(sender As System.Object, e As System.EventArgs) _
    Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The log is not refreshed while the box has focus, so the user's selection is not
        ' overwritten.
        If Not msgT.Focused Then msgT.Text = d.lresult.getlog()
        If d.connected Then paramT.Text = d.com.getIOStats(True)
        ' In mode 1 the scope status is appended, and it follows the port statistics only when
        ' connected.
        If extd.mode = 1 Then paramT.Text = If(d.connected, paramT.Text, String.Empty) & mpscope.stat
    End Sub
End Class
