' Plain stand-in for CatDll, the Catalina C debugger for .vpcats files, written from the program's
' calls; it derives from the program's Debugger2 and is compiled into the program. The Catalina
' tools are not here: it keeps the breakpoints it is given and answers every run command that it
' cannot run, with that reason in the device's log.
Imports vpwidget

Namespace CatDll
    Public Class CatalinaDebuggerForm
        Inherits Debugger2
        Private ext As ExtData
        Private dev As compilerC
        Public breakpoints As New List(Of Integer)

        Public Sub New(ByVal e As ExtData, ByVal c As compilerC)
            ext = e
            dev = c
        End Sub
        Private Function cannot(ByVal what As String) As Boolean
            dev.lresult.logm("Catalina debugger: " & what & " needs the Catalina tools, which are not installed")
            Return False
        End Function
        Public Overrides Function DoInit(ByVal p As String, ByVal f As String, ByVal lineNume As List(Of Integer)) As Boolean
            Return cannot("start")
        End Function
        Public Overrides Function DoRun() As Boolean
            Return cannot("run")
        End Function
        Public Overrides Function DoPause() As Boolean
            Return cannot("pause")
        End Function
        Public Overrides Function DoStop() As Boolean
            Return cannot("stop")
        End Function
        Public Overrides Function DoStepInto() As Boolean
            Return cannot("step into")
        End Function
        Public Overrides Function DoSingleStep() As Boolean
            Return cannot("step")
        End Function
        Public Overrides Function DoStepOut() As Boolean
            Return cannot("step out")
        End Function
        Public Overrides Function DoSingleUndo() As Boolean
            Return cannot("undo")
        End Function
        Public Overrides Function EndWhile(ByVal cont As Boolean) As Boolean
            Return True
        End Function
        Public Overrides Function GetVars(ByRef wl As DebuggerVars) As Boolean
            wl.ll.Clear()
            Return cannot("read variables")
        End Function
        Public Overrides Function GetVar(ByVal name As String, ByRef val As String) As Boolean
            Return cannot("read " & name)
        End Function
        Public Overrides Function DoUpdateVar(ByVal name As String, ByVal val As String, ByRef wl As DebuggerVars) As Boolean
            Return cannot("set " & name)
        End Function
        Public Overrides Function AtBreakpoint(ByRef line As Integer, ByRef l As List(Of String), ByRef wl As DebuggerVars) As Boolean
            Return False
        End Function
        Public Overrides Sub SyncBreakPoints(ByVal srcIndex As Integer, ByVal lineNume As List(Of Integer))
            breakpoints = New List(Of Integer)(lineNume)
        End Sub
    End Class
End Namespace
