Imports VPEdit.TextEditor.Document

''' <summary>
''' What the IDE keeps for one editor tab: its document, file, view position and breakpoints.
''' </summary>
Public Class tabdata
    Public sedoc As IDocument
    Public mtab As TabPage
    Public nick As String = String.Empty
    Public ext As String = String.Empty
    Public fn As String = String.Empty
    ''' <summary>
    ''' The project (.vpprj) or the file whose object the tab's file is; empty for none.
    ''' </summary>
    Public prj As String = String.Empty
    Public noname As Boolean
    ''' <summary>
    ''' Scroll top in pixels, and the selection as start offset and length (0: caret only).
    ''' </summary>
    Public pos, selstart, selend As Integer
    Public bkpt As New List(Of Integer)
    Private same As Boolean = True

    ''' <summary>
    ''' False once the text is edited. Setting it shows the state in the tab's caption: the file
    ''' name, with a trailing "*" while changed.
    ''' </summary>
    Public Property unchanged As Boolean
        Get
            Return same
        End Get
        Set(ByVal value As Boolean)
            same = value
            If mtab IsNot Nothing Then mtab.Text = nick & If(value, String.Empty, "*")
        End Set
    End Property
End Class
