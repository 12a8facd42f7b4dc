' Provides a dialog for choosing and editing the serial device, plus a toolbar button that opens
' it. The button's click runs `act` under a progress dialog to refresh the port list from saved
' configuration, and `finish` opens the form only on success. Inside the form, `ci` is the working
' reference that list selections swap out. `Getfromcontrol` and `setcontrol` move values between
' `ci` and the edit controls. On OK the port list is saved, the caller assigns `ci` to `d.portd`,
' and `updateport` rewrites the button label and stores the device config.
Imports vpwidget
Imports vpwidget.globals

Public Class botdata2
    Public ci As vpwidget.portd = vpwidget.globals.d.portd
    Public Delegate Function fd(ByVal t As String) As String()
    Public Shared portdrop As ToolStripButton
    Public Shared upx As fd
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Stores the callback first so the Bluetooth controls can test it. The button is created even
    ''' without a toolbar, so `updateport` always has a target once this has run, but it is only
    ''' shown when `mainf` is given.
    ''' </summary>
    Public Shared Function init(ByVal mainf As ToolStrip, ByVal _upxbee As fd) As Boolean
        upx = _upxbee
        If mainf IsNot Nothing Then mainf.Items.Add(New ToolStripSeparator())
        portdrop = New ToolStripButton()
        portdrop.ToolTipText = "Click to configure devices"
        AddHandler portdrop.Click, AddressOf manageport
        If mainf IsNot Nothing Then
            If extd.mode = 2 Then
                portdrop.BackColor = Color.LightGoldenrodYellow
            End If
            mainf.Items.Add(portdrop)
        End If
    End Function
    Public Shared Sub manageport(ByVal source As Object, ByVal e As EventArgs)
        ' Runs `act` behind a progress dialog, then hands its result code to `finish`.
        ProgressD.run(Globals.md, "Scanning Serial Devices", 50000, AddressOf act, String.Empty, AddressOf finish)
    End Sub
    ''' <summary>
    ''' Any code other than 1 aborts. The `Using` block disposes the form on every path.
    ''' </summary>
    Private Shared Sub finish(ByRef b As Int32)
        If b <> 1 Then Return
        Using e As New botdata2()
            e.ci = d.portd
            e.refreshbtlist()
            If e.ShowDialog(Globals.mf) = DialogResult.OK Then
                d.portd = e.ci
                updateport()
            End If
        End Using
    End Sub
    Private Shared Function act() As Boolean
        extd.portlist.refresh(sing.ca.portcfg)
        Return True
    End Function
    Public Shared Function updateport() As Boolean
        If portdrop Is Nothing Then Return False
        ' With auto mode on and a device other than `autobot` selected, a device named "COM3"
        ' shows as "Serial: COM3 (auto)".
        portdrop.Text = "Serial: " + d.portd.name + If(extd.portlist.isautomode And d.portd IsNot extd.autobot, " (auto)", String.Empty)
        portdrop.Invalidate()
        Globals.setMy("com", d.portd.cfg)
    End Function
    Private Sub Getfromcontrol()
        ci.auto = useAuto.Checked
        ' Bluetooth settings are packed as "rx,tx", so rx "1" and tx "2" give "1,2". An unchecked
        ' box stores an empty string.
        ci.bluetooth = If(useBT.Checked, String.Format("{0},{1}", rxT.Text, TXt.Text), String.Empty)
        ci.name = nameT.Text
        ci.portbaud = vpwidget.globals.vali(speedC.Text)
    End Sub
    Private Sub setcontrol()
        useAuto.Checked = ci.auto
        ' Splits the packed "rx,tx" value. With fewer than two fields, the text boxes keep their
        ' old contents.
        If ci.bluetooth > String.Empty Then
            useBT.Checked = True
            Dim f() As String = ci.bluetooth.Split(","c)
            If f.Length > 1 Then
                rxT.Text = f(0)
                TXt.Text = f(1)
            End If
        Else
            ' Setting `True` then `False` forces `CheckedChanged` to fire, so the Bluetooth
            ' controls are disabled even when the box was already unchecked.
            useBT.Checked = True
            useBT.Checked = False
            TXt.Text = String.Empty
            rxT.Text = String.Empty
        End If
        nameT.Text = ci.name
        portT.Text = ci.port
        descT.Text = ci.description
        speedC.Text = ci.portbaud.ToString
    End Sub
    Private Sub displaydevice(ByVal b As Object, ByVal c As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        ' Flushes edits into the previously shown device before `ci` is replaced.
        Getfromcontrol()
        If ListBox1.SelectedIndex = -1 Then Return
        ' `Tag` holds a list parallel to `Items`, so the selected index picks the matching device.
        ci = CType((ListBox1.Tag), List(Of portd))(ListBox1.SelectedIndex)
        setcontrol()
    End Sub
    Private Sub displaydevice2(ByVal b As Object, ByVal c As System.EventArgs) Handles ListBox2.DoubleClick
        ' A double-click applies the selection and accepts the dialog.
        setautobotactivity(Nothing, Nothing)
        OK_Button_Click(Nothing, Nothing)
    End Sub

    Private Sub setautobotactivity(ByVal b As Object, ByVal c As System.EventArgs) Handles ListBox2.SelectedIndexChanged
        If ListBox2.SelectedIndex = -1 Then Return
        ci = CType((ListBox2.Tag), List(Of portd))(ListBox2.SelectedIndex)
        ' Picking `autobot` turns auto mode on. Any other choice keeps it on only if it was
        ' already on and the "Lock in" entry was picked.
        If ci Is extd.autobot Then
            extd.portlist.isautomode = True
        Else
            extd.portlist.isautomode = extd.portlist.isautomode AndAlso ListBox2.SelectedItem.ToString.StartsWith("Lock in")
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the selection list: the auto entry, a lock-in entry when a specific device is
    ''' current, then each present device, with `nl` kept parallel.
    ''' </summary>
    Private Sub refreshbtlist()
        Dim nl As New List(Of portd)
        Dim detran As String = String.Empty
        Dim selportname As String = String.Empty
        ListBox2.Items.Clear()
        ListBox2.Items.Add("Automatically select COM device. Recommended unless fitting out and using multiple devices")
        nl.Add(extd.autobot)
        ' `detran` names the entry to preselect: the auto entry, or the lock-in text while auto
        ' mode is on. Otherwise it is the first present device whose port equals `ci.port`.
        If d.portd Is extd.autobot Then
            detran = "Automatically select COM device. Recommended unless fitting out and using multiple devices"
        Else
            detran = String.Format("Lock in the current device (currently {0})", d.portd.port)
            ListBox2.Items.Add(detran)
            If extd.portlist.isautomode = False Then detran = String.Empty
            nl.Add(d.portd)
        End If
        For Each var As portd In extd.portlist.d.Values
            If var.present = False Then Continue For
            ListBox2.Items.Add(var.name)
            nl.Add(var)
            If var.port = ci.port And detran = String.Empty Then detran = var.name
        Next
        ListBox2.Tag = nl
        If detran > String.Empty Then ListBox2.SelectedItem = detran
    End Sub
    ''' <summary>
    ''' Tab 0 is the selection list; any other tab is the device editor, which repopulates its lists
    ''' from present devices.
    ''' </summary>
    Private Sub refreshbtlist(ByVal b As Object, ByVal c As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        If TabControl1.SelectedIndex = 0 Then
            Getfromcontrol()
            refreshbtlist()
        Else
            setcontrol()
            ListBox1.Items.Clear()
            ComboBox1.Items.Clear()
            Dim nl As New List(Of portd)
            Dim oth As New List(Of portd)
            Dim ipt As String = String.Empty
            Dim iptp As String = String.Empty
            For Each var As portd In extd.portlist.d.Values
                If var.present = False Then Continue For
                ListBox1.Items.Add(var.name)
                ListBox2.Items.Add(var.name)
                ' The combo box lists only non-Bluetooth devices and preselects the one on the
                ' current port.
                If var.bluetooth = String.Empty Then
                    ComboBox1.Items.Add(var.name)
                    oth.Add(var)
                    If var.port = d.portd.port Then iptp = var.name
                End If
                nl.Add(var)
                If var.port = ci.port Then ipt = var.name
            Next
            ComboBox1.Tag = oth
            ListBox1.Tag = nl
            ListBox2.Tag = nl
            If ipt > String.Empty Then
                ListBox1.SelectedItem = ipt
            Else
                ListBox1.SelectedIndex = -1
            End If
            If iptp > String.Empty Then
                ComboBox1.SelectedItem = iptp
            End If
        End If
    End Sub

    Private Sub OK_Button_Click(ByVal b As Object, ByVal c As System.EventArgs) Handles OK_Button.Click
        ' Edits are flushed only when closing from the editor tab.
        If TabControl1.SelectedIndex = 1 Then Getfromcontrol()
        sing.ca.portcfg = vpwidget.globals.extd.portlist.text
        sing.ca.Save()
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal b As Object, ByVal c As System.EventArgs) Handles Cancel_Button.Click
        Me.Close()
    End Sub

    Private Sub useBT_CheckedChanged(ByVal b As Object, ByVal c As System.EventArgs) Handles useBT.CheckedChanged
        Dim ie As Boolean = useBT.Checked
        rxl.Enabled = ie
        txl.Enabled = ie
        rxT.Enabled = ie
        TXt.Enabled = ie
        ComboBox1.Enabled = ie
        Button1.Enabled = ie
        ' The Bluetooth controls are shown only when `init` received a callback.
        ie = Not (upx Is Nothing)
        ComboBox1.Visible = ie
        rxl.Visible = ie
        txl.Visible = ie
        rxT.Visible = ie
        TXt.Visible = ie
        Button1.Visible = ie
    End Sub

    Private Sub bttop(ByVal b As Object, ByVal c As System.EventArgs) Handles Button1.Click
        If ComboBox1.Text = String.Empty Then Return
        ' Points `d.portd` at the chosen non-Bluetooth device while `upx` runs with the packed
        ' "rx,tx" text, then restores the previous device.
        Dim zp As portd = d.portd
        d.portd = CType((ComboBox1.Tag), List(Of portd))(ComboBox1.SelectedIndex)
        upx.Invoke(String.Format("{0},{1}", rxT.Text, TXt.Text))
        d.portd = zp
    End Sub
End Class
