''' <summary>
''' The program's file chooser, shown without blocking the caller: once the caller marks it
''' loaded it asks for a file in mdir (an open dialog, or a save dialog when its title says
''' so) and reports done with the chosen fname, empty when cancelled.
''' </summary>
Public Class hfile
    Inherits Form
    Public mdir As String = String.Empty
    Public filename As String = String.Empty
    Public filter As String = String.Empty
    Public loaded As Boolean
    Public done As Boolean
    Public fname As String = String.Empty
    Private WithEvents tim As New Timer With {.Interval = 20}

    Public Sub New()
        Text = "Open File"
        ShowInTaskbar = False
        Size = New Size(1, 1)
        Opacity = 0
    End Sub
    Private Sub onshown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        tim.Start()
    End Sub
    Private Sub ask(ByVal sender As Object, ByVal e As EventArgs) Handles tim.Tick
        If Not loaded Then Return
        tim.Stop()
        Using fd As FileDialog = If(Text = "Save File As...", New SaveFileDialog, CType(New OpenFileDialog, FileDialog))
            fd.InitialDirectory = mdir
            fd.FileName = filename
            If filter > String.Empty Then fd.Filter = filter
            If fd.ShowDialog(Owner) = DialogResult.OK Then fname = fd.FileName
        End Using
        done = True
        Close()
    End Sub
End Class
