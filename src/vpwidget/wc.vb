Imports System.Xml

Namespace Global.vpwidget
    ''' <summary>
    ''' The root of the widget types: gettypes registers every class that descends from it.
    ''' </summary>
    Public MustInherit Class BaseW
    End Class

    ''' <summary>
    ''' A widget of a view. A view file is XML whose elements are widgets named by their type
    ''' (XML-encoded where the type is not a valid name). Attributes: name (the widget's text),
    ''' p (points "x,y x,y ..." relative to the parent; the first two span the widget), labels,
    ''' cfg, font ("name,size,style"), color, align (near, center, far), var (the channel shown),
    ''' min and max. Child elements are child widgets.
    ''' </summary>
    Public Class wc
        Inherits BaseW

        Public Enum winflag
            none = 0
            ''' <summary>
            ''' Takes the whole width of its parent.
            ''' </summary>
            tilex = 1
        End Enum
        ''' <summary>
        ''' Reads channel p: mode 1 the shown value, 0 the raw long.
        ''' </summary>
        Public Delegate Function getF(ByVal p As Integer, ByVal mode As Integer) As Double
        ''' <summary>
        ''' Writes the shown value v to channel p.
        ''' </summary>
        Public Delegate Sub setF(ByVal p As Integer, ByVal v As Double)

        Public type As String
        Public name As String = String.Empty
        Public icon As String = String.Empty
        Public flags As winflag
        Public isimage, isfixed As Boolean
        Public parent As wc
        Public gChild As New List(Of wc)
        Public relR, scrR As Rectangle
        Public relP() As Point = New Point() {}
        Public scrP() As Point = New Point() {}
        Public labels() As String = New String() {}
        Public cfg() As String
        Public fontr As Font = SystemFonts.DefaultFont
        Public fontP As Font = SystemFonts.DefaultFont
        Public color As Color = Color.Black
        Public br As Brush = Brushes.Black
        Public align As New StringFormat
        Public varname As String = String.Empty
        Public varp As Integer = -1
        Public vvarp As Integer = -1
        Public minV As Double = 0
        Public maxV As Double = 100
        Public getFunc As getF
        Public setFunc As setF
        Public templatexml As String
        Public labelstr As String
        Public mygraph As vplib.graphV
        Public xmlline As Integer

        Public Sub New(ByVal t As String, ByVal n As String, ByVal ic As String, ByVal img As Boolean, ByVal fixed As Boolean)
            ' A widget class that gives no type is known by its class name without the last letter.
            type = If(t = String.Empty, Me.GetType.Name.Substring(0, Me.GetType.Name.Length - 1), t)
            name = n
            icon = ic
            isimage = img
            isfixed = fixed
            getFunc = AddressOf readV
            setFunc = AddressOf send
        End Sub
        Public Sub New(ByVal t As String, ByVal n As String, ByVal f As winflag, ByVal img As Boolean)
            Me.New(t, n, String.Empty, img, False)
            flags = f
        End Sub

        Public ReadOnly Property npts As Integer
            Get
                Return relP.Length
            End Get
        End Property
        Public ReadOnly Property nlabels As Integer
            Get
                Return labels.Length - 1
            End Get
        End Property

        ''' <summary>
        ''' Channel p's value: mode 1 as shown (scaled), otherwise the raw long.
        ''' </summary>
        Public Function readV(ByVal p As Integer, ByVal mode As Integer) As Double
            If d Is Nothing OrElse p < 0 OrElse p >= d.dat.ch.Count Then Return 0
            Dim c As extch = d.dat.ch(p)
            If mode = 1 Then Return c.div(c.getdbl)
            Return c.getint
        End Function
        ''' <summary>
        ''' Sends the shown value v to channel p on the device.
        ''' </summary>
        Public Sub send(ByVal p As Integer, ByVal v As Double)
            If d Is Nothing OrElse p < 0 OrElse p >= d.dat.ch.Count Then Return
            extd.sendStrToCh(d.dat.ch(p), v.ToString(Globalization.CultureInfo.InvariantCulture))
        End Sub

        ''' <summary>
        ''' Loads the widget from its element: the common attributes, then _fromXML (whose base
        ''' makes the child widgets). An error names the widget.
        ''' </summary>
        Public Sub fromXML(ByVal x As XmlElement, ByVal p As wc, ByVal doc As XmlDocument, ByVal fresh As Boolean)
            If p IsNot Nothing Then parent = p
            If TypeOf x Is xmlelement2 Then xmlline = CType(x, xmlelement2).line
            Try
                readattr(x)
                _fromXML(CType(x, xmlelement2))
            Catch ex As wdgtex
                Throw
            Catch ex As Exception
                Throw New wdgtex(ex.Message, Me, ex)
            End Try
        End Sub
        Private Sub readattr(ByVal e As XmlElement)
            If e.HasAttribute("name") Then name = e.GetAttribute("name")
            If e.HasAttribute("p") Then
                Dim l As New List(Of Point)
                For Each s As String In e.GetAttribute("p").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim xy() As String = s.Split(","c)
                    l.Add(New Point(vali(xy(0)), If(xy.Length > 1, vali(xy(1)), 0)))
                Next
                relP = l.ToArray
            End If
            ' The widget spans its points; a single point only places it.
            If relP.Length > 0 Then
                relR = Rectangle.FromLTRB(relP.Min(Function(q) q.X), relP.Min(Function(q) q.Y), relP.Max(Function(q) q.X), relP.Max(Function(q) q.Y))
            End If
            If e.HasAttribute("labels") Then labels = e.GetAttribute("labels").Split(","c)
            If e.HasAttribute("cfg") Then cfg = e.GetAttribute("cfg").Split(","c)
            If e.HasAttribute("font") Then fontr = str2font(e.GetAttribute("font")) : fontP = fontr
            If e.HasAttribute("color") Then
                color = conv.str2color(e.GetAttribute("color"))
                br = New SolidBrush(color)
            End If
            Select Case e.GetAttribute("align")
                Case "center" : align.Alignment = StringAlignment.Center
                Case "far" : align.Alignment = StringAlignment.Far
            End Select
            If e.HasAttribute("min") Then minV = val(e.GetAttribute("min"))
            If e.HasAttribute("max") Then maxV = val(e.GetAttribute("max"))
            If e.HasAttribute("var") Then
                varname = e.GetAttribute("var")
                varp = If(d Is Nothing, -1, d.dat.lookupInt(varname))
                vvarp = varp
            End If
        End Sub
        ''' <summary>
        ''' The widget's own part of loading; the base makes the child widgets.
        ''' </summary>
        Public Overridable Sub _fromXML(ByVal elem As xmlelement2)
            For Each n As XmlNode In elem.ChildNodes
                If TypeOf n Is XmlElement Then newvisc(Me, n.Name).fromXML(CType(n, XmlElement), Me, Nothing, False)
            Next
        End Sub

        ''' <summary>
        ''' The widget and its children as an element of doc.
        ''' </summary>
        Public Function toXML(ByVal doc As XmlDocument) As XmlElement
            Dim e As xmlelement2 = CType(doc.CreateElement(XmlConvert.EncodeName(type)), xmlelement2)
            _toXML(e)
            For Each c As wc In gChild
                e.AppendChild(c.toXML(doc))
            Next
            Return e
        End Function
        Public Overridable Sub _toXML(ByVal obj As xmlelement2)
            Dim e As XmlElement = obj
            If name > String.Empty Then e.SetAttribute("name", name)
            If relP.Length > 0 Then
                Dim l As New List(Of String)
                For Each p As Point In relP
                    l.Add(p.X & "," & p.Y)
                Next
                e.SetAttribute("p", joinc(l, " "))
            End If
            If labels.Length > 0 Then e.SetAttribute("labels", joinc(labels, ","))
            If cfg IsNot Nothing Then e.SetAttribute("cfg", joinc(cfg, ","))
            If Not fontr.Equals(SystemFonts.DefaultFont) Then e.SetAttribute("font", font2str(fontr))
            If color <> Color.Black Then e.SetAttribute("color", conv.color2str(color))
            If varname > String.Empty Then e.SetAttribute("var", varname)
        End Sub
        ''' <summary>
        ''' The widget's element as text, for error reports: st is where the text starts in the
        ''' report and errline its length.
        ''' </summary>
        Public Function getxml(ByRef st As Integer, ByRef errline As Integer) As String
            Dim doc As New xmldocument2
            Dim s As String = toXML(doc).OuterXml
            errline = s.Length
            Return s
        End Function

        ''' <summary>
        ''' Places the widget on the screen inside its parent (or clip for the top widget) and
        ''' then its children.
        ''' </summary>
        Public Sub _ToScreen(ByVal clip As Rectangle, ByVal recurse As Boolean)
            Dim o As Point = If(parent Is Nothing, clip.Location, parent.scrR.Location)
            scrR = New Rectangle(o.X + relR.X, o.Y + relR.Y, relR.Width, relR.Height)
            If flags = winflag.tilex Then scrR.Width = If(parent Is Nothing, clip.Width, parent.scrR.Width) - relR.X
            If relR.Size.IsEmpty AndAlso parent Is Nothing Then scrR.Size = clip.Size
            dopoints()
            _updateRect(clip, recurse)
        End Sub
        ''' <summary>
        ''' Screen points from the relative ones, moved with scrR.
        ''' </summary>
        Public Sub dopoints()
            If scrP.Length <> relP.Length Then ReDim scrP(relP.Length - 1)
            For i As Integer = 0 To relP.Length - 1
                scrP(i) = New Point(relP(i).X - relR.X + scrR.X, relP(i).Y - relR.Y + scrR.Y)
            Next
            If flags = winflag.tilex AndAlso relP.Length > 1 AndAlso relR.Width > 0 Then
                ' Points of a tiled widget keep their share of its width.
                For i As Integer = 0 To relP.Length - 1
                    scrP(i).X = scrR.X + (relP(i).X - relR.X) * scrR.Width \ relR.Width
                Next
            End If
        End Sub
        ''' <summary>
        ''' Fits the widget after placing; the base places the children.
        ''' </summary>
        Public Overridable Function _updateRect(ByVal clip As Rectangle, Optional ByVal recurse As Boolean = True) As Boolean
            If recurse Then
                For Each c As wc In gChild
                    c._ToScreen(clip, True)
                Next
            End If
            Return True
        End Function

        ''' <summary>
        ''' Paints the widget with its children: the image part, then the changing parts.
        ''' </summary>
        Public Sub paintall(ByVal g As Graphics)
            _Paintimg(g)
            _PaintF(g)
            _PaintImgF(g)
        End Sub
        ''' <summary>
        ''' The widget's drawing; the base draws its children.
        ''' </summary>
        Public Overridable Sub _Paint(ByVal tgfx As Graphics)
            For Each c As wc In gChild
                c.paintall(tgfx)
            Next
        End Sub
        Public Overridable Sub _Paintimg(ByVal tgfx As Graphics)
            _Paint(tgfx)
        End Sub
        ''' <summary>
        ''' The part drawn over the widget's image on every frame.
        ''' </summary>
        Public Overridable Sub _PaintF(ByVal tgfx As Graphics)
        End Sub
        Public Overridable Sub _PaintImgF(ByVal tgfx As Graphics)
        End Sub
        ''' <summary>
        ''' Draws text at p, in the colour of channel n when given.
        ''' </summary>
        Public Sub drawst(ByVal g As Graphics, ByVal s As String, ByVal p As Point, Optional ByVal n As Integer = -1)
            Dim b As Brush = If(n >= 0 AndAlso extd.mbrush IsNot Nothing AndAlso n < extd.mbrush.Length, extd.mbrush(n), br)
            g.DrawString(s, fontP, b, p)
        End Sub

        ''' <summary>
        ''' What the mouse at p is over: the first child that answers, else nothing.
        ''' </summary>
        Public Overridable Function _doMove(ByVal p As Point) As moveres
            For i As Integer = gChild.Count - 1 To 0 Step -1
                Dim r As moveres = gChild(i)._doMove(p)
                If r IsNot Nothing Then Return r
            Next
            Return Nothing
        End Function
        Public Overridable Sub _doclick(ByVal p As Point)
        End Sub
        Public Overridable Function gettooltip(ByVal x As Integer, ByVal y As Integer) As String
            If varname > String.Empty Then Return varname
            Return name
        End Function

        ''' <summary>
        ''' Takes the widget's saved settings; the base gives each child its own.
        ''' </summary>
        Public Overridable Sub _frcfg(ByVal s As Dictionary(Of String, String))
            For Each c As wc In gChild
                c._frcfg(cfgdict(c.name))
            Next
        End Sub
        ''' <summary>
        ''' The configuration entry named n as key=value pairs; an item without "=" has an empty
        ''' value, and a missing entry gives none.
        ''' </summary>
        Public Shared Function cfgdict(ByVal n As String) As Dictionary(Of String, String)
            Dim r As New Dictionary(Of String, String)
            If d Is Nothing OrElse Not d.cfg.hasEntry(n) Then Return r
            For Each s As String In d.cfg.get_cfglist(n)
                Dim v As String = Nothing
                r(d.cfg.parsenamevalue(s, v)) = v
            Next
            Return r
        End Function
        ''' <summary>
        ''' Writes the widget's settings into the configuration; the base asks the children.
        ''' </summary>
        Public Overridable Function _tocfg(ByVal name As String) As String
            For Each c As wc In gChild
                c._tocfg(name)
            Next
            Return String.Empty
        End Function
        ''' <summary>
        ''' Removes the widget and its children from the view.
        ''' </summary>
        Public Overridable Sub _del()
            For Each c As wc In gChild.ToArray
                c._del()
            Next
            extd.ctrll.Remove(Me)
        End Sub
        ''' <summary>
        ''' Takes the label text at index n of labelstr ("a|b|c") as the widget's name.
        ''' </summary>
        Public Sub parselabel(ByVal n As Integer)
            If labelstr Is Nothing Then Return
            Dim l() As String = labelstr.Split("|"c)
            If n < l.Length Then name = l(n)
        End Sub
    End Class
End Namespace
