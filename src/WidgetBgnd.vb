Imports System.Xml

''' <summary>
''' A view on its tab: holds the widget tree of a view file (Globals.widgets), paints it
''' double-buffered on Timer1 while extd.draw is set, lays it out again when extd.bigr is set, and
''' passes the mouse to the widget under it (extd.hovctrl, extd.hovmode) with its tooltip.
''' </summary>
Public Class WidgetBgnd
    Inherits UserControl
    Public WithEvents Timer1 As New Timer With {.Interval = 50}
    Private tip As New ToolTip
    Private tiptext As String = String.Empty
    Private painterr As String

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
        BackColor = Color.White
    End Sub

    ''' <summary>
    ''' Loads the view file fname into the current view; broken XML is an xmlEx at its line.
    ''' </summary>
    Public Shared Sub init(ByVal fname As String)
        Dim doc As New xmldocument2
        viewfile = fname
        Try
            doc.Load(fname)
        Catch ex As XmlException
            Throw New xmlEx(ex.Message, ex.LineNumber, ex.LinePosition, ex)
        End Try
        CType(gr, WidgetBgnd).loadwidget(doc)
    End Sub
    ''' <summary>
    ''' Makes the widget tree from the document's root element. The first graph becomes every
    ''' widget's mygraph; the graphs join extd.allgraphs.
    ''' </summary>
    Public Sub loadwidget(ByVal doc As XmlDocument)
        Dim w As New wc("view", "view", String.Empty, False, False)
        w.fromXML(doc.DocumentElement, Nothing, doc, True)
        Dim l As List(Of wc) = tree(w)
        Dim g As graphV = l.OfType(Of graphV).FirstOrDefault
        For Each x As wc In l
            x.mygraph = g
        Next
        extd.allgraphs.AddRange(l.OfType(Of graphV))
        If extd.framegraph Is Nothing Then extd.framegraph = g
        widgets = w
        resizeP(If(Parent Is Nothing, Size, Parent.ClientSize), True)
        Timer1.Start()
    End Sub
    Private Shared Function tree(ByVal w As wc) As List(Of wc)
        Dim l As New List(Of wc) From {w}
        For Each c As wc In w.gChild
            l.AddRange(tree(c))
        Next
        Return l
    End Function
    ''' <summary>
    ''' The widgets take their settings from the configuration.
    ''' </summary>
    Public Shared Sub fromcfg()
        If widgets Is Nothing Then Return
        widgets._frcfg(wc.cfgdict(widgets.name))
        extd.bigr = True
    End Sub
    Public Shared Sub dofocus(ByVal w As wc)
        extd.curctrl = w
        If gr IsNot Nothing Then gr.Focus()
    End Sub
    ''' <summary>
    ''' Sizes the view and places the widgets in it (their children too when recurse).
    ''' </summary>
    Public Shared Sub resizeP(ByVal s As Size, ByVal recurse As Boolean)
        If gr Is Nothing Then Return
        gr.Size = s
        extd.scrr = New Rectangle(Point.Empty, s)
        If widgets IsNot Nothing Then widgets._ToScreen(extd.scrr, recurse)
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        If Not extd.draw OrElse widgets Is Nothing Then Return
        If extd.bigr Then
            extd.bigr = False
            widgets._ToScreen(extd.scrr, True)
        End If
        Invalidate()
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If Not extd.draw OrElse widgets Is Nothing Then Return
        extd.drawing = True
        Try
            widgets.paintall(e.Graphics)
        Catch ex As Exception
            ' A widget that fails on every frame is traced once.
            If ex.Message <> painterr Then painterr = ex.Message : Tracer("paint: " & ex.Message, 1)
        Finally
            extd.drawing = False
        End Try
    End Sub
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If widgets Is Nothing Then Return
        extd.curpos = e.Location
        Dim r As moveres = widgets._doMove(e.Location)
        extd.hovctrl = If(r Is Nothing, Nothing, r.w)
        extd.hovmode = If(r Is Nothing, 0, r.mode)
        Cursor = If(r Is Nothing, Cursors.Default, r.cur)
        Dim t As String = If(r Is Nothing, String.Empty, r.w.gettooltip(e.X, e.Y))
        If t <> tiptext Then
            tiptext = t
            tip.SetToolTip(Me, t)
        End If
    End Sub
    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Button = MouseButtons.Right Then editprops(e.Location) : Return
        If extd.hovctrl Is Nothing Then Return
        Try
            extd.hovctrl._doclick(e.Location)
            extd.bigr = True
        Catch ex As Exception
            extd.errmsg(ex, "click on " & extd.hovctrl.type)
        End Try
    End Sub
    ''' <summary>
    ''' A right click edits the widget under the mouse in the Properties grid: its text (a file for
    ''' a picture), font, colour and type. A change rebuilds the widget from its element with the
    ''' new values.
    ''' </summary>
    Private Sub editprops(ByVal p As Point)
        Dim w As wc = tree(widgets).LastOrDefault(Function(x) x.parent IsNot Nothing AndAlso x.scrR.Contains(p))
        If w Is Nothing Then Return
        Using f As New Form With {.Text = w.type, .Size = New Size(380, 200), .StartPosition = FormStartPosition.CenterParent}
            Dim pr As New Properties With {.Dock = DockStyle.Fill}
            pr.types = "name" & If(TypeOf w Is imageV, keyvalsep & ctypefile, String.Empty) & ",font=" & ctypefont & ",color=" & ctypecolor & ",type=" & ctypetypew
            pr.cfg = New List(Of String) From {"name=" & w.name, "font=" & font2str(w.fontr), "color=" & conv.color2str(w.color), "type=" & w.type}
            pr.done()
            AddHandler pr.save, Sub(x) w = rebuild(w, x.cfg)
            f.Controls.Add(pr)
            f.ShowDialog(mf)
        End Using
    End Sub
    Private Function rebuild(ByVal w As wc, ByVal kv As List(Of String)) As wc
        Dim doc As New xmldocument2
        Dim e As XmlElement = w.toXML(doc)
        Dim t As String = w.type
        For Each s As String In kv
            Dim v As String = Nothing
            Dim k As String = d.cfg.parsenamevalue(s, v)
            If k = "type" Then t = v Else e.SetAttribute(k, v)
        Next
        Dim i As Integer = w.parent.gChild.IndexOf(w)
        w._del()
        w.parent.gChild.Remove(w)
        Dim n As wc = newvisc(w.parent, t)
        w.parent.gChild.Remove(n)
        w.parent.gChild.Insert(i, n)
        n.fromXML(e, w.parent, doc, True)
        n.mygraph = w.mygraph
        extd.bigr = True
        Return n
    End Function
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Timer1.Dispose()
            tip.Dispose()
            If gr Is Me Then widgets = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
