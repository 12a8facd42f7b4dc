Imports vpwidget

''' <summary>
''' The IDE's panes, debugger and shared debug state, reached unqualified or as a.name.
''' </summary>
Public Module a
    Public mdbg As allW
    Public mEditor As New Editor
    Public mcall As callP
    Public mwatch As watchP
    Public mpins As pinsP
    Public mprof As profilerp
    Public mintp As interpreterP
    Public mtermp As terminalP
    Public mmem As MemP
    Public mfiles As New filesP
    Public mobjects As New objectsP
    Public adb As Debugger2 = New debuglogic
    Public wl As New DebuggerVars
    Public stackt As New List(Of String)
    ''' <summary>
    ''' Set when a link starts: the IDE's watch loop then sends the "init" defaults once.
    ''' </summary>
    Public dosync As Boolean
    Public debugg As Boolean
    ''' <summary>
    ''' Key of the video background processor in extd.obj.
    ''' </summary>
    Public Const obg As String = "background"

    ''' <summary>
    ''' Text of a source file; a missing file gives an empty text.
    ''' </summary>
    Public Function gettext(ByVal fn As String) As String
        If fn Is Nothing OrElse Not IO.File.Exists(fn) Then Return String.Empty
        Return IO.File.ReadAllText(fn, Text.Encoding.Default)
    End Function
End Module
