''' <summary>
''' The widget library's state between views.
''' </summary>
Public Class Widget_Library
    ''' <summary>
    ''' Starts afresh: no graphs, nothing hovered or chosen, no undo step.
    ''' </summary>
    Public Sub initlib()
        extd.allgraphs.Clear()
        extd.framegraph = Nothing
        extd.hovctrl = Nothing
        extd.curctrl = Nothing
        extd.undoX = Nothing
    End Sub
    ''' <summary>
    ''' Brings a new view up to date: its graphs fit their scales and the view is laid out and
    ''' drawn again.
    ''' </summary>
    Public Sub updateView()
        For Each g As graphV In extd.allgraphs
            g.autoinit()
        Next
        extd.bigr = True
    End Sub
End Class
