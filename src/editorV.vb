' Edits a list of rows (editCh), each tied to one entry of d.dat.ch and shown as a label widget
' followed by controls built from XML templates. _fromXML must run first, because addch and
' addctrl look everything up in templates. Rows come from toggle, addch or the editList setter,
' and each row's text is stored back through editList or ecfgs. Every change ends in aab, which
' stacks the rows and sizes the editor. numch is kept equal to ch.Count by each add and remove.
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Xml
Imports vpwidget


Public Class editorV
	Inherits wc
	Public templates As New List(Of xmlelement2)
	Public numch As Integer
	Public ch As New List(Of editCh)
	Public Sub New()
		MyBase.New(ag.co(-1827542877), ag.co(-1827587965), ag.co(-1827579505), False, False)
		extd.editor = Me
	End Sub
	''' <summary>
	''' If a row already shows d.dat.ch(c), its current text is saved to ecfgs and the row is
	''' removed. Otherwise a row is rebuilt from the saved ecfgs. Either way the layout is redone.
	''' </summary>
	Public Sub toggle(ByVal c As Integer)
		For i As Integer = 0 To numch - 1
			If ch(i).ext Is d.dat.ch(c) Then
				d.dat.ch(c).ecfgs = ch(i).ToString
				rmch(i)
				aab(parent.scrR)
				Exit Sub
			End If
		Next
		addch(d.dat.ch(c).ecfgs)
		aab(parent.scrR)
	End Sub
	Public Overrides Sub _Paint(ByVal tgfx As Graphics)
		If gChild IsNot Nothing Then
			For Each w As wc In gChild
				w._Paintimg(tgfx)
			Next
		End If
	End Sub
	''' <summary>
	''' Get returns one string per row, in row order. Set deletes all child widgets, clears the rows
	''' and re-adds one row per string.
	''' </summary>
	Public Property editList() As List(Of String)
		Get
			editList = New List(Of String)
			For Each e As editCh In ch
				editList.Add(e.ToString)
			Next
		End Get
		Set(ByVal value As List(Of String))
			' Declared outside the loop so the Catch can report which string failed.
			Dim vmchc As String = String.Empty
			Try
				If gChild IsNot Nothing Then
					For Each w As wc In gChild
						w._del()
					Next
				End If


				numch = 0
				ch.Clear()
				gChild = New List(Of wc)
				For Each vmchc In value
					addch(vmchc)
				Next
			Catch ve As vpcfgex
				Throw New vpcfgex(ag.co(-1827575299) & ve.Message)
			Catch ex As Exception
				Throw New vpcfgex(ag.co(-1827588062) & vmchc & ag.co(-1827568234) & ex.Message)
			End Try
		End Set
	End Property
	Public Overrides Function _tocfg(ByVal name As String) As String
		d.cfg.set_cfglist(ag.co(-1827542877), editList)
		_tocfg = Nothing
	End Function
	Public Overrides Sub _frcfg(ByVal s As Collections.Generic.Dictionary(Of String, String))
		editList = d.cfg.get_cfglist(name)
		_ToScreen(extd.scrr, True)
	End Sub
	''' <summary>
	''' Each child element becomes a template. The first template also supplies the default mode in
	''' addch.
	''' </summary>
	Public Overrides Sub _fromXML(ByVal elem As xmlelement2)
		For Each e As xmlelement2 In elem.ChildNodes
			templates.Add(e)
		Next
		templatexml = elem.InnerXml
	End Sub
	''' <summary>
	''' Drops only the list entry and the count. Unlike rmch, it leaves the row's widgets in place.
	''' </summary>
	Public Sub rmEdit(ByVal id As Integer)
		ch.RemoveAt(id)
		numch -= 1
	End Sub
	''' <summary>
	''' Searches only the first numch rows and throws when no row matches, whereas lookupint returns
	''' -1.
	''' </summary>
	Public Function lookup(ByVal s As String) As Integer
		For i As Integer = 0 To numch - 1
			If ch(i).ext.name = s Then Return i
		Next
		Throw New Exception(ag.co(-1827587856) & s)
	End Function
	''' <summary>
	''' scrR acts as a moving cursor. A row with exactly two widgets puts the second 35 px right of
	''' the label and 2 px down, so a 20 px control advances Y by 22. Any other row starts a line
	''' indented 10 px below the label. Its widgets flow left to right with 5 px gaps and wrap when
	''' they pass ploc.X + width.
	''' </summary>
	Private Sub aab(ByVal b As Rectangle)
		Dim ploc As Point = scrR.Location
		Dim x As Integer = scrR.X
		If ch IsNot Nothing Then
			For Each e As editCh In ch
				scrR.X = x
				e.wcl(0)._ToScreen(b, True)
				Dim xh As Integer
				If e.wcl.Count = 2 Then
					scrR.Offset(35, 2)
					With e.wcl(1)
						._ToScreen(b, False)
						xh = .scrR.Height + 2
					End With
				Else
					scrR.Offset(10, e.wcl(0).scrR.Height)
					Dim x2 As Integer = scrR.X
					xh = 0
					For i As Integer = 1 To e.wcl.Count - 1
						With e.wcl(i)
							._ToScreen(b, False)
							If .scrR.Right > ploc.X + scrR.Width Then
								.scrR.X = x2
								.scrR.Y += xh
								scrR.Y += xh
								xh = 0
								.dopoints()
								._updateRect(b, True)
							End If
							' Line height is the tallest widget plus 10. After a 20 px widget, xh
							' is 30, and a later 25 px widget leaves it unchanged.
							If .scrR.Height > xh Then xh = .scrR.Height + 10
							scrR.X = .scrR.Right + 5
						End With
					Next
				End If
				scrR.Y += xh
			Next
		End If
		' The height is the total distance the cursor moved, and the location is then restored.
		scrR.Height = scrR.Y - ploc.Y
		scrR.Location = ploc
	End Sub
	''' <summary>
	''' Placing the editor lays out its rows.
	''' </summary>
	Public Overrides Function _updateRect(ByVal clip As Rectangle, Optional ByVal recurse As Boolean = True) As Boolean
		aab(clip)
		Return True
	End Function
	Public Function lookupint(ByVal s As String) As Integer
		For i As Integer = 0 To ch.Count - 1
			If ch(i).ext.name = s Then Return i
		Next
		Return -1
	End Function
	''' <summary>
	''' Each widget is detached from its parent and deleted. Errors are swallowed, so an
	''' out-of-range n changes nothing.
	''' </summary>
	Public Sub rmch(ByVal n As Integer)
		Try
			With ch(n)
				For Each w As wc In .wcl
					w.parent.gChild.Remove(w)
					w._del()
				Next
			End With
			ch.RemoveAt(n)
			numch -= 1
		Catch

		End Try
	End Sub
	''' <summary>
	''' A row with the same ext.name is replaced, so each name appears once.
	''' </summary>
	Public Sub addch(ByVal item As String)
		Dim chn As New editCh
		chn.parse(item)
		For i As Integer = 0 To numch - 1
			If ch(i).ext.name = chn.ext.name Then
				rmch(i)
				Exit For
			End If
		Next
		addctrl(chn, ag.co(-1827541592))
		With chn.wcl(0)
			.name = ag.co(-1827550713) & d.dat.ch.IndexOf(chn.ext) & ag.co(-1827592822)
			Dim siz As SizeF = Globals.globalgfx.MeasureString(.name, .fontr)
			.relR.Width = CInt(siz.Width)
			.relR.Height = CInt(siz.Height)
		End With
		ch.Add(chn)
		numch += 1
		Dim m() As String
		' An empty mode falls back to the first template's attribute.
		If chn.mode.GetUpperBound(0) = -1 Then
			ReDim m(0)
			m(0) = templates(0).GetAttribute(ag.co(-1827584888))
			chn.mode = m
		End If
		' Starts at 1 because wcl(0) is the label control added above.
		Dim i2 As Integer = 1
		For Each m2 As String In chn.mode
			addctrl(chn, m2)
			If m2 = ag.co(-1827541592) Then
				If chn.vch IsNot Nothing Then
					chn.wcl(i2).name = ag.co(-1827550713) & d.dat.ch.IndexOf(chn.vch) & ag.co(-1827592714)
				Else
					chn.wcl(i2).name = ag.co(-1827550713) & d.dat.ch.IndexOf(chn.ext) & ag.co(-1827592714)
				End If
			End If
			i2 += 1
		Next
	End Sub
	''' <summary>
	''' Uses the first template whose attribute equals m and throws if none matches. NaN limits
	''' default to 0..100. vvarp follows vch when it is set, otherwise varp.
	''' </summary>
	Public Sub addctrl(ByVal c As editCh, ByVal m As String)
		Dim x As xmlelement2 = Nothing
		For Each x In templates
			If x.GetAttribute(ag.co(-1827584888)) = m Then
				Dim nc As wc = newvisc(Me, x.Name)
				nc.fromXML(x, Nothing, Nothing, True)
				If c Is Nothing Then
					If m = ag.co(-1827587975) Then nc.name = nc.labelstr
					Exit Sub
				End If
				nc.maxV = If(Double.IsNaN(c.ext.maxv), 100, c.ext.maxv)
				nc.minV = If(Double.IsNaN(c.ext.minv), 0, c.ext.minv)
				If c.labelstr IsNot Nothing Then
					nc.labelstr = c.labelstr
					nc.parselabel(0)
				End If
				nc.name = String.Empty
				nc.varname = c.ext.name
				nc.getFunc = AddressOf readV
				nc.setFunc = AddressOf send
				nc.varp = d.dat.lookupInt(nc.varname)
				If c.vch Is Nothing Then
					nc.vvarp = nc.varp
				Else
					nc.vvarp = d.dat.lookupInt(c.vch.name)
				End If
				c.wcl.Add(nc)
				Exit Sub
			End If
		Next
		Throw New Exception(ag.co(-1827587979) & m)
	End Sub
End Class
