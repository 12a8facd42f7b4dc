' Container widget that paints nothing of its own: each entry in gChild draws itself through
' _Paintimg onto the same Graphics, in list order.
Imports System.Drawing
Imports vpwidget

Public Class cBoxesV
    Inherits wc

    Public Sub New()
        MyBase.New("cButtons", "", "82", False, False)
    End Sub

    Public Overrides Sub _Paint(ByVal tgfx As Graphics)
        Dim b As wc
        If gChild IsNot Nothing Then

            For Each b In gChild
                b._Paintimg(tgfx)
            Next
        End If
    End Sub
End Class
