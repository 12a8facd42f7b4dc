Namespace Global.vpwidget
    ''' <summary>
    ''' Device customisations by name.
    ''' </summary>
    Public Class customC
        ''' <summary>
        ''' One device customisation: its rate limit and a table of settings, read from
        ''' configs\name.txt ("key=value" lines) when that file exists.
        ''' </summary>
        Public Class nodeC
            Public name As String
            Public device As String
            Public maxbaud As Integer = 115200
            Public dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Public Sub New(ByVal n As String)
                name = n
                device = n
                If extd Is Nothing OrElse extd.cfgdir Is Nothing Then Return
                Dim f As String = IO.Path.Combine(extd.cfgdir, n & ".txt")
                If Not IO.File.Exists(f) Then Return
                For Each l As String In IO.File.ReadAllLines(f)
                    Dim v As String = Nothing
                    Dim k As String = d.cfg.parsenamevalue(l, v)
                    If k > String.Empty Then dict(k) = v
                Next
                If dict.ContainsKey("maxbaud") Then maxbaud = vali(dict("maxbaud"))
                If dict.ContainsKey("device") Then device = dict("device")
            End Sub
            ''' <summary>
            ''' A setting of this device; a missing one is a configuration error when needed.
            ''' </summary>
            Public Function getdict(ByVal key As String, ByVal needed As Boolean) As String
                If dict.ContainsKey(key) Then Return dict(key)
                If needed Then Throw New vpcfgex("device " & name & " has no setting " & key)
                Return String.Empty
            End Function
        End Class
    End Class
End Namespace
