' Shows and edits the settings of the OpenCVBgnd object stored in extd.obj under the key obg.
' docfg copies that object's source and layout into the form, and calls loadLayout to build one
' tab page per layout entry from the object's ctrll lists. The control events then write values
' back into its cfg, source and cvmode. They set samecfg or samesrc to False so that the object
' can tell something changed. Each control carries a Tag of the form "cfgIndex:setIndex" that
' links it to its cfg slot, and each handler that writes to the object first returns if extd.obj
' has no obg entry.
Imports System.Text.RegularExpressions
Imports vpwidget.globals

Public Class videoGUI
    ''' <summary>
    ''' Only pic_Click writes these fields, and only for a swatch that is not one of the eight
    ''' presets: v gets the largest RGB channel, s the saturation on a 0-255 scale, and h the hue
    ''' halved.
    ''' </summary>
    Public h, s, v As Integer
    Public Sub New()
        InitializeComponent()
        ' srcFB uses the same Tag-to-TextBox pattern as the Browse buttons built in loadLayout, so
        ' Button_Click finds the box to fill through srcFB.Tag.
        AddHandler srcFB.Click, AddressOf Button_Click
        AddHandler srcFT.Leave, AddressOf txt_Leave
        srcFB.Tag = srcFT
    End Sub
    Public Sub upd()
        '---------------------
        ' Sub used to update Status 
        If Not extd.obj.ContainsKey(obg) Then Exit Sub
        ' Only reads the status text; nothing in the object is changed.
        statusL.Text = CType(extd.obj(obg), OpenCVBgnd).status
    End Sub
    Public Sub docfg()
        '---------------------------
        ' Sub called when the current frame member "loaded" is over-written with this frame
        ' Sets the configuration parameters of the menus with the configuration parameters
        ' set in the media element, and makes sure that we are using the correct frame for our media element
        If Not extd.obj.ContainsKey(obg) Then Exit Sub
        ' ct counts the cfgLayout entries, so each entry's position becomes its index into ctrll.
        Dim ct As Integer
        Dim ctrl As String
        '
        Dim v As OpenCVBgnd = CType(extd.obj(obg), OpenCVBgnd)
        '
        '---make sure we are using the correct frame
        v.loaded = Me
        '
        '---set parms
        srcFT.Text = String.Empty
        ' The source string takes one of three forms: "Camera", "file:" plus the camT text, or a
        ' plain text from srcFT; srcFileR_Click builds the same three forms.
        If v.source = "Camera" Then
            srcPropR.Checked = True
        ElseIf v.source.StartsWith("file:") Then
            camT.Text = v.source.Substring(5)
            srcWebR.Checked = True
            ' Runs the same source-building path as a user click, so the object's source is
            ' composed again from camT.
            srcFileR_Click(srcWebR, Nothing)
        Else
            srcFileR.Checked = True
            srcFT.Text = v.source
        End If
        '
        '---the controls for this frame 1 only
        If CType(extd.obj(obg), OpenCVBgnd).licensed Then
            ' Tabs are built only while a single tab exists, so a later docfg call does not add
            ' the layout pages twice.
            If Tabs.TabCount = 1 Then
                If v.cfgLayout IsNot Nothing Then
                    For Each ctrl In v.cfgLayout
                        ' Entry 0 is skipped, and entry n is built from ctrll(n).
                        If ct > 0 Then loadLayout(ct, ctrl)
                        ct += 1
                    Next
                End If
                ' This runs after the pages exist. Tabs_SelectedIndexChanged then finds cvmode
                ' already equal to the index and does not flag a change.
                Tabs.SelectedIndex = v.cvmode
            End If
        End If
        '
        v = Nothing
    End Sub
    Private Sub ColorButton_Click(sender As Object, e As EventArgs)
        ColorDialog1.ShowDialog(Globals.mf)
    End Sub
    ''' <summary>
    ''' Builds one tab page from a "Caption:..." string and the ctrll(src) list. Rows are pl (25)
    ''' pixels apart, labels sit at x=5 and inputs at x=110. Every input's Tag starts with "src:",
    ''' which is how the handlers find the cfg to update.
    ''' </summary>
    Private Sub loadLayout(ByVal src As Integer, ByVal ctrls As String)
        Dim vcol(7) As Color
        vcol(0) = Color.Red
        vcol(1) = Color.Yellow
        vcol(2) = Color.Green
        vcol(3) = Color.Aqua
        vcol(4) = Color.Blue
        vcol(5) = Color.Purple
        vcol(6) = Color.White
        vcol(7) = Color.Black
        '
        Dim pic As PictureBox
        Dim j, k As Integer
        Dim tp As TabPage
        Dim t As String
        '
        k = ctrls.IndexOf(":")
        tp = New TabPage(ctrls.Substring(0, k))
        ' The text after the caption is used only in the error message.
        ctrls = ctrls.Substring(k + 1)
        '
        '---format is src:ctrlnum, where ctrlnum = idx of a c.item in the ctrlList array
        t = src.ToString & ":"
        ' tl is the top of a new control to add
        Dim tl As Integer = 5
        Dim lhmax As Integer = 5
        Dim llmax As Integer = 110
        Dim htmax As Integer = 80
        Dim ll As Integer = 80
        Dim pl As Integer = 25
        Dim lx As Integer
        '
        With tp.Controls
            For Each tr As ctrlList In CType(extd.obj(obg), OpenCVBgnd).ctrll(src)
                Try
                    Dim labs As Label
                    '
                    labs = New Label
                    labs.Text = tr.name
                    labs.Left = lhmax
                    labs.Top = tl
                    .Add(labs)
                    '
                    Select Case tr.type
                        Case "txt"
                            Dim txt As TextBox
                            txt = New TextBox
                            txt.Left = llmax
                            txt.Top = tl
                            txt.Text = tr.def
                            ' tr.idx may list several set indices: for src 2 and idx "3 4" the Tag
                            ' is "2:3 4", and txt_Leave writes one typed word into each slot.
                            txt.Tag = t & tr.idx
                            AddHandler txt.Leave, AddressOf txt_Leave
                            .Add(txt)
                            ' setsrub picks text boxes by this name: one with an empty name and
                            ' one named "čhp".
                            txt.Name = tr.ext
                            '
                        Case "link"
                            Dim txt As TextBox
                            Dim but As Button
                            '
                            tl += pl
                            '
                            txt = New TextBox
                            txt.Left = lhmax + 20
                            txt.Top = tl
                            txt.Text = tr.def
                            ' The "~" tells txt_Leave to store the text as a single "url:" value
                            ' in slot idx.
                            txt.Tag = t & "~" & tr.idx
                            txt.Width = 80
                            .Add(txt)
                            AddHandler txt.Leave, AddressOf txt_Leave
                            '
                            but = New Button
                            but.Left = llmax
                            but.Top = tl
                            but.Text = "Browse..."
                            but.AutoSize = True
                            ' Button_Click reads the TextBox back from this Tag.
                            but.Tag = txt
                            .Add(but)
                            AddHandler but.Click, AddressOf Button_Click
                            '
                        Case "bar"
                            Dim valt() As String
                            Dim trk As HScrollBar
                            '
                            trk = New HScrollBar
                            trk.Left = llmax
                            trk.Top = tl
                            ' def holds "value min max".
                            valt = split(tr.def, " ")
                            trk.Minimum = vali(valt(1))
                            ' A user can scroll only up to Maximum - LargeChange + 1, so the added
                            ' LargeChange - 1 makes the top of the range reachable. With def "30 0
                            ' 179" the bar gives 0..179 and starts at 30.
                            trk.Maximum = vali(valt(2)) + trk.LargeChange - 1
                            trk.Value = vali(valt(0))
                            trk.Tag = t & tr.idx
                            .Add(trk)
                            AddHandler trk.Scroll, AddressOf trk_ScrollValueChanged
                            '
                            labs = New Label
                            labs.Text = trk.Value.ToString
                            labs.Left = trk.Right + 5
                            labs.Top = tl
                            .Add(labs)
                            '
                        Case "col"
                            tl += pl
                            lx = lhmax
                            For j = 0 To 7
                                pic = New PictureBox()
                                ' The swatch name carries tr.idx, the list of set indices that
                                ' setsrub fills in order: hue low/high, saturation low/high, value
                                ' low/high.
                                pic.Name = tr.idx
                                pic.Left = lx
                                pic.Top = tl
                                pic.Size = New Drawing.Size(24, 20)
                                ' pic_Click reads the preset number j from this "pic:j" Tag.
                                pic.Tag = "pic:" + j.ToString
                                pic.BackColor = vcol(j)
                                AddHandler pic.Click, AddressOf pic_Click
                                .Add(pic)
                                lx += 25
                                ' Swatch 1 starts with the selected border.
                                If j = 1 Then pic.BorderStyle = BorderStyle.Fixed3D
                            Next
                    End Select
                    '---go to next vertical control
                    tl += pl
                Catch ex As Exception
                    ' Wraps any failure with the tab caption and the remaining layout text.
                    Throw New Exception(String.Format("Application initalization error for tabpage name: {0}; control: {1}", tp.Text, ctrls))
                End Try
            Next
        End With
        '
        Tabs.TabPages.Add(tp)
        '
    End Sub
    Private Sub objcgd(ByVal sender As Object, ByVal e As EventArgs)
        ' Tag to show a change has occured
        If Not extd.obj.ContainsKey(obg) Then Exit Sub
        ' Clears samecfg so that the object sees a changed configuration.
        CType(extd.obj(obg), OpenCVBgnd).samecfg = False
    End Sub
    Private Sub Tabs_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Tabs.SelectedIndexChanged
        ' Signal a change has occured
        If Not extd.obj.ContainsKey(obg) Then Exit Sub
        With CType(extd.obj(obg), OpenCVBgnd)
            ' The selected tab index is stored as cvmode, and a change is flagged only when the
            ' index really differs.
            If .cvmode = Tabs.SelectedIndex Then Exit Sub
            .cvmode = Tabs.SelectedIndex
            .samecfg = False
        End With
    End Sub
    ''' <summary>
    ''' Leaving the camT box selects srcWebR and builds the source again from its text.
    ''' </summary>
    Private Sub Camera_Click(sender As Object, e As EventArgs) Handles camT.Leave
        srcWebR.Checked = True
        srcFileR_Click(srcWebR, e)
    End Sub
    Private Sub srcFileR_Click(sender As Object, e As EventArgs) Handles srcFileR.Click, srcPropR.Click, srcWebR.Click
        '------------------------------------------------
        '---change in source
        If Not extd.obj.ContainsKey(obg) Then Exit Sub
        '
        Dim v As Integer = CInt(CType(sender, RadioButton).Tag)
        Dim s As String
        '
        Select Case v
            Case 0
                s = "file:" + camT.Text
            Case 1
                s = "Camera"
            Case Else
                s = srcFT.Text
        End Select
        '
        With CType(extd.obj(obg), OpenCVBgnd)
            ' An unchanged source returns early, so samesrc is cleared only by a real change.
            If .source = s Then Exit Sub
            '
            '---flag a change, so we can re-read a video source, if need be
            .source = s
            .samesrc = False
        End With
    End Sub
    Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        '-----------------------------
        ' Open the file brower if there is one
        Dim ctrl As TextBox
        '
        ctrl = CType(CType(sender, Button).Tag, TextBox)
        ' Setting Text in code raises no Leave event, so txt_Leave is called directly to store the
        ' chosen path.
        ctrl.Text = Globals.getFile(extd.plugindir, ctrl.Text, String.Empty, True)
        txt_Leave(ctrl, Nothing)
    End Sub
    ''' <summary>
    ''' Pushes a preset range into the selected tab. Each scroll bar whose set index matches the
    ''' i-th number in idn gets v(i). For example, idn "5 6 7 8 9 10" and a bar tagged "3:7" match
    ''' the third entry, so the bar gets sl.
    ''' </summary>
    Private Sub setsrub(ByVal thu As Integer, ByVal hl As Integer, ByVal hh As Integer, ByVal sl As Integer, ByVal sh As Integer, ByVal vl As Integer, ByVal vh As Integer, ByVal idn As String)
        '-----------------------------------
        'Set the values of the black cat controls
        Dim cntrl As Control
        Dim lvl As Integer
        Dim i As Integer
        Dim v() As Integer = {hl, hh, sl, sh, vl, vh}
        '
        Dim v1 As String
        Dim v2 As String
        '
        For Each cntrl In Tabs.SelectedTab.Controls
            If TypeOf cntrl Is ScrollBar Then
                v1 = CStr(cntrl.Tag)
                ' Only the text after the first colon of the bar Tag is used as the set index.
                lvl = vali(v1.Split(":"c)(1))
                i = 0
                '
                For Each v2 In idn.Split
                    If vpwidget.globals.val(v2) = lvl Then
                        '---easy to find the right one
                        CType(cntrl, ScrollBar).Value = v(i)
                        '
                        '---for some reason the event handler does not catch this one
                        trk_ScrollValueChanged(cntrl, Nothing)
                        Exit For
                    End If
                    '-------------
                    i += 1
                Next
            ElseIf cntrl.Name = "" AndAlso TypeOf cntrl Is TextBox AndAlso Not CStr(cntrl.Tag).Contains("~") Then
                Dim txt As TextBox
                txt = CType(cntrl, TextBox)
                ' The hue low is moved down by thu and wrapped at 180. For the red preset, (170 +
                ' 180 - 10) Mod 180 gives "160,120,50".
                txt.Text = String.Format("{0},{1},{2}", (hl + 180 - thu) Mod 180, hh, sl)
                txt_Leave(txt, Nothing)
            ElseIf cntrl.Name = "čhp" Then
                Dim txt As TextBox
                txt = CType(cntrl, TextBox)
                ' The hue high is moved up by thu and wrapped. For red, (10 + 180 + 10) Mod 180
                ' gives "20,255,255". txt_Leave splits on whitespace, so this comma text is stored
                ' as one value.
                txt.Text = String.Format("{0},{1},{2}", (sh + 180 + thu) Mod 180, vl, vh)
                txt_Leave(txt, Nothing)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Clears every swatch border in the tab, then runs the preset for swatch j. Presets 0-5 step
    ''' the hue band by 30, 6 is white (low value range) and 7 is black.
    ''' </summary>
    Private Sub pic_Click(ByVal sender As Object, ByVal e As EventArgs)
        'Set the min/max for hue, sat,val
        Dim thu As PictureBox = CType(sender, PictureBox)
        Dim th As Integer
        Dim v1 As String
        Dim v2 As Double
        '
        th = 10
        '
        For Each i As Control In Tabs.SelectedTab.Controls
            If TypeOf i Is PictureBox Then
                CType(i, PictureBox).BorderStyle = BorderStyle.None
            End If
        Next
        v1 = thu.Tag.ToString
        ' The number after "pic:" picks the branch; loadLayout only makes 0 to 7.
        v2 = vpwidget.globals.val(v1.Split(":"c)(1))
        If v2 = 0 Then
            setsrub(th, 170, 120, 50, 10, 255, 255, thu.Name)
        ElseIf v2 = 1 Then
            setsrub(th, 20, 120, 50, 40, 255, 255, thu.Name)
        ElseIf v2 = 2 Then
            setsrub(th, 50, 120, 50, 80, 255, 255, thu.Name)
        ElseIf v2 = 3 Then
            setsrub(th, 80, 120, 50, 110, 255, 255, thu.Name)
        ElseIf v2 = 4 Then
            setsrub(th, 110, 120, 50, 140, 255, 255, thu.Name)
        ElseIf v2 = 5 Then
            setsrub(th, 140, 120, 50, 170, 255, 255, thu.Name)
        ElseIf v2 = 6 Then
            setsrub(th, 0, 0, 200, 180, 20, 255, thu.Name)
        ElseIf v2 = 7 Then
            setsrub(th, 0, 0, 0, 180, 120, 120, thu.Name)
        Else
            Dim clr As Color
            Dim mi As Integer
            '
            '----convert the colors into HSV constants of a color range
            clr = thu.BackColor
            Dim r As Integer = clr.R
            Dim g As Integer = clr.G
            Dim b As Integer = clr.B
            '
            ' Sat (in hsv space) is greatest of the rgb, minus the smallest of the rgb, over the max of the rgb
            If r > g And r > b Then
                v = r
            ElseIf g > b Then
                v = g
            Else
                v = b
            End If
            If r < g And r < b Then
                mi = r
            ElseIf g < b Then
                mi = g
            Else
                mi = b
            End If
            '
            If v <> 0 Then
                ' Example: RGB(255, 128, 0) gives v = 255, mi = 0 and s = 255.
                s = CInt(((v - mi) / v) * 255) '--max sat is 255
                If v - mi <> 0 Then
                    If r = v Then
                        ' For the same colour, h = 60 * 128 / 255, which rounds to 30 degrees.
                        h = CInt(60 * (g - b) / (v - mi))
                    ElseIf g = v Then
                        h = CInt(60 * (2 + (b - r) / (v - mi)))
                    Else
                        h = CInt(60 * (4 + (r - g) / (v - mi)))
                    End If
                    '--keep hue from being neg, use negative val to signify that the number is too small
                    If h < 0 Then h += 360
                Else
                    ' -1 marks a gray with no hue; the integer halving below turns it into 0.
                    h = -1
                End If
            Else
                s = 0
                h = -1
            End If
            ' Halving maps degrees 0-359 to 0-179, the 180-step hue range used by the presets
            ' above.
            h \= 2
            '
        End If
        thu.BorderStyle = BorderStyle.Fixed3D
    End Sub
    Private Sub trk_ScrollValueChanged(ByVal sender As Object, ByVal e As ScrollEventArgs)
        'Set the cfg and the label when a scroll bar element is clicked
        If Not extd.obj.ContainsKey(obg) Then Exit Sub
        '
        Dim val As HScrollBar = CType(sender, HScrollBar)
        Dim t As String
        '
        t = CType(val.Tag, String)
        Dim match As Match
        Dim cfg, setx As Integer
        '
        match = Regex.Match(t, "(\d+):(\d+)")
        If match.Success Then
            cfg = vali(match.Groups(1).Value)
            setx = vali(match.Groups(2).Value)
            '
            With CType(extd.obj(obg), OpenCVBgnd)
                .cfg(cfg)(setx) = val.Value.ToString
                .samecfg = False
            End With
            '
            cfg = val.Parent.Controls.IndexOf(val)
            val.Parent.Controls(cfg + 1).Text = val.Value.ToString
        End If
    End Sub
    ''' <summary>
    ''' Writes a text box's value back into cfg. The typed text is split on whitespace and paired in
    ''' order with the set indices in the Tag: Tag "2:3 4" with text "10 20" stores "10" in slot 3
    ''' and "20" in slot 4.
    ''' </summary>
    Private Sub txt_Leave(ByVal sender As Object, ByVal e As EventArgs)
        'Set the cfg of the eventread text box control
        If Not extd.obj.ContainsKey(obg) Then Exit Sub
        Dim j As Integer
        Dim t2 As String
        Dim i As TextBox
        Dim setx, subcfg As Integer
        Dim vals, ctl As String
        '
        i = CType(sender, TextBox)
        ctl = CType(i.Tag, String)
        '
        If i Is srcFT Then
            With CType(extd.obj(obg), OpenCVBgnd)
                .source = i.Text
                ' make sure we select this button when we type something in, as enter was not recognized
                srcFileR.Select()
                .samesrc = False
            End With
            Exit Sub
        End If
        '
        subcfg = pvali(ctl)
        Try
            t2 = split(ctl, ":")(1)
        Catch
            ' A Tag with no colon ends here without writing anything.
            Exit Sub
        End Try
        ' A text box returns 1 value
        If t2.StartsWith("~") Then
            ' j is the single slot after "~", and the "url:" prefix marks the value as a path.
            j = vali(t2.Substring(1))
            CType(extd.obj(obg), OpenCVBgnd).cfg(subcfg)(j) = "url:" + i.Text
        Else
            vals = i.Text
            Dim t3 As String()
            Dim v As String()
            t3 = t2.Split
            v = vals.Split
            For Each s As String In t3
                ' Empty tokens from repeated spaces in the Tag are skipped. If there are more
                ' indices than typed words, the loop stops; extra words are ignored.
                If s = String.Empty Then Continue For
                setx = vali(s)
                If j > v.Length - 1 Then Exit For
                CType(extd.obj(obg), OpenCVBgnd).cfg(subcfg)(setx) = v(j)
                j += 1
            Next
        End If
        ' Either branch ends by flagging the configuration as changed.
        CType(extd.obj(obg), OpenCVBgnd).samecfg = False
    End Sub
End Class
