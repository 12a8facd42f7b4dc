' Plain stand-in for the outside VPEdit.TextEditor component (its edit actions), written from the
' program's calls: clipboard, undo and bookmark actions run on a TextArea.
Imports VPEdit.TextEditor.Document

Namespace VPEdit.TextEditor.Actions

    Public Interface IEditAction
        Sub Execute(textArea As TextArea)
    End Interface

    Public Class Copy
        Implements IEditAction
        Public Sub Execute(textArea As TextArea) Implements IEditAction.Execute
            If textArea.SelectionManager.HasSomethingSelected Then Clipboard.SetText(textArea.SelectionManager.SelectedText)
        End Sub
    End Class

    Public Class Cut
        Implements IEditAction
        Public Sub Execute(textArea As TextArea) Implements IEditAction.Execute
            If Not textArea.SelectionManager.HasSomethingSelected Then Return
            Clipboard.SetText(textArea.SelectionManager.SelectedText)
            textArea.ReplaceSelection(String.Empty)
        End Sub
    End Class

    ' Pastes the clipboard's plain text over the selection.
    Public Class Paste
        Implements IEditAction
        Public Sub Execute(textArea As TextArea) Implements IEditAction.Execute
            If Clipboard.ContainsText() Then textArea.ReplaceSelection(Clipboard.GetText())
        End Sub
    End Class

    Public Class Undo
        Implements IEditAction
        Public Sub Execute(textArea As TextArea) Implements IEditAction.Execute
            CType(textArea.Document, TextDocument).Undo()
        End Sub
    End Class

    Public Class Redo
        Implements IEditAction
        Public Sub Execute(textArea As TextArea) Implements IEditAction.Execute
            CType(textArea.Document, TextDocument).Redo()
        End Sub
    End Class

    ' Sets or clears the bookmark on the caret's line.
    Public Class ToggleBookmark
        Implements IEditAction
        Public Sub Execute(textArea As TextArea) Implements IEditAction.Execute
            textArea.Document.BookmarkManager.Toggle(textArea.Caret.Position.Y)
            textArea.Editor.IconBar.Invalidate()
        End Sub
    End Class

    Public Class GotoPrevBookmark
        Implements IEditAction
        Private ReadOnly take As Predicate(Of Bookmark)
        Public Sub New(predicate As Predicate(Of Bookmark))
            take = predicate
        End Sub
        Public Sub Execute(textArea As TextArea) Implements IEditAction.Execute
            BookmarkMoves.Go(textArea, take, -1)
        End Sub
    End Class

    Public Class GotoNextBookmark
        Implements IEditAction
        Private ReadOnly take As Predicate(Of Bookmark)
        Public Sub New(predicate As Predicate(Of Bookmark))
            take = predicate
        End Sub
        Public Sub Execute(textArea As TextArea) Implements IEditAction.Execute
            BookmarkMoves.Go(textArea, take, 1)
        End Sub
    End Class

    Friend Module BookmarkMoves
        ' Moves the caret to the nearest bookmark that take accepts, after (dir 1) or before
        ' (dir -1) the caret's line, wrapping round at the end of the document.
        Friend Sub Go(textArea As TextArea, take As Predicate(Of Bookmark), dir As Integer)
            Dim here As Integer = textArea.Caret.Position.Y
            Dim lines As List(Of Integer) = textArea.Document.BookmarkManager.Marks.FindAll(take).ConvertAll(Function(b) b.LineNumber)
            If lines.Count = 0 Then Return
            lines.Sort()
            If dir < 0 Then lines.Reverse()
            Dim i As Integer = lines.FindIndex(Function(l) (l - here) * dir > 0)
            textArea.Caret.Position = New TextLocation(0, lines(Math.Max(0, i)))
        End Sub
    End Module

End Namespace
