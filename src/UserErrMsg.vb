''' <summary>
''' An error the user can act on: the error dialog with its text and help link but without a
''' trace. Quit (Abort) ends the program.
''' </summary>
Public Class UserErrMsg
    Inherits vpwidget.ErrMsg
    Public RichTextBox1 As New RichTextBox
    Public LinkLabel As New LinkLabel
    Public Label As New Label
    Public Sub New()
        upd(Label, LinkLabel, RichTextBox1, Nothing)
    End Sub
End Class
