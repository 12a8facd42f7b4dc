' Serial link with no configuration step: havecfg clears extd.cfgcurrent and succeeds at once,
' Send does nothing, and the receive handler copies raw bytes into the terminal ring buffer.
Imports System.IO.Ports
Imports System.Threading.Thread


Imports vpwidget

Public Class bs2for12BC

    Inherits ComlinkC
    Private clnt As Integer

    Public Overrides Function tostr() As String
        Return "bs2for12BC"
    End Function

    Public Overrides Function havecfg() As Boolean

        extd.cfgcurrent = Nothing
        Return True
    End Function


    Private di As Boolean


    Public Overrides Sub Send(ByVal bp As Int32, ByVal sI As Int32, Optional ByVal doflush As Boolean = False)
    End Sub

    Public Overrides Sub Close()
        If _port IsNot Nothing Then _port.close()

        d.connected = False

    End Sub
    Protected Sub FlushIn()
        Try
            myd.com._port.discardinbuffer()
        Catch e As Exception

        End Try

    End Sub
    Public Overrides Sub InitStream()
        _port.OpenStream(New portc.iod(AddressOf Me.ti), New portc.iod(AddressOf Me.doerr), 9600, b)
    End Sub

    ''' <summary>
    ''' Each received byte goes to extd.terminalIn at termIdx, which wraps at 5000, so index 4999 is
    ''' followed by 0. Setting c = 0 tells the caller that every byte was consumed.
    ''' </summary>
    Private Sub ti(ByRef c As Int32)
        For i As Integer = 0 To c - 1
            extd.terminalIn(extd.termIdx) = b(i)
            extd.termIdx = (extd.termIdx + 1) Mod 5000
        Next
        c = 0
    End Sub


End Class
