Namespace Global.vpwidget
    ''' <summary>
    ''' A configuration error: shown to the user without a trace. A vpex without a help topic, so
    ''' the code's catches of vpex take it.
    ''' </summary>
    Public Class vpcfgex
        Inherits vpex
        Public Sub New(ByVal msg As String)
            MyBase.New(msg, String.Empty)
        End Sub
    End Class
    ''' <summary>
    ''' An error in a view file's XML, at its line and position.
    ''' </summary>
    Public Class xmlEx
        Inherits Exception
        Public line, pos As Integer
        Public Sub New(ByVal msg As String, ByVal l As Integer, ByVal p As Integer, Optional ByVal inner As Exception = Nothing)
            MyBase.New(msg, inner)
            line = l
            pos = p
        End Sub
    End Class
    ''' <summary>
    ''' An error of one widget.
    ''' </summary>
    Public Class wdgtex
        Inherits Exception
        Public wdgt As wc
        Public Sub New(ByVal msg As String, ByVal w As wc, Optional ByVal inner As Exception = Nothing)
            MyBase.New(msg, inner)
            wdgt = w
        End Sub
    End Class
    ''' <summary>
    ''' A robot or device runner problem told to the user.
    ''' </summary>
    Public Class pexception
        Inherits Exception
        Public Sub New(ByVal msg As String)
            MyBase.New(msg)
        End Sub
    End Class
End Namespace
