Namespace Global.vpwidget
    ''' <summary>
    ''' A debugger the IDE drives: run control, breakpoints and variables. Each debugger kind
    ''' implements it for its target.
    ''' </summary>
    Public MustInherit Class Debugger2
        ''' <summary>
        ''' The debugger is linked while its device is.
        ''' </summary>
        Public Function Connected() As Boolean
            Return d IsNot Nothing AndAlso d.connected
        End Function
        Public MustOverride Function DoInit(ByVal p As String, ByVal f As String, ByVal lineNume As List(Of Integer)) As Boolean
        Public MustOverride Function DoRun() As Boolean
        Public MustOverride Function DoPause() As Boolean
        Public MustOverride Function DoStop() As Boolean
        Public MustOverride Function DoStepInto() As Boolean
        Public MustOverride Function DoSingleStep() As Boolean
        Public MustOverride Function DoStepOut() As Boolean
        Public MustOverride Function DoSingleUndo() As Boolean
        Public MustOverride Function EndWhile(ByVal cont As Boolean) As Boolean
        Public MustOverride Function GetVars(ByRef wl As DebuggerVars) As Boolean
        Public MustOverride Function GetVar(ByVal name As String, ByRef val As String) As Boolean
        Public MustOverride Function DoUpdateVar(ByVal name As String, ByVal val As String, ByRef wl As DebuggerVars) As Boolean
        Public MustOverride Function AtBreakpoint(ByRef line As Integer, ByRef l As List(Of String), ByRef wl As DebuggerVars) As Boolean
        Public MustOverride Sub SyncBreakPoints(ByVal srcIndex As Integer, ByVal lineNume As List(Of Integer))
    End Class

    ''' <summary>
    ''' A variable as the debugger shows it.
    ''' </summary>
    Public Structure DebuggerVar
        Public name As String
        Public value As String
        Public address As String
        Public val As Double
        Public hub As Integer
        Public length As Integer
    End Structure

    ''' <summary>
    ''' The variables of the last stop.
    ''' </summary>
    Public Class DebuggerVars
        Public ll As New List(Of DebuggerVar)
        ''' <summary>
        ''' The value of the variable named name (case ignored); False when there is none.
        ''' </summary>
        Public Function getval(ByVal name As String, ByRef v As Double) As Boolean
            For Each x As DebuggerVar In ll
                If String.Compare(x.name, name, True) = 0 Then v = x.val : Return True
            Next
            Return False
        End Function
    End Class
End Namespace
