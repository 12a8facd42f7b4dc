' Plain stand-in for the find dialog that comes with the outside VPEdit.TextEditor component,
' written from the program's calls: ShowFor shows it for an editor, FindNext searches the
' editor's text from the caret (ignoring case, wrapping round), LookFor is the text searched for.
Imports VPEdit.TextEditor.Document

Namespace VPEdit.TextEditor

    Public Class FindAndReplaceForm
        Inherits Form

        Private ReadOnly findBox As New TextBox With {.Location = New Point(80, 10), .Width = 190}
        Private editor As TextEditorControl

        Public Sub New()
            Dim nextButton As New Button With {.Text = "Find next", .Location = New Point(280, 8), .Width = 95}
            Dim prevButton As New Button With {.Text = "Find previous", .Location = New Point(280, 36), .Width = 95}
            Dim closeButton As New Button With {.Text = "Close", .Location = New Point(280, 64), .Width = 95}
            Controls.AddRange(New Control() {New Label With {.Text = "Find what:", .Location = New Point(8, 13), .AutoSize = True},
                findBox, nextButton, prevButton, closeButton})
            Text = "Find"
            FormBorderStyle = FormBorderStyle.FixedToolWindow
            ShowInTaskbar = False
            ClientSize = New Size(385, 96)
            AcceptButton = nextButton
            CancelButton = closeButton
            AddHandler nextButton.Click, Sub() FindNext(True, False, String.Format("""{0}"" was not found.", LookFor))
            AddHandler prevButton.Click, Sub() FindNext(True, True, String.Format("""{0}"" was not found.", LookFor))
            AddHandler closeButton.Click, Sub() Hide()
        End Sub

        Public Property LookFor As String
            Get
                Return findBox.Text
            End Get
            Set(value As String)
                findBox.Text = value
            End Set
        End Property

        ' Shows the dialog for editor; with takeSelection a one-line selection in the editor
        ' becomes the text to look for.
        Public Sub ShowFor(owner As Form, editor As TextEditorControl, takeSelection As Boolean)
            Me.editor = editor
            Dim s As String = editor.ActiveTextAreaControl.SelectionManager.SelectedText
            If takeSelection AndAlso s <> String.Empty AndAlso Not s.Contains(vbLf) Then LookFor = s
            If Visible Then Activate() Else Show(owner)
            findBox.SelectAll()
            findBox.Focus()
        End Sub

        ' Selects the next match of LookFor after the caret (backward: before it), wrapping round.
        ' moveOn starts past the current selection, so a repeated search moves to the next match.
        ' Shows notFoundMsg (when given) and returns False if there is no match.
        Public Function FindNext(moveOn As Boolean, backward As Boolean, notFoundMsg As String) As Boolean
            Dim what As String = LookFor
            If editor IsNot Nothing AndAlso what <> String.Empty Then
                Dim area As TextArea = editor.ActiveTextAreaControl.TextArea
                Dim doc As TextDocument = editor.Doc
                Dim text As String = doc.Text, cmp As StringComparison = StringComparison.CurrentCultureIgnoreCase
                Dim start As Integer = area.Caret.Offset, len As Integer = 0, at As Integer = -1
                If area.SelectionManager.HasSomethingSelected Then
                    start = area.SelectionManager.SelectionCollection(0).Offset
                    len = area.SelectionManager.SelectionCollection(0).Length
                End If
                If backward Then
                    Dim from As Integer = If(moveOn, start, start + len) - 1
                    If from >= 0 Then at = text.LastIndexOf(what, from, cmp)
                    If at < 0 AndAlso text.Length > 0 Then at = text.LastIndexOf(what, text.Length - 1, cmp)
                Else
                    at = text.IndexOf(what, Math.Min(If(moveOn, start + len, start), text.Length), cmp)
                    If at < 0 Then at = text.IndexOf(what, cmp)
                End If
                If at >= 0 Then
                    area.SelectionManager.SetSelection(doc.OffsetToPosition(at), doc.OffsetToPosition(at + what.Length))
                    area.Caret.UpdateCaretPosition()
                    Return True
                End If
            End If
            If Not String.IsNullOrEmpty(notFoundMsg) Then MessageBox.Show(notFoundMsg, Text)
            Return False
        End Function

        ' Closing only hides the dialog, so the program can show it again.
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            MyBase.OnFormClosing(e)
            If e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                Hide()
            End If
        End Sub
    End Class

End Namespace
