''' <summary>
''' A graph's trigger. In normal (and frame-synchronised) mode the graph shows the newest place,
''' at its middle, where the source channel (an index into the graph's channels) reached v2 or
''' above after being at v1 or below, its raw values masked with mask; in single mode the first
''' such place only; in auto mode the newest data. The device gets the same settings for its
''' frames.
''' </summary>
Public Class Trigger
    Public Shared extval As Integer
    Public runMode As trigMode = trigMode.auto
    Public v1, v2, source As Integer
    Public mask As Integer = -1
    Public statstr As String = String.Empty
    ''' <summary>
    ''' A single trigger has happened; the graph holds it.
    ''' </summary>
    Public fired As Boolean

    Public Function isactive() As Boolean
        Return runMode <> trigMode.auto
    End Function
    ''' <summary>
    ''' Takes the settings of a graph's "trigger(mode=normal,source=0,v1=..,v2=..,mask=..)" item.
    ''' </summary>
    Public Sub fromcfg(ByVal s As Dictionary(Of String, String))
        For Each kv As KeyValuePair(Of String, String) In s
            Select Case kv.Key.ToLower
                Case "mode" : runMode = CType([Enum].Parse(GetType(trigMode), kv.Value, True), trigMode)
                Case "source" : source = vali(kv.Value)
                Case "v1" : v1 = vali(kv.Value)
                Case "v2" : v2 = vali(kv.Value)
                Case "mask" : mask = vali(kv.Value)
            End Select
        Next
        fired = False
    End Sub
    Public Overrides Function ToString() As String
        Return String.Format("trigger(mode={0},source={1},v1={2},v2={3},mask={4})", runMode, source, v1, v2, mask)
    End Function
End Class
