' Widget that wraps a WinForms CheckBox: _fromXML creates and registers the box, and each paint
' sets its Checked state from the value that getFunc returns for vvarp.
Imports System.Windows.Forms
Imports vpwidget
Imports System.Drawing

Public Class checkboxV
    Inherits winctrlV

    Public Sub New()
        MyBase.New("Checkbox", "capslock", "82")
    End Sub
    Public Overrides Sub _Paint(ByVal tgfx As Graphics)

        With CType(ctrl, CheckBox)
            ' CBool maps any nonzero value to checked.
            .Checked = CBool(getFunc.Invoke(vvarp, 0))

        End With
    End Sub

    Public Overrides Sub _fromXML(ByVal elem As xmlelement2)

        Dim cbox As New CheckBox
        AddHandler cbox.CheckStateChanged, AddressOf doEdit
        cbox.BackColor = Color.Transparent
        addControl(cbox)
    End Sub
End Class
