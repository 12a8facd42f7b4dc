''' <summary>
''' One channel row of the value editor widget: the channel (ext), the channel whose value the row
''' shows when another (vch), the row's widgets (wcl(0) the label), the control modes and labels.
''' Written "name(mode=a|b,label=x|y,v=other)"; parse also takes the channel's min, max and default.
''' </summary>
Public Class editCh
    Public ext, vch As extch
    Public wcl As New List(Of wc)
    Public mode() As String = New String() {}
    Public labelstr As String

    ''' <summary>
    ''' Reads an item; an unknown channel throws.
    ''' </summary>
    Public Sub parse(ByVal s As String)
        Dim n As String = Nothing
        Dim det As Dictionary(Of String, String) = d.cfg.parsenamedetail(s, n)
        ext = d.dat.lookup(n, True)
        For Each kv As KeyValuePair(Of String, String) In det
            Select Case kv.Key.ToLower
                Case "mode" : mode = kv.Value.Split("|"c)
                Case "label" : labelstr = kv.Value
                Case "v" : vch = d.dat.lookup(kv.Value, True)
                Case "min" : ext.minv = pval(kv.Value)
                Case "max" : ext.maxv = pval(kv.Value)
                Case "default"
                    ext.defaultValue = pval(kv.Value)
                    ext.setVal = 1
            End Select
        Next
    End Sub
    Public Overrides Function ToString() As String
        Dim l As New List(Of String)
        If mode.Length > 0 Then l.Add("mode=" & String.Join("|", mode))
        If labelstr IsNot Nothing Then l.Add("label=" & labelstr)
        If vch IsNot Nothing Then l.Add("v=" & vch.name)
        Return ext.name & If(l.Count > 0, "(" & joinc(l, ",") & ")", String.Empty)
    End Function
End Class
