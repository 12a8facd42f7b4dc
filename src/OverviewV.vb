' Draws a table of the channels listed in eedata.overview, one row each below a header row, with a
' name column, two check-circle columns and min, max and average columns, and turns the mouse
' position into a code that a click acts on. _updateRect sets fonth and sizes the widget from the
' row count. Both paint passes and _doMove place a row at scrR.Y plus one header row plus the row
' index times fonth, so _updateRect must run before painting or hit testing. _doMove encodes the
' channel index plus 0, 100 or 200 by column, and _doclick dispatches on the same ranges.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Drawing.Rectangle
Imports vp = vpwidget.globals
Imports System.Drawing.Drawing2D

Public Class OverviewV : Inherits vpwidget.wc
  Dim fonth As Integer
  ''' <summary>
  ''' Width written to and read from the XML "width" attribute and passed to the graph toggle; it is
  ''' only written out when above zero.
  ''' </summary>
  Dim mwidth As Integer
  ''' <summary>
  ''' Holds the overview channel list, taken from the shared extra data only when an "extra1" entry
  ''' exists; otherwise it stays Nothing.
  ''' </summary>
  Dim eedata As extra
  Public Sub New()
    MyBase.New("overview", "Overview", vpwidget.wc.winflag.tilex, False)
    If vp.extd.obj.ContainsKey("extra1") Then eedata = vp.extd.obj("extra1")
  End Sub
  Public Overrides Sub _toXML(ByVal obj As vpwidget.xmlelement2)
    MyBase._toXML(obj)
    If mwidth > 0 Then CType(obj, System.Xml.XmlElement).SetAttribute("width", mwidth)
  End Sub
  Public Overrides Sub _fromXML(ByVal elem As vpwidget.xmlelement2)
    MyBase._fromXML(elem)
    mwidth = vp.pvali(CType(elem, System.Xml.XmlElement).GetAttribute("width"))
  End Sub
  Public Overrides Function _updateRect(ByVal clip As Rectangle, Optional ByVal recurse As Boolean = True) As Boolean
    fonth = fontP.Height
    ' One header row plus one row per overview entry; for example 4 entries at a font height of 15
    ' give 75 pixels.
    scrR.Height = fonth * (eedata.overview.Count + 1)
  End Function
  Public Overrides Function _doMove(ByVal p As Point) As vpwidget.moveres
    Dim r = MyBase._doMove(p)
    If r IsNot Nothing Then Return r
    If Not scrR.Contains(p) Then Return Nothing
    ' The first fonth pixels are the header, so with scrR.Y 10 and fonth 15 a pointer at Y 42
    ' gives floor(17 / 15) = 1, the second listed channel; the header gives -1, which is rejected
    ' below.
    Dim i As Integer = Math.Floor((p.Y - scrR.Y - fonth) / fonth)
    If i < 0 Or i >= eedata.overview.Count Then Return Nothing
    ' From here i is the channel's index in vp.d.dat.ch, not the row; the column offsets added
    ' next only decode correctly in _doclick while that index stays below 100.
    i = eedata.overview(i)
    If p.X > scrP(1).X And p.X < scrP(2).X Then
      i += 100
    ElseIf p.X > scrP(2).X And p.X < scrP(3).X Then
      i += 200
    End If
    Return New vpwidget.moveres(Cursors.Hand, Me, i)
  End Function
  Public Overrides Sub _doclick(ByVal p As Point)
    Dim m = vp.extd.hovmode
    ' The ranges mirror _doMove: below 100 is a click outside both check columns, 100 to 199 the
    ' first check column and 200 to 299 the second, each reduced back to the channel index.
    If m >= 0 AndAlso m <= 99 Then
      ' The channel editor window is created once and reused; later clicks only point it at the
      ' new channel and bring it forward.
      If chm Is Nothing Then chm = New ChEdit()
      chm.chn = vp.extd.hovmode
      If Not chm.Visible Then chm.Show(mf)
      chm.Focus()
    ElseIf m >= 100 AndAlso m <= 199 Then
      mygraph.toggle(vp.extd.hovmode - 100, mwidth)
    ElseIf m >= 200 AndAlso m <= 299 Then
      CType(vp.extd.editor, editorV).toggle(vp.extd.hovmode - 200)
    End If
  End Sub
  Public Overrides Sub _Paintimg(ByVal tgfx As Graphics)
    If vp.extd.bigr AndAlso vp.extd.editing AndAlso vp.extd.ctrll.Contains(Me) Then Return
    Dim si, i, ii As Integer
    Dim rd = fonth - 2
    Dim y As Integer = scrR.Y
    For ii = 0 To nlabels
      tgfx.DrawString(labels(ii), fontP, Brushes.Black, scrP(ii).X, y)
    Next
    y += fonth
    Dim drcolumn As StringFormat = New StringFormat()
    drcolumn.Trimming = StringTrimming.EllipsisCharacter
    With mygraph
      For ii = 0 To .numch - 1
        ' Two lookups map a graph slot to a row: first to the channel's index in vp.d.dat.ch, then
        ' to its position in the overview list; channels missing from either are skipped.
        i = vp.d.dat.ch.IndexOf(.ch(ii).ext)
        If i = -1 Then Continue For
        i = eedata.overview.IndexOf(i)
        If i = -1 Then Continue For
        si = (i * fonth) + y
        ' The fill colour is chosen by graph slot ii, not by row.
        Using b As New SolidBrush(vp.mcolors(ii))
          ' Centres a circle of width fonth between column edges scrP(1) and scrP(2): edges 100
          ' and 140 with fonth 16 give X 112.
          CheckCircle.draw(tgfx, b, (scrP(1).X + scrP(2).X - fonth) \ 2, si + 1, rd)
        End Using
      Next
    End With
    ' Same two-step mapping for the editor's channels, filled black in the column between scrP(2)
    ' and scrP(3).
    With CType(vp.extd.editor, editorV)
      For ii = 0 To .numch - 1
        i = vp.d.dat.ch.IndexOf(.ch(ii).ext)
        If i = -1 Then Continue For
        i = eedata.overview.IndexOf(i)
        If i = -1 Then Continue For
        si = (i * fonth) + y
        CheckCircle.draw(tgfx, Brushes.Black, (scrP(2).X + scrP(3).X - fonth) \ 2, si + 1, rd)
      Next
    End With
    i = 0
    Try
      For Each j In eedata.overview
        si = (i * fonth) + y
        ' Every row gets empty outlines in both check columns, drawn over the fills from the two
        ' loops above.
        CheckCircle.drawOutline(tgfx, (scrP(1).X + scrP(2).X - fonth) \ 2, si + 1, rd)
        CheckCircle.drawOutline(tgfx, (scrP(2).X + scrP(3).X - fonth) \ 2, si + 1, rd)
        tgfx.DrawLine(Pens.Gray, scrR.X, si, scrR.Right, si)
        With vp.d.dat.ch(j)
          ' The name is clipped to the first column and ends in an ellipsis when too long.
          Dim rect = New Rectangle(scrR.X, si, scrP(1).X - scrR.X, fonth)
          tgfx.DrawString(.name, fontP, Brushes.Black, rect, drcolumn)
          ii = mygraph.lookupint(.name)
          ' Statistics appear only for channels the graph holds, and not for channels of type 2.
          If ii > -1 AndAlso .type <> 2 Then
            tgfx.DrawString(vp.extd.sciString(mygraph.ch(ii).min, "{0:0.00}{1}", 3), fontP, Brushes.Black, scrP(3).X, si)
            tgfx.DrawString(vp.extd.sciString(mygraph.ch(ii).max, "{0:0.00}{1}", 3), fontP, Brushes.Black, scrP(4).X, si)
            tgfx.DrawString(vp.extd.sciString(mygraph.ch(ii).avg, "{0:0.00}{1}", 3), fontP, Brushes.Black, scrP(5).X, si)
          End If
        End With
        i += 1
      Next
    Catch ex As Exception
    End Try
    ' y is reused here as an X coordinate for the vertical column separators.
    For i = 1 To nlabels
      y = scrP(i).X
      tgfx.DrawLine(Pens.Gray, y, scrR.Y, y, scrR.Bottom)
    Next
  End Sub
  Public Overrides Sub _PaintImgF(ByVal tgfx As System.Drawing.Graphics)
    Dim si As Integer
    Dim sf As StringFormat = New StringFormat()
    Dim i As Integer
    ' Rows start one fonth below scrR.Y, past the header, matching _Paintimg.
    Dim y As Integer = scrR.Y + fonth
    sf.Alignment = StringAlignment.Far
    i = 0
    Try
      For Each j In eedata.overview
        si = (i * fonth) + y
        ' This pass draws only the per-row value text, in the column starting at scrP(6).X.
        Dim s As String = vp.d.dat.ch(j).inbase(True)
        tgfx.DrawString(s, fontP, Brushes.Black, scrP(6).X, si)
        i += 1
      Next
    Catch ex As Exception
    End Try
    If vp.extd.hovctrl Is Me Then
      ' Mod 100 strips the column offset to recover the channel index; if that channel is not
      ' listed, IndexOf returns -1 and the band lands on the header row.
      si = (eedata.overview.IndexOf(vp.extd.hovmode Mod 100) * fonth) + y
      ' Alpha 100 of 255 keeps the row text readable under the blue band.
      Dim b As Brush = New SolidBrush(Color.FromArgb(100, 0, 0, 255))
      tgfx.FillRectangle(b, scrR.X, si, scrR.Width, fonth)
    End If
  End Sub
End Class
