Namespace Global.vpwidget
    ''' <summary>
    ''' The device and view configuration: "key:value" lines kept in order. The "vars" entry lists
    ''' the longs of the device's variable block as channels, each a name with optional details in
    ''' parentheses, for example "vars:count,volts(unit=V,scale=1000,min=0,max=5),flags(base=2)".
    ''' </summary>
    Public Class cfgC
        Public varptr, varlen, wirePacketLen As Integer
        Public framesamples As Integer = 1000
        Public functprofile(31) As Integer
        Private keys As New List(Of String)
        Private entries As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private owner As compilerC
        Public Sub New(ByVal dev As compilerC)
            owner = dev
        End Sub

        Public Function hasEntry(ByVal k As String) As Boolean
            Return k IsNot Nothing AndAlso entries.ContainsKey(k)
        End Function
        ''' <summary>
        ''' The entry's text; a missing entry reads as empty and is added when set.
        ''' </summary>
        Public Property cfgstring(ByVal k As String) As String
            Get
                Dim v As String = Nothing
                If k IsNot Nothing AndAlso entries.TryGetValue(k, v) Then Return v
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If Not entries.ContainsKey(k) Then keys.Add(k)
                entries(k) = value
            End Set
        End Property
        Public Function get_cfglist(ByVal k As String) As List(Of String)
            Return splitparens(cfgstring(k))
        End Function
        Public Sub set_cfglist(ByVal k As String, ByVal l As List(Of String))
            cfgstring(k) = joinc(l, ",")
        End Sub
        Public Sub remove(ByVal k As String)
            If entries.Remove(k) Then keys.RemoveAll(Function(x) String.Compare(x, k, True) = 0)
        End Sub
        ''' <summary>
        ''' Drops every entry and the device's packet layout, which a new configuration sets again;
        ''' the channels of dev too when one is given.
        ''' </summary>
        Public Sub clear(ByVal dev As compilerC)
            keys.Clear()
            entries.Clear()
            varptr = 0 : varlen = 0 : wirePacketLen = 0
            If owner.dat IsNot Nothing Then
                For Each a As ExtData.extArray In owner.dat.array
                    a.len = 0
                Next
            End If
            If dev IsNot Nothing AndAlso dev.dat IsNot Nothing Then dev.dat.ch.Clear() : dev.dat.numCh = 0
        End Sub

        ''' <summary>
        ''' Takes configuration lines into the entries; "vars" rebuilds the device's channels.
        ''' A line without a colon is a configuration error.
        ''' </summary>
        Public Sub process(ByVal dev As compilerC, ByVal lines() As String)
            If lines Is Nothing Then Return
            For Each l As String In lines
                If l Is Nothing Then Continue For
                l = l.Trim(ControlChars.Cr, ControlChars.Lf, " "c)
                If l = String.Empty OrElse l.StartsWith("'") Then Continue For
                Dim i As Integer = l.IndexOf(":"c)
                If i < 1 Then Throw New vpcfgex("configuration line without key: " & l)
                cfgstring(l.Substring(0, i).Trim) = l.Substring(i + 1).Trim
            Next
            If dev IsNot Nothing AndAlso dev.dat IsNot Nothing Then makech(dev)
        End Sub
        ''' <summary>
        ''' One channel for each long of the variable block, named and scaled by "vars".
        ''' </summary>
        Private Sub makech(ByVal dev As compilerC)
            Dim names As List(Of String) = get_cfglist("vars")
            Dim n As Integer = Math.Max(names.Count, varlen \ 4)
            dev.dat.ch.Clear()
            For i As Integer = 0 To n - 1
                Dim rest As String = Nothing
                Dim det As Dictionary(Of String, String) = If(i < names.Count, parsenamedetail(names(i), rest), New Dictionary(Of String, String))
                Dim c As New extch(dev.dat, If(rest > String.Empty, rest, "var" & i)) With {.boffset = i, .addr = dev.cfg.varptr + i * 4}
                For Each kv In det
                    Select Case kv.Key.ToLower
                        Case "unit" : c.unit = kv.Value
                        Case "scale" : c.scale = If(val(kv.Value) = 0, 1, val(kv.Value))
                        Case "min" : c.minv = val(kv.Value)
                        Case "max" : c.maxv = val(kv.Value)
                        Case "base" : c.base = vali(kv.Value)
                        Case "type" : c.type = vali(kv.Value)
                        Case "default" : c.defaultValue = val(kv.Value) : c.setVal = 1
                    End Select
                Next
                dev.dat.ch.Add(c)
            Next
            dev.dat.numCh = n
        End Sub

        ''' <summary>
        ''' The configuration as text, one entry a line through fmt ({0} key, {1} value, {2} line
        ''' end); an empty fmt is "key:value". The view's widgets first write their settings in,
        ''' and view becomes the start view (lowercase, as findtab compares it).
        ''' </summary>
        Public Function getcfgtext(ByVal dev As compilerC, ByVal view As String, ByVal widgets As wc, ByVal fmt As String) As String
            If String.IsNullOrEmpty(fmt) Then fmt = "{0}:{1}{2}"
            If widgets IsNot Nothing Then widgets._tocfg(String.Empty)
            If view > String.Empty Then cfgstring("startview") = view.ToLower
            Dim sb As New Text.StringBuilder
            For Each k As String In keys
                sb.AppendFormat(fmt, k, entries(k), vbCrLf)
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' "name(a=1,b=2)" gives {a:1, b:2} with rest "name"; an item without "=" has an empty
        ''' value.
        ''' </summary>
        Public Function parsenamedetail(ByVal s As String, ByRef rest As String) As Dictionary(Of String, String)
            Dim r As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            s = If(s, String.Empty).Trim
            Dim i As Integer = s.IndexOf("("c)
            If i < 0 Then rest = s : Return r
            rest = s.Substring(0, i).Trim
            For Each p As String In unparens(s.Substring(i))
                Dim v As String = Nothing
                Dim k As String = parsenamevalue(p, v)
                r(k) = v
            Next
            Return r
        End Function
        ''' <summary>
        ''' Splits at commas that are not inside parentheses.
        ''' </summary>
        Public Function splitparens(ByVal s As String) As List(Of String)
            Dim r As New List(Of String)
            If String.IsNullOrEmpty(s) Then Return r
            Dim depth, start As Integer
            For i As Integer = 0 To s.Length - 1
                Select Case s(i)
                    Case "("c : depth += 1
                    Case ")"c : depth -= 1
                    Case ","c
                        If depth = 0 Then r.Add(s.Substring(start, i - start).Trim) : start = i + 1
                End Select
            Next
            r.Add(s.Substring(start).Trim)
            Return r
        End Function
        ''' <summary>
        ''' The items of "(a,b,c)", or of "a,b,c".
        ''' </summary>
        Public Function unparens(ByVal s As String) As List(Of String)
            s = If(s, String.Empty).Trim
            If s.StartsWith("(") AndAlso s.EndsWith(")") Then s = s.Substring(1, s.Length - 2)
            Return splitparens(s)
        End Function
        ''' <summary>
        ''' "name=value" gives name and sets value; without "=" the value is empty.
        ''' </summary>
        Public Function parsenamevalue(ByVal s As String, ByRef value As String) As String
            Dim i As Integer = s.IndexOf("="c)
            If i < 0 Then value = String.Empty : Return s.Trim
            value = s.Substring(i + 1).Trim
            Return s.Substring(0, i).Trim
        End Function
    End Class
End Namespace
