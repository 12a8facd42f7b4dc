' Plain stand-in for the outside VPEdit.TextEditor component (its control side), written from the
' program's calls. A RichTextBox shows one document at a time, with an icon bar on the left for
' breakpoints, bookmarks and the current-line arrow. The document holds the text (changeDoc swaps
' it); the box only shows it, with one character per line break.
Imports System.Drawing.Printing
Imports VPEdit.TextEditor.Document

Namespace VPEdit.TextEditor

    ' X is the column, Y the line.
    Public Structure TextLocation
        Public X As Integer
        Public Y As Integer
        Public Sub New(column As Integer, line As Integer)
            X = column
            Y = line
        End Sub
    End Structure

    Public MustInherit Class TextEditorControlBase
        Inherits UserControl
        Public MustOverride Property Document As IDocument
    End Class

    Public Class TextEditorControl
        Inherits TextEditorControlBase

        Friend ReadOnly Box As New EditBox
        Friend ReadOnly IconBar As New Panel With {.Dock = DockStyle.Left, .Width = 20, .AllowDrop = True, .Visible = False}
        Friend Doc As TextDocument
        Private syncing As Boolean, pending As Boolean, iconBarOn As Boolean
        Private updating As Integer

        Public ReadOnly Property ActiveTextAreaControl As TextAreaControl
        Public Property FileName As String
        Public Property ConvertTabsToSpaces As Boolean
        ' Header and footer lines of the printout.
        Public Property hdr As String = String.Empty
        Public Property bot As String = String.Empty

        Public Sub New()
            ActiveTextAreaControl = New TextAreaControl(Me) With {.Dock = DockStyle.Fill}
            With Box
                .Owner = Me
                .Dock = DockStyle.Fill
                .BorderStyle = BorderStyle.None
                .WordWrap = False
                .AcceptsTab = True
                .HideSelection = False
                .DetectUrls = False
                .AllowDrop = True
            End With
            ActiveTextAreaControl.Controls.Add(Box)
            ActiveTextAreaControl.Controls.Add(IconBar)
            Controls.Add(ActiveTextAreaControl)
            AddHandler Box.TextChanged, AddressOf BoxTextChanged
            AddHandler Box.VScroll, Sub() IconBar.Invalidate()
            AddHandler Box.Resize, Sub() IconBar.Invalidate()
            AddHandler IconBar.Paint, AddressOf PaintIconBar
            AddHandler IconBar.MouseDown, AddressOf IconBarMouseDown
            For Each c As Control In New Control() {Box, IconBar}
                AddHandler c.DragEnter, Sub(s As Object, e As DragEventArgs) If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy
                AddHandler c.DragDrop, Sub(s As Object, e As DragEventArgs) If e.Data.GetDataPresent(DataFormats.FileDrop) Then Doc.DropFile(e)
            Next
            changeDoc(Nothing)
        End Sub

        Public Overrides Property Document As IDocument
            Get
                Return Doc
            End Get
            Set(value As IDocument)
                changeDoc(value)
            End Set
        End Property

        ' Shows d (a fresh empty document for Nothing) in place of the current one.
        Public Sub changeDoc(d As IDocument)
            If d Is Nothing Then d = New TextDocument
            If d Is Doc Then Return
            If Doc IsNot Nothing Then Doc.View = Nothing
            Doc = CType(d, TextDocument)
            Doc.View = Me
            syncing = True
            Box.Text = Doc.Text.Replace(vbCrLf, vbLf)
            Box.Select(0, 0)
            syncing = False
            Doc.MarkerStrategy.Changed = True
            Refresh()
        End Sub

        Public ReadOnly Property TextEditorProperties As TextEditorProperties
            Get
                Return Doc.TextEditorProperties
            End Get
        End Property

        Public Property IsIconBarVisible As Boolean
            Get
                Return iconBarOn
            End Get
            Set(value As Boolean)
                iconBarOn = value
                IconBar.Visible = value
            End Set
        End Property

        Public Overrides Property Text As String
            Get
                Return If(Doc Is Nothing, String.Empty, Doc.Text)
            End Get
            Set(value As String)
                If Doc IsNot Nothing Then Doc.SetContent(value)
            End Set
        End Property

        ' While updating, Refresh is held back and done once by the last EndUpdate.
        Public Sub BeginUpdate()
            updating += 1
        End Sub

        Public Sub EndUpdate()
            updating = Math.Max(0, updating - 1)
            If updating = 0 AndAlso pending Then
                pending = False
                Refresh()
            End If
        End Sub

        Public Overrides Sub Refresh()
            If updating > 0 Then
                pending = True
                Return
            End If
            If Doc.MarkerStrategy.Changed Then ApplyMarkers()
            ' The icon bar draws the current-line arrow, which moves with the markers.
            IconBar.Invalidate()
            MyBase.Refresh()
        End Sub

        ' Prints the document's lines, hdr above and bot below them on each page.
        Public ReadOnly Property PrintDocument As PrintDocument
            Get
                Dim pd As New PrintDocument With {.DocumentName = If(FileName, String.Empty)}
                Dim line As Integer = 0
                AddHandler pd.BeginPrint, Sub() line = 0
                AddHandler pd.PrintPage,
                    Sub(sender As Object, e As PrintPageEventArgs)
                        Dim g As Graphics = e.Graphics, r As Rectangle = e.MarginBounds
                        Dim h As Single = Font.GetHeight(g), y As Single = r.Top
                        g.DrawString(hdr, Font, Brushes.Black, r.Left, r.Top - 2 * h)
                        g.DrawString(bot, Font, Brushes.Black, r.Left, r.Bottom + h)
                        While line < Doc.TotalNumberOfLines AndAlso y + h <= r.Bottom
                            Dim ls As LineSegment = Doc.GetLineSegment(line)
                            g.DrawString(Doc.GetText(ls.Offset, ls.Length), Font, Brushes.Black, r.Left, y)
                            y += h
                            line += 1
                        End While
                        e.HasMorePages = line < Doc.TotalNumberOfLines
                    End Sub
                Return pd
            End Get
        End Property

        Protected Overrides Sub OnFontChanged(e As EventArgs)
            MyBase.OnFontChanged(e)
            If Doc Is Nothing Then Return
            Box.Font = Font
            Doc.MarkerStrategy.Changed = True
            Refresh()
        End Sub

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            MyBase.OnGotFocus(e)
            Box.Focus()
        End Sub

        ' The document changed: ed is the edit (Nothing for new contents). Unless the box made
        ' the change itself, the box follows; then TextChanged is raised.
        Friend Sub DocumentChanged(ed As Edit, fromView As Boolean)
            If Not fromView Then
                syncing = True
                If ed Is Nothing Then
                    Box.Text = Doc.Text.Replace(vbCrLf, vbLf)
                Else
                    Box.Select(Doc.ToView(ed.Offset), ed.Removed.Replace(vbCrLf, vbLf).Length)
                    Box.SelectedText = ed.Inserted.Replace(vbCrLf, vbLf)
                End If
                syncing = False
            End If
            IconBar.Invalidate()
            OnTextChanged(EventArgs.Empty)
        End Sub

        ' Typing, cutting and pasting in the box: the changed span goes to the document.
        Private Sub BoxTextChanged(sender As Object, e As EventArgs)
            If syncing Then Return
            Dim old As String = Doc.Text, now As String = TextDocument.Normalize(Box.Text)
            Dim n As Integer = Math.Min(old.Length, now.Length), p As Integer = 0, q As Integer = 0
            While p < n AndAlso old(p) = now(p)
                p += 1
            End While
            While q < n - p AndAlso old(old.Length - 1 - q) = now(now.Length - 1 - q)
                q += 1
            End While
            If p = old.Length AndAlso p = now.Length Then Return
            Doc.Replace(p, old.Length - p - q, now.Substring(p, now.Length - p - q), 0, True)
        End Sub

        ' Keys the box would otherwise handle itself go through the document and the clipboard.
        Friend Function HandleKey(k As Keys) As Boolean
            Dim act As Actions.IEditAction
            Dim ta As TextArea = ActiveTextAreaControl.TextArea
            Select Case k
                Case Keys.Control Or Keys.Z : act = New Actions.Undo
                Case Keys.Control Or Keys.Y : act = New Actions.Redo
                Case Keys.Control Or Keys.C : act = New Actions.Copy
                Case Keys.Control Or Keys.X : act = New Actions.Cut
                Case Keys.Control Or Keys.V, Keys.Shift Or Keys.Insert : act = New Actions.Paste
                Case Keys.Tab
                    If Not ConvertTabsToSpaces Then Return False
                    Dim n As Integer = Math.Max(1, Doc.TextEditorProperties.IndentationSize)
                    ta.ReplaceSelection(New String(" "c, n - ta.Caret.Position.X Mod n))
                    Return True
                Case Else : Return False
            End Select
            act.Execute(ta)
            ta.Caret.UpdateCaretPosition()
            Return True
        End Function

        ' Recolours the box from the document's markers; the first marker in the list wins.
        ' Background markers also set their text bold, as Mono's RichTextBox draws no background
        ' (the font goes first: Mono drops a font set after a background colour).
        Private Sub ApplyMarkers()
            Dim s As Integer = Box.SelectionStart, l As Integer = SelLength(), top As Integer = FirstLine()
            syncing = True
            Box.SelectAll()
            Box.SelectionFont = Box.Font
            Box.SelectionColor = Box.ForeColor
            Box.SelectionBackColor = Box.BackColor
            Dim ms As List(Of TextMarker) = Doc.MarkerStrategy.Markers
            For i As Integer = ms.Count - 1 To 0 Step -1
                Dim a As Integer = Doc.ToView(ms(i).Offset)
                Box.Select(a, Doc.ToView(ms(i).Offset + ms(i).Length) - a)
                If ms(i).TextMarkerType = TextMarkerType.ColouredText Then
                    Box.SelectionColor = ms(i).Color
                Else
                    Box.SelectionFont = New Font(Box.Font, FontStyle.Bold)
                    Box.SelectionBackColor = ms(i).Color
                End If
            Next
            ShowAt(top, s, l)
            syncing = False
            Doc.MarkerStrategy.Changed = False
        End Sub

        Friend Function FirstLine() As Integer
            Return Box.GetLineFromCharIndex(Box.GetCharIndexFromPosition(New Point(1, 1)))
        End Function

        ' Height of a line in the box, measured between the first two lines when there are two.
        Friend Function LineHeight() As Integer
            If Doc.TotalNumberOfLines > 1 Then
                Dim h As Integer = Box.GetPositionFromCharIndex(ViewLineStart(1)).Y - Box.GetPositionFromCharIndex(0).Y
                If h > 0 Then Return h
            End If
            Return Box.Font.Height
        End Function

        Friend Function VisibleLines() As Integer
            Return Math.Max(1, Box.ClientSize.Height \ LineHeight())
        End Function

        ' The box's SelectionLength is not used: Mono's counts each line break twice.
        Friend Function SelLength() As Integer
            Return Box.SelectedText.Replace(vbCrLf, vbLf).Length
        End Function

        Friend Function ViewLineStart(line As Integer) As Integer
            Return Doc.ToView(Doc.GetLineSegment(line).Offset)
        End Function

        ' Shows line top as the first line and selects l characters from index s. The box keeps
        ' its caret in view, so a selection outside that view gives way to a caret on line top.
        Friend Sub ShowAt(top As Integer, s As Integer, l As Integer)
            top = Math.Max(0, Math.Min(top, Doc.TotalNumberOfLines - 1))
            Dim caretLine As Integer = Box.GetLineFromCharIndex(s)
            If FirstLine() <> top Then
                Box.Select(Box.TextLength, 0)
                Box.ScrollToCaret()
                Box.Select(ViewLineStart(top), 0)
                Box.ScrollToCaret()
            End If
            If caretLine >= top AndAlso caretLine < top + VisibleLines() Then
                Box.Select(s, l)
            Else
                Box.Select(ViewLineStart(top), 0)
            End If
        End Sub

        ' Icon bar rows start at the first shown line's top and are LineHeight apart.
        Private Sub PaintIconBar(sender As Object, e As PaintEventArgs)
            Dim g As Graphics = e.Graphics, h As Integer = LineHeight(), first As Integer = FirstLine()
            Dim arrow As Integer = If(Doc.arrowy >= 0, Doc.arrowy \ h, -1)
            Dim y As Integer = Box.GetPositionFromCharIndex(ViewLineStart(first)).Y, w As Integer = IconBar.Width
            For line As Integer = first To Doc.TotalNumberOfLines - 1
                If y > IconBar.Height Then Exit For
                Dim r As New Rectangle(3, y + 1, w - 6, h - 2)
                If Doc.breakpoints.Contains(line) Then g.FillEllipse(Brushes.Firebrick, r)
                If Doc.BookmarkManager.IsMarked(line) Then g.DrawRectangle(Pens.RoyalBlue, r)
                If line = arrow Then
                    Dim pts As Point() = {New Point(2, y + 2), New Point(w - 3, y + h \ 2), New Point(2, y + h - 2)}
                    g.FillPolygon(Brushes.Gold, pts)
                    g.DrawPolygon(Pens.DarkGoldenrod, pts)
                End If
                y += h
            Next
        End Sub

        ' A left click on the icon bar toggles the breakpoint of the line beside it.
        Private Sub IconBarMouseDown(sender As Object, e As MouseEventArgs)
            Dim first As Integer = FirstLine(), top As Integer = Box.GetPositionFromCharIndex(ViewLineStart(first)).Y
            If e.Button <> MouseButtons.Left OrElse e.Y < top Then Return
            Dim line As Integer = first + (e.Y - top) \ LineHeight()
            If line >= Doc.TotalNumberOfLines Then Return
            Doc.ToggleBreakpoint(line)
            IconBar.Invalidate()
        End Sub
    End Class

    ' The box hands its command keys to the control first (on key down: Mono's box never calls
    ' ProcessCmdKey), so the box's own undo and clipboard do not run.
    Friend Class EditBox
        Inherits RichTextBox
        Friend Owner As TextEditorControl
        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            If Owner IsNot Nothing AndAlso Owner.HandleKey(e.KeyData) Then
                e.Handled = True
                e.SuppressKeyPress = True
            Else
                MyBase.OnKeyDown(e)
            End If
        End Sub
        ' The character of a key taken above (a Tab turned into spaces, a control key) is dropped.
        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            If (e.KeyChar = vbTab AndAlso Owner.ConvertTabsToSpaces) OrElse (AscW(e.KeyChar) < 32 AndAlso e.KeyChar <> vbCr AndAlso e.KeyChar <> vbBack) Then e.Handled = True
            MyBase.OnKeyPress(e)
        End Sub
    End Class

    Public Class TextAreaControl
        Inherits Panel
        Public ReadOnly Property TextArea As TextArea
        Public ReadOnly Property SelectionManager As SelectionManager
        Public ReadOnly Property Caret As Caret
        Private ReadOnly ed As TextEditorControl

        Friend Sub New(ed As TextEditorControl)
            Me.ed = ed
            TextArea = New TextArea(ed, Me)
            SelectionManager = TextArea.SelectionManager
            Caret = TextArea.Caret
        End Sub

        ' Puts line in the middle of the view unless it is shown already with at least
        ' threshold lines above and below it. A caret that would leave the view goes to line.
        Public Sub CenterViewOn(line As Integer, threshold As Integer)
            Dim first As Integer = ed.FirstLine(), shown As Integer = ed.VisibleLines()
            If line - first >= threshold AndAlso first + shown - 1 - line >= threshold Then Return
            Dim top As Integer = Math.Max(0, line - shown \ 2)
            Dim s As Integer = ed.Box.SelectionStart, l As Integer = ed.SelLength()
            Dim caretLine As Integer = ed.Box.GetLineFromCharIndex(s)
            If caretLine < top OrElse caretLine >= top + shown Then
                s = ed.ViewLineStart(Math.Min(line, ed.Doc.TotalNumberOfLines - 1))
                l = 0
            End If
            ed.ShowAt(top, s, l)
        End Sub

        ' Scrolls to y pixels from the top of the text, as TextArea.VirtualTop.Y reports it.
        Public Sub SetVScroll(y As Integer)
            ed.ShowAt(y \ ed.LineHeight(), ed.Box.SelectionStart, ed.SelLength())
        End Sub
    End Class

    Public Class TextArea
        Friend ReadOnly Editor As TextEditorControl
        Public ReadOnly Property MotherTextAreaControl As TextAreaControl
        Public ReadOnly Property SelectionManager As SelectionManager
        Public ReadOnly Property Caret As Caret
        Public ReadOnly Property TextView As TextView
        Public Property AutoClearSelection As Boolean = True

        Friend Sub New(ed As TextEditorControl, mother As TextAreaControl)
            Editor = ed
            MotherTextAreaControl = mother
            SelectionManager = New SelectionManager(ed)
            Caret = New Caret(ed)
            TextView = New TextView(ed)
        End Sub

        Public ReadOnly Property Document As IDocument
            Get
                Return Editor.Doc
            End Get
        End Property

        ' Scroll position in pixels: Y is the first shown line * line height.
        Public ReadOnly Property VirtualTop As Point
            Get
                Dim first As Integer = Editor.FirstLine()
                Return New Point(Math.Max(0, -Editor.Box.GetPositionFromCharIndex(Editor.ViewLineStart(first)).X), first * Editor.LineHeight())
            End Get
        End Property

        Public Sub Refresh()
            Editor.Refresh()
        End Sub

        Friend Sub ReplaceSelection(s As String)
            Editor.Box.SelectedText = TextDocument.Normalize(s).Replace(vbCrLf, vbLf)
        End Sub
    End Class

    Public Class TextView
        Private ReadOnly ed As TextEditorControl
        Friend Sub New(ed As TextEditorControl)
            Me.ed = ed
        End Sub

        Public ReadOnly Property FontHeight As Integer
            Get
                Return ed.LineHeight()
            End Get
        End Property

        ' Where the text is drawn in the text area. An empty rectangle lays it out again to fill
        ' the area beside the icon bar.
        Public Property DrawingPosition As Rectangle
            Get
                Return ed.Box.Bounds
            End Get
            Set(value As Rectangle)
                ed.Box.Dock = If(value.IsEmpty, DockStyle.Fill, DockStyle.None)
                If Not value.IsEmpty Then ed.Box.Bounds = value
                ed.ActiveTextAreaControl.PerformLayout()
            End Set
        End Property
    End Class

    Public Class Caret
        Private ReadOnly ed As TextEditorControl
        Friend Sub New(ed As TextEditorControl)
            Me.ed = ed
        End Sub

        Public ReadOnly Property Offset As Integer
            Get
                Return ed.Doc.FromView(ed.Box.SelectionStart)
            End Get
        End Property

        Public Property Position As TextLocation
            Get
                Return ed.Doc.OffsetToPosition(Offset)
            End Get
            Set(value As TextLocation)
                ed.Box.Select(ed.Doc.ToView(ed.Doc.PositionToOffset(value)), 0)
                ed.Box.ScrollToCaret()
            End Set
        End Property

        ' Brings the caret into view and redraws the icon bar after an edit.
        Public Sub UpdateCaretPosition()
            ed.Box.ScrollToCaret()
            ed.IconBar.Invalidate()
        End Sub
    End Class

    Public Class Selection
        Public ReadOnly Property Offset As Integer
        Public ReadOnly Property Length As Integer
        Friend Sub New(offset As Integer, length As Integer)
            Me.Offset = offset
            Me.Length = length
        End Sub
    End Class

    Public Class SelectionManager
        Private ReadOnly ed As TextEditorControl
        Friend Sub New(ed As TextEditorControl)
            Me.ed = ed
        End Sub

        Public ReadOnly Property HasSomethingSelected As Boolean
            Get
                Return ed.Box.SelectionLength > 0
            End Get
        End Property

        ' The selection in document offsets; empty when nothing is selected.
        Public ReadOnly Property SelectionCollection As List(Of Selection)
            Get
                Dim l As New List(Of Selection)
                If HasSomethingSelected Then
                    Dim a As Integer = ed.Doc.FromView(ed.Box.SelectionStart)
                    l.Add(New Selection(a, ed.Doc.FromView(ed.Box.SelectionStart + ed.SelLength()) - a))
                End If
                Return l
            End Get
        End Property

        Friend ReadOnly Property SelectedText As String
            Get
                If Not HasSomethingSelected Then Return String.Empty
                Dim s As Selection = SelectionCollection(0)
                Return ed.Doc.GetText(s.Offset, s.Length)
            End Get
        End Property

        Public Sub ClearSelection()
            ed.Box.Select(ed.Box.SelectionStart, 0)
        End Sub

        Public Sub SetSelection(a As TextLocation, b As TextLocation)
            Dim s As Integer = ed.Doc.ToView(ed.Doc.PositionToOffset(a)), e As Integer = ed.Doc.ToView(ed.Doc.PositionToOffset(b))
            ed.Box.Select(Math.Min(s, e), Math.Abs(e - s))
        End Sub
    End Class

End Namespace
