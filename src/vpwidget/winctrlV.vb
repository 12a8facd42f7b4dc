Namespace Global.vpwidget
    ''' <summary>
    ''' A widget that shows a Windows control on the view, placed over the widget's rectangle.
    ''' </summary>
    Public Class winctrlV
        Inherits wc
        Public ctrl As Control

        Public Sub New(ByVal t As String, ByVal n As String, ByVal ic As String)
            MyBase.New(t, n, ic, False, False)
        End Sub
        ''' <summary>
        ''' Shows c on the view in this widget's place.
        ''' </summary>
        Public Sub addControl(ByVal c As Control)
            ctrl = c
            If vplib.Globals.gr IsNot Nothing Then vplib.Globals.gr.Controls.Add(c)
            place()
        End Sub
        Private Sub place()
            If ctrl Is Nothing Then Return
            ctrl.Bounds = If(scrR.Size.IsEmpty, New Rectangle(scrR.Location, ctrl.Size), scrR)
        End Sub
        Public Overrides Function _updateRect(ByVal clip As Rectangle, Optional ByVal recurse As Boolean = True) As Boolean
            place()
            Return MyBase._updateRect(clip, recurse)
        End Function
        ''' <summary>
        ''' The control was changed by the user: its value goes to the widget's channel.
        ''' </summary>
        Public Sub doEdit(ByVal sender As Object, ByVal e As EventArgs)
            Dim v As Double
            If TypeOf sender Is CheckBox Then
                v = If(CType(sender, CheckBox).Checked, 1, 0)
            ElseIf TypeOf sender Is TrackBar Then
                v = CType(sender, TrackBar).Value
            Else
                v = val(CType(sender, Control).Text)
            End If
            If readV(vvarp, 0) <> v Then setFunc(vvarp, v)
        End Sub
        Public Overrides Sub _del()
            If ctrl IsNot Nothing Then
                If ctrl.Parent IsNot Nothing Then ctrl.Parent.Controls.Remove(ctrl)
                ctrl.Dispose()
            End If
            MyBase._del()
        End Sub
    End Class

    ''' <summary>
    ''' What the mouse is over: the cursor to show, the widget and the widget's own part number.
    ''' </summary>
    Public Class moveres
        Public cur As Cursor
        Public w As wc
        Public mode As Integer
        Public Sub New(ByVal c As Cursor, ByVal wid As wc, ByVal m As Integer)
            cur = c
            w = wid
            mode = m
        End Sub
    End Class

    ''' <summary>
    ''' A form hosted by the program's window: it can be loaded, focused and closed, and tells when
    ''' it closes.
    ''' </summary>
    Public Interface hform
        Event hclose()
        Sub close()
        Sub load()
        Sub focus()
    End Interface
End Namespace
