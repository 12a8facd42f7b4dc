' Plain stand-in for the find dialog that comes with the outside VPEdit.TextEditor component,
' written from the program's calls: ShowFor shows it for an editor, FindNext searches the
' editor's text from the caret (ignoring case, wrapping round), LookFor is the text searched for.
Imports VPEdit.TextEditor.Document

Namespace VPEdit.TextEditor

    Public Class FindAndReplaceForm
        Inherits Form

        Private ReadOnly findBox As New TextBox With {.Location = New Point(90, 10), .Width = 190}
        Private ReadOnly replaceBox As New TextBox With {.Location = New Point(90, 40), .Width = 190}
        Private ReadOnly replaceLabel As New Label With {.Text = "Replace with:", .Location = New Point(8, 43), .AutoSize = True}
        Private ReadOnly replaceButton As New Button With {.Text = "Replace", .Location = New Point(290, 66), .Width = 95}
        Private ReadOnly replaceAllButton As New Button With {.Text = "Replace all", .Location = New Point(290, 94), .Width = 95}
        Private editor As TextEditorControl
        Private Const cmp As StringComparison = StringComparison.CurrentCultureIgnoreCase

        Public Sub New()
            Dim nextButton As New Button With {.Text = "Find next", .Location = New Point(290, 8), .Width = 95}
            Dim prevButton As New Button With {.Text = "Find previous", .Location = New Point(290, 36), .Width = 95}
            Dim closeButton As New Button With {.Text = "Close", .Location = New Point(290, 122), .Width = 95}
            Controls.AddRange(New Control() {New Label With {.Text = "Find what:", .Location = New Point(8, 13), .AutoSize = True},
                findBox, replaceLabel, replaceBox, nextButton, prevButton, replaceButton, replaceAllButton, closeButton})
            FormBorderStyle = FormBorderStyle.FixedToolWindow
            ShowInTaskbar = False
            ClientSize = New Size(395, 155)
            AcceptButton = nextButton
            CancelButton = closeButton
            AddHandler nextButton.Click, Sub() FindNext(True, False, NotFound())
            AddHandler prevButton.Click, Sub() FindNext(True, True, NotFound())
            AddHandler replaceButton.Click, AddressOf ReplaceOne
            AddHandler replaceAllButton.Click, AddressOf ReplaceAll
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

        ' Shows the dialog for editor, with the replace row when replaceMode is set. A one-line
        ' selection in the editor becomes the text to look for.
        Public Sub ShowFor(owner As Form, editor As TextEditorControl, replaceMode As Boolean)
            Me.editor = editor
            For Each c As Control In New Control() {replaceLabel, replaceBox, replaceButton, replaceAllButton}
                c.Visible = replaceMode
            Next
            Text = If(replaceMode, "Find and replace", "Find")
            Dim s As String = editor.ActiveTextAreaControl.SelectionManager.SelectedText
            If s <> String.Empty AndAlso Not s.Contains(vbLf) Then LookFor = s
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
                Dim doc As TextDocument = CType(editor.Document, TextDocument)
                Dim text As String = doc.Text
                Dim start As Integer = area.Caret.Offset, len As Integer = 0
                If area.SelectionManager.HasSomethingSelected Then
                    start = area.SelectionManager.SelectionCollection(0).Offset
                    len = area.SelectionManager.SelectionCollection(0).Length
                End If
                Dim at As Integer = -1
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

        Private Function NotFound() As String
            Return String.Format("""{0}"" was not found.", LookFor)
        End Function

        ' Replaces the selection when it is the text looked for, then finds the next match.
        Private Sub ReplaceOne(sender As Object, e As EventArgs)
            If editor Is Nothing Then Return
            Dim area As TextArea = editor.ActiveTextAreaControl.TextArea
            If String.Equals(area.SelectionManager.SelectedText, LookFor, cmp) Then area.ReplaceSelection(replaceBox.Text)
            FindNext(True, False, NotFound())
        End Sub

        ' Replaces every match, last to first so the earlier offsets stay valid.
        Private Sub ReplaceAll(sender As Object, e As EventArgs)
            If editor Is Nothing OrElse LookFor = String.Empty Then Return
            Dim doc As TextDocument = CType(editor.Document, TextDocument)
            Dim text As String = doc.Text, at As Integer = text.Length, n As Integer = 0
            editor.BeginUpdate()
            Try
                Do
                    at = If(at > 0, text.LastIndexOf(LookFor, at - 1, cmp), -1)
                    If at < 0 Then Exit Do
                    doc.Replace(at, LookFor.Length, replaceBox.Text)
                    n += 1
                Loop
            Finally
                editor.EndUpdate()
            End Try
            MessageBox.Show(String.Format("{0} replaced.", n), Text)
        End Sub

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
