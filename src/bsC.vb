' Compiler entry for .spin files that hands the work to a bs_dllC instance. compile reads the file
' and passes its text to the native tokenizer, doReset runs the serial handshake, and loadimg
' resets the device and then sends the compiled packets.
Imports System.IO
Imports vpwidget

Public Class bsC
    Inherits compilerC

    Public Shared text As String = "This is a SPIN source file." & ControlChars.Lf & "You can edit the file and download it as is or download it from the device window of from the file manager"
    Sub New()

        MyBase.New()
        ext = ".spin"



        id = 2

        canconnect = True
    End Sub


    Private _btrq As bs_dllC
    Public Overrides Function getDocs() As Boolean

    End Function
    Public Overrides Function doReset() As Boolean
        ' Created on demand so that a reset works before any compile.
        If _btrq Is Nothing Then _btrq = New bs_dllC(Me)


        Return _btrq.reset(d.portd.port, rslt)
    End Function


    Public Overrides Function compile(ByRef didcom As Boolean) As Boolean

        Try

            ' A fresh instance for each compile; loadimg uses its record, so a load sends the
            ' packets of the latest compile.
            _btrq = New bs_dllC(Me)

            lresult.Compile.Filename = fn
            Return _btrq.compile(File.ReadAllText(fn))

        Catch e As Exception
            lresult.Compile.Error = e.Message
            Return False
        End Try

    End Function

    Public Overrides Function img2string() As Boolean
    End Function
    Public Overrides Function img2file() As Boolean

    End Function
    ''' <summary>
    ''' Needs _btrq from an earlier compile or doReset. When the reset fails, Nothing converts to
    ''' False.
    ''' </summary>
    Public Overrides Function loadimg(ByVal mode As Int32) As Boolean
        If _btrq.reset(d.portd.port, rslt) Then
            Return _btrq.load

        End If
        Return Nothing
    End Function


End Class
