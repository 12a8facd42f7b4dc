Imports System.Text.RegularExpressions

''' <summary>
''' A DDE item read or watched by a client: channel names separated by commas, optionally
''' followed by a trigger, "@ch>v" (advise when ch rises above v) or "@ch&lt;v" (when it falls below).
''' </summary>
Public Class aviseC
    ''' <summary>
    ''' 1 advise on every tick; 2 when trigCh rises above trigV, 3 when it falls below.
    ''' </summary>
    Public mode As Integer
    Public trigCh As extch
    ''' <summary>
    ''' The trigger level and trigCh's last value, in device units (as extch.getdbl).
    ''' </summary>
    Public trigV, oldv As Double
    Public topic, item As String
    Private chs As New List(Of extch)

    ''' <summary>
    ''' Reads the item; gives Nothing, or the error when it names an unknown channel.
    ''' </summary>
    Public Function init(ByVal t As String, ByVal i As String) As String
        topic = t
        item = i
        Try
            Dim m As Match = Regex.Match(i, "^([^@]*)(?:@([^<>]+)([<>])(.*))?$")
            For Each n As String In m.Groups(1).Value.Split(","c)
                chs.Add(d.dat.lookup(n, True))
            Next
            mode = 1
            If m.Groups(2).Success Then
                trigCh = d.dat.lookup(m.Groups(2).Value, True)
                trigV = trigCh.mul(vpwidget.globals.val(m.Groups(4).Value))
                oldv = trigCh.getdbl
                mode = If(m.Groups(3).Value = ">", 2, 3)
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The channels' shown values separated by ddeServerC.bt(0), as zero-ended text (CF_TEXT).
    ''' </summary>
    Public Function result(ByVal format As Integer) As Byte()
        Dim l As New List(Of String)
        For Each c As extch In chs
            l.Add(c.inbase(False))
        Next
        Return System.Text.Encoding.ASCII.GetBytes(joinc(l, ddeServerC.bt(0)) & vbNullChar)
    End Function
End Class
