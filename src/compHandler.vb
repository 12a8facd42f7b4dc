Imports System.Text.RegularExpressions
''' <summary>
''' The C compiler's messages for cPropGCC: each is shown; the first "file:line[:col]: error: text"
''' fills the compile error and fails the step.
''' </summary>
Public Class compHandler
    Inherits propgccHandler
    Protected pat As String = "^(.+?):(\d+):(?:\d+:)?\s*(?:fatal )?error:\s*(.*)$"
    Public Sub New(ByVal o As Object)
        MyBase.New(o)
    End Sub
    Public Overrides Sub upd(ByVal s As String)
        If s Is Nothing Then Return
        MyBase.upd(s)
        Dim m As Match = Regex.Match(s, pat, RegexOptions.IgnoreCase)
        If Not m.Success Then Return
        With d.lresult.Compile
            If .Error = String.Empty Then
                .Filename = getf(m.Groups(1).Value)
                .line = vali(m.Groups(2).Value) - 1
                .Error = m.Groups(3).Value
            End If
        End With
        CType(obj, cPropGCC).failt(m.Groups(3).Value)
    End Sub
End Class
