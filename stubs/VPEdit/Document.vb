' Plain stand-in for the outside VPEdit.TextEditor component (its document side), written from the
' program's calls. A document keeps its own text (lines end in CRLF), markers, bookmarks,
' breakpoints and undo history, so it can be swapped out of the control and back.
Imports System.IO

Namespace VPEdit.TextEditor.Document

    ''' <summary>
    ''' TextDocument holds its text as one string with CRLF line ends and rebuilds its table of
    ''' LineSegment offsets and lengths each time that string changes. Every edit passes through
    ''' Replace, which clamps the offset and length to the text, drops edits that change nothing,
    ''' files the Edit on the undo or redo list by kind and then tells the attached View. Undo and
    ''' Redo pop the last Edit and replay its inverse through Replace, so each step moves to the
    ''' opposite list. Document offsets turn into control indexes by subtracting the line number,
    ''' and LineAt binary-searches the line table for either kind of position.
    ''' </summary>
    Public Enum DocumentSelectionMode
        Normal = 0
    End Enum

    ' The program uses 1 (paint the background) and 3 (colour the text).
    Public Enum TextMarkerType
        Background = 1
        ColouredText = 3
    End Enum

    Public Class TextMarker
        Public ReadOnly Property Offset As Integer
        Public ReadOnly Property Length As Integer
        Public ReadOnly Property TextMarkerType As TextMarkerType
        Public ReadOnly Property Color As Color
        Public Sub New(offset As Integer, length As Integer, type As TextMarkerType, color As Color)
            Me.Offset = offset
            Me.Length = length
            TextMarkerType = type
            Me.Color = color
        End Sub
    End Class

    Public Class MarkerStrategy
        Friend ReadOnly Markers As New List(Of TextMarker)
        ' Set when the list changes, so the control repaints the colours on its next Refresh.
        Friend Changed As Boolean
        Public Sub InsertMarker(index As Integer, marker As TextMarker)
            Markers.Insert(index, marker)
            Changed = True
        End Sub
        ' Drops every marker; True when there were any.
        Public Function Clear() As Boolean
            If Markers.Count = 0 Then Return False
            Markers.Clear()
            Changed = True
            Return True
        End Function
    End Class

    Public Class Bookmark
        Public Property LineNumber As Integer
        Friend Sub New(line As Integer)
            LineNumber = line
        End Sub
    End Class

    Public Class BookmarkManager
        Public ReadOnly Property Marks As New List(Of Bookmark)
        Friend Function IsMarked(line As Integer) As Boolean
            Return Marks.Exists(Function(b) b.LineNumber = line)
        End Function
        Friend Sub Toggle(line As Integer)
            If Marks.RemoveAll(Function(b) b.LineNumber = line) = 0 Then Marks.Add(New Bookmark(line))
        End Sub
    End Class

    ' One line: Offset of its first character and Length without the line break.
    Public Class LineSegment
        Public ReadOnly Property Offset As Integer
        Public ReadOnly Property Length As Integer
        Friend Sub New(offset As Integer, length As Integer)
            Me.Offset = offset
            Me.Length = length
        End Sub
    End Class

    ' Offset carries the line number for BreakpointToggled.
    Public Class DocumentEventArgs
        Inherits EventArgs
        Public ReadOnly Property Offset As Integer
        Friend Sub New(offset As Integer)
            Me.Offset = offset
        End Sub
    End Class

    ' No colouring: the strategy only names the file type it was made for.
    Public Class HighlightingStrategy
        Public ReadOnly Property Name As String
        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class HighlightingStrategyFactory
        Public Shared Function CreateHighlightingStrategyForFile(fileName As String) As HighlightingStrategy
            Return New HighlightingStrategy(If(Path.GetExtension(If(fileName, String.Empty)), String.Empty).ToLower)
        End Function
    End Class

    Public Class TextEditorProperties
        Public Property ShowVerticalRuler As Boolean
        Public Property IndentationSize As Integer = 4
        Public Property DocumentSelectionMode As DocumentSelectionMode = DocumentSelectionMode.Normal
    End Class

    Public Class DocumentFactory
        Public Function CreateDocument() As IDocument
            Return New TextDocument
        End Function
    End Class

    Public Interface IDocument
        ReadOnly Property MarkerStrategy As MarkerStrategy
        ReadOnly Property BookmarkManager As BookmarkManager
        Property HighlightingStrategy As HighlightingStrategy
        ReadOnly Property TextEditorProperties As TextEditorProperties
        ReadOnly Property TotalNumberOfLines As Integer
        ReadOnly Property TextLength As Integer
        ' Y in pixels (line * FontHeight) of the current-line arrow, -1 for none.
        Property arrowy As Integer
        ReadOnly Property breakpoints As List(Of Integer)
        Function GetLineSegment(line As Integer) As LineSegment
        Function OffsetToPosition(offset As Integer) As TextLocation
        Sub Insert(offset As Integer, text As String)
        Sub Remove(offset As Integer, length As Integer)
        Event BreakpointToggled As EventHandler(Of DocumentEventArgs)
        Event FileDropped As DragEventHandler
    End Interface

    ' One change: at Offset, Removed was replaced by Inserted.
    Friend Class Edit
        Friend Offset As Integer
        Friend Removed As String
        Friend Inserted As String
    End Class

    Friend Class TextDocument
        Implements IDocument

        Private content As String = String.Empty
        Private ReadOnly lines As New List(Of LineSegment)
        Private ReadOnly undos As New List(Of Edit)
        Private ReadOnly redos As New List(Of Edit)
        ' The control showing this document, Nothing while it is swapped out.
        Friend View As TextEditorControl

        Public ReadOnly Property MarkerStrategy As New MarkerStrategy Implements IDocument.MarkerStrategy
        Public ReadOnly Property BookmarkManager As New BookmarkManager Implements IDocument.BookmarkManager
        Public Property HighlightingStrategy As HighlightingStrategy Implements IDocument.HighlightingStrategy
        Public ReadOnly Property TextEditorProperties As New TextEditorProperties Implements IDocument.TextEditorProperties
        Public Property arrowy As Integer = -1 Implements IDocument.arrowy
        Public ReadOnly Property breakpoints As New List(Of Integer) Implements IDocument.breakpoints
        Public Event BreakpointToggled As EventHandler(Of DocumentEventArgs) Implements IDocument.BreakpointToggled
        Public Event FileDropped As DragEventHandler Implements IDocument.FileDropped

        Friend Sub New()
            SplitLines()
        End Sub

        Public ReadOnly Property TotalNumberOfLines As Integer Implements IDocument.TotalNumberOfLines
            Get
                Return lines.Count
            End Get
        End Property

        Public ReadOnly Property TextLength As Integer Implements IDocument.TextLength
            Get
                Return content.Length
            End Get
        End Property

        Public Function GetLineSegment(line As Integer) As LineSegment Implements IDocument.GetLineSegment
            Return lines(line)
        End Function

        Public Function OffsetToPosition(offset As Integer) As TextLocation Implements IDocument.OffsetToPosition
            Dim line As Integer = LineAt(offset, False)
            Return New TextLocation(Column(line, offset - lines(line).Offset), line)
        End Function

        Public Sub Insert(offset As Integer, text As String) Implements IDocument.Insert
            Replace(offset, 0, text)
        End Sub

        Public Sub Remove(offset As Integer, length As Integer) Implements IDocument.Remove
            Replace(offset, length, String.Empty)
        End Sub

        Friend ReadOnly Property Text As String
            Get
                Return content
            End Get
        End Property

        Friend Shared Function Normalize(s As String) As String
            If s Is Nothing Then Return String.Empty
            Return s.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
        End Function

        ' New contents (a load): history and bookmarks start over.
        Friend Sub SetContent(s As String)
            content = Normalize(s)
            SplitLines()
            undos.Clear()
            redos.Clear()
            BookmarkManager.Marks.Clear()
            If View IsNot Nothing Then View.DocumentChanged(Nothing, False)
        End Sub

        ' The one place edits happen. kind 0 is a new edit, 1 applies an undo, 2 a redo;
        ' fromView is set when the control already shows the change.
        Friend Sub Replace(offset As Integer, length As Integer, ins As String, Optional kind As Integer = 0, Optional fromView As Boolean = False)
            offset = Math.Max(0, Math.Min(offset, content.Length))
            length = Math.Max(0, Math.Min(length, content.Length - offset))
            Dim ed As New Edit With {.Offset = offset, .Removed = content.Substring(offset, length), .Inserted = Normalize(ins)}
            If ed.Removed = ed.Inserted Then Return
            content = content.Remove(offset, length).Insert(offset, ed.Inserted)
            SplitLines()
            Select Case kind
                Case 0
                    redos.Clear()
                    Dim last As Edit = If(undos.Count > 0, undos(undos.Count - 1), Nothing)
                    ' Typing along one line stays one undo step.
                    If last IsNot Nothing AndAlso last.Removed = String.Empty AndAlso ed.Removed = String.Empty AndAlso ed.Inserted.Length = 1 AndAlso
                        last.Offset + last.Inserted.Length = offset AndAlso Not last.Inserted.Contains(vbLf) Then
                        last.Inserted &= ed.Inserted
                    Else
                        undos.Add(ed)
                    End If
                Case 1
                    redos.Add(ed)
                Case 2
                    undos.Add(ed)
            End Select
            If View IsNot Nothing Then View.DocumentChanged(ed, fromView)
        End Sub

        Friend Sub Undo()
            Reverse(undos, 1)
        End Sub

        Friend Sub Redo()
            Reverse(redos, 2)
        End Sub

        Private Sub Reverse(stack As List(Of Edit), kind As Integer)
            If stack.Count = 0 Then Return
            Dim ed As Edit = stack(stack.Count - 1)
            stack.RemoveAt(stack.Count - 1)
            Replace(ed.Offset, ed.Inserted.Length, ed.Removed, kind)
        End Sub

        Friend Function GetText(offset As Integer, length As Integer) As String
            Return content.Substring(offset, length)
        End Function

        Friend Function PositionToOffset(p As TextLocation) As Integer
            Dim line As Integer = Math.Max(0, Math.Min(p.Y, lines.Count - 1))
            Return lines(line).Offset + Column(line, p.X)
        End Function

        ' Document offset to the control's index, where each line break is one character.
        Friend Function ToView(offset As Integer) As Integer
            offset = Math.Max(0, Math.Min(offset, content.Length))
            Dim line As Integer = LineAt(offset, False)
            Return lines(line).Offset - line + Column(line, offset - lines(line).Offset)
        End Function

        Friend Function FromView(index As Integer) As Integer
            Dim line As Integer = LineAt(index, True)
            Return lines(line).Offset + Column(line, index - (lines(line).Offset - line))
        End Function

        ' The line holding pos, a document offset or (view) an index in the control.
        Friend Function LineAt(pos As Integer, view As Boolean) As Integer
            Dim lo As Integer = 0, hi As Integer = lines.Count - 1
            While lo < hi
                Dim m As Integer = (lo + hi + 1) \ 2
                If lines(m).Offset - If(view, m, 0) <= pos Then lo = m Else hi = m - 1
            End While
            Return lo
        End Function

        Friend Sub ToggleBreakpoint(line As Integer)
            If Not breakpoints.Remove(line) Then breakpoints.Add(line)
            RaiseEvent BreakpointToggled(Me, New DocumentEventArgs(line))
        End Sub

        Friend Sub DropFile(e As DragEventArgs)
            RaiseEvent FileDropped(Me, e)
        End Sub

        Private Function Column(line As Integer, col As Integer) As Integer
            Return Math.Max(0, Math.Min(col, lines(line).Length))
        End Function

        Private Sub SplitLines()
            lines.Clear()
            Dim start As Integer = 0
            Dim i As Integer = content.IndexOf(vbCrLf, StringComparison.Ordinal)
            While i >= 0
                lines.Add(New LineSegment(start, i - start))
                start = i + 2
                i = content.IndexOf(vbCrLf, start, StringComparison.Ordinal)
            End While
            lines.Add(New LineSegment(start, content.Length - start))
        End Sub
    End Class

End Namespace
