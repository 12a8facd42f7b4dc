' Shows 32 pin states as two columns of 16 markers, lit red when the matching bit of an integer is
' set. pinsP reads that integer from the "pic.state" channel found in newfw, and repaints only
' when upd sees it change. It draws a chip outline, numbered markers and a layout image into an
' off-screen bitmap that is rebuilt on each resize, then copies it to the screen. pinstateV draws
' the same bit pattern from the graph's selected channel as plain red and blue bars, with a gap
' between the upper and lower eight pairs.
Imports System.IO.Path
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports vpwidget
Imports vplib.picaxeV
Imports vp = vpwidget.globals
Public Class pinsP : Inherits DebItem
  ''' <summary>
  ''' Bit mask of the pins, where bit n set lights pin n; left markers are bits 0 to 15 from the
  ''' top, right markers bits 31 down to 16.
  ''' </summary>
  Public state As Integer
  Dim mchip As extch
  Dim mcb2 As Image
  Public pname(31) As String
  Dim tempi As Image
  Public Sub New()
    ' A 1 by 1 placeholder so the first Resize has an image to dispose.
    tempi = New Bitmap(1, 1)
    mcb2 = Image.FromFile(pcmb2(extd.plugindir, "layouts", "layout_20m"))
  End Sub
  Private Sub newimg(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Resize
    Try
      Dim oimg As Image = tempi
      ' Math.Max keeps the bitmap at least 1 by 1, since Bitmap rejects a zero width or height.
      tempi = New Bitmap(Math.Max(1, Width), Math.Max(1, Height))
      oimg.Dispose()
    Catch ex As Exception
      Tracer("Failed to resize image: " + ex.Message, 0)
    End Try
  End Sub
  Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs) 'stop background being erased
  End Sub
  Public Overrides Sub newfw()
    mchip = d.dat.lookup("pic.state", False)
  End Sub
  Public Overrides Sub upd()
    ' With no state channel found, all pins read as off.
    Dim v As Integer = If(mchip Is Nothing, 0, mchip.getint)
    If state = v Then Return
    state = v
    Invalidate()
  End Sub
  Private Sub drawh(ByVal tgfx As Graphics)
    Dim w As Integer = mpins.Width
    Dim y As Integer = mpins.Height
    ' Areas smaller than 10 pixels in either direction draw nothing.
    If (w < 10 Or y < 10) Then Return
    Dim fnt As New Font(Me.Font.Name, Math.Min(10, y \ 18))
    ' Horizontal positions are eighths of the width and rows are 1/17 of the height: with w 160
    ' and y 340 the body spans X 40 to 120, rows are 20 apart, markers are 10 by 17, and left and
    ' right markers start at X 20 and 130.
    Dim xa As Integer = w * 2 \ 8
    Dim xb As Integer = w * 6 \ 8
    Dim ys As Integer = y \ 20
    Dim xn As Integer = w \ 8
    Dim top = w * 2 \ 8
    Dim xw As Integer = (top - xn) \ 2
    Dim xy As Integer = (w * 7 \ 8) - xw
    Dim xx As Integer = (w * 6 \ 8) - 1
    Dim jj As Integer = y \ 17
    Dim ty As Integer = jj
    ' ito centres each marker vertically on its label row ty.
    Dim ito As Integer = ty - (ys \ 2)

    Dim c As StringFormat = New StringFormat()
    c.LineAlignment = StringAlignment.Center
    Dim c1 As StringFormat = New StringFormat()
    c1.LineAlignment = StringAlignment.Center
    c1.Alignment = StringAlignment.Far

    With Graphics.FromImage(tempi)
      .Clear(Color.White)
      .DrawRectangle(Pens.Black, xa, jj \ 2, xb - xa, jj * 16)
      For ii = 0 To 15
        ' A nonzero And result counts as True, so any set bit lights the marker.
        If (state And (1 << ii)) Then
          .FillRectangle(Brushes.Red, xn, ito, xw, ys)
        Else
          .DrawRectangle(Pens.Black, xn, ito, xw, ys)
        End If
        ' Left labels start at X top and right labels are right-aligned against xx, both centred
        ' on the row.
        .DrawString(ii.ToString, fnt, Brushes.Blue, top, ty, c)
        If (state And (1 << (31 - ii))) Then
          .FillRectangle(Brushes.Red, xy, ito, xw, ys)
        Else
          .DrawRectangle(Pens.Black, xy, ito, xw, ys)
        End If
        .DrawString((31 - ii).ToString, fnt, Brushes.Blue, xx, ty, c1)
        ty += jj
        ito += jj
      Next
      ' The layout image is drawn last, on top of the chip body, as a square a quarter of the
      ' width on each side.
      .DrawImage(mcb2, w * 3 \ 8, y * 2 \ 8, w \ 4, w \ 4)
    End With
    ' Everything is composed in tempi first and reaches the screen in one copy, with the empty
    ' OnPaintBackground leaving the old pixels in place until then.
    tgfx.DrawImage(tempi, 0, 0)
  End Sub

  Private Sub DrawImage(ByVal o As Object, ByVal e As PaintEventArgs) Handles MyBase.Paint
    Try
      drawh(e.Graphics)
    Catch ex As Exception
      Tracer("Failed to draw image: " + ex.Message, 0)
      Return
    End Try
  End Sub
  ''' <summary>
  ''' Variant of drawh with width and height swapped: pins run left to right, numbered 1 to 16 along
  ''' one edge and 32 down to 17 along the other, drawn straight to the given Graphics.
  ''' </summary>
  Private Sub drawv(ByVal tgfx As Graphics)
    Dim ia As Integer = mpins.Height
    Dim ly As Integer = mpins.Width
    Dim fnt As New Font(Me.Font.Name, ia \ 8)
    Dim xa As Integer = ia * 2 \ 8
    Dim xb As Integer = ia * 6 \ 8
    Dim ys As Integer = ia \ 10
    Dim xn As Integer = ys
    Dim xo As Integer = ia \ 8
    Dim xw As Integer = (ia * 2 \ 8)
    Dim xe As Integer = ia * 7 \ 8 - ys
    Dim xn1 As Integer = ia * 5 \ 8 - 1
    Dim jj As Integer = ly \ 17
    Dim ty As Integer = jj
    Dim it As Integer = ty - (xn \ 2)

    Dim c As StringFormat = New StringFormat()
    c.Alignment = StringAlignment.Center
    Dim g = tgfx
    g.DrawRectangle(Pens.Black, jj \ 2, xa, jj * 16, xb - xa)
    For ii = 0 To 15
      If (state And (1 << ii)) Then
        g.FillRectangle(Brushes.Red, it, xo, xn, ys)
      Else
        g.DrawRectangle(Pens.Black, it, xo, xn, ys)
      End If
      g.DrawString(CStr(1 + ii), fnt, Brushes.Blue, ty, xw, c)
      If (state And (1 << (31 - ii))) Then
        g.FillRectangle(Brushes.Red, it, xe, xn, ys)
      Else
        g.DrawRectangle(Pens.Black, it, xe, xn, ys)
      End If
      g.DrawString(CStr(32 - ii), fnt, Brushes.Blue, ty, xn1, c)
      ty += jj
      it += jj
    Next
    g.DrawImage(mcb2, ly \ 2, ia * 3 \ 8, ia \ 4, ia \ 4)
  End Sub

End Class

Public Class pinstateV : Inherits wc
  Public Sub New()
    MyBase.New("pinstate", "PinState", wc.winflag.tilex, False)
  End Sub
  Private Sub drawone(ByVal tgfx As System.Drawing.Graphics, ByVal state%, ByVal i%, ByVal nr As Rectangle)
    Dim pi As Integer = 1 << i
    ' Red for a set bit, blue for a clear one.
    If state And pi Then
      tgfx.FillRectangle(Brushes.Red, nr)
    Else
      tgfx.FillRectangle(Brushes.Blue, nr)
    End If
  End Sub
  Public Overrides Sub _PaintF(ByVal tgfx As System.Drawing.Graphics)
    ' The fast paint pass redraws everything through _Paint.
    _Paint(tgfx)
  End Sub
  Public Overrides Sub _Paint(ByVal tgfx As System.Drawing.Graphics)
    Dim ny As Integer, si As Integer, sd As Integer
    Dim hv = scrP(1).X - scrP(0).X
    ' The span from scrP(0).Y to scrP(1).Y, less one bar width, is split into 19 gaps between 20
    ' slots.
    Dim vs As Double = (scrP(1).Y - scrP(0).Y - hv) / 19
    ' Each bar is half a slot tall; assigning the Double to an Integer rounds it.
    Dim hs2 As Integer = vs / 2
    Dim dy As Double = CDbl(scrP(0).Y)
    Dim x1 = scrP(0).X, x2 = scrP(2).X
    sd = 0
    si = 31
    If mygraph Is Nothing Then Return
    If mygraph.numch < 1 Then Return
    ' The bits come from the integer value of the graph's selected channel.
    ny = mygraph.selch.ext.getint
    ' Slots 8 to 11 stay empty, so slots 0 to 7 and 12 to 19 show bits 0 to 15 on the left and 31
    ' down to 16 on the right; sd and si advance only on drawn slots.
    For i = 0 To 19
      If i < 8 Or i > 11 _
      Then
        With Me
          .drawone(tgfx, ny, sd, New Rectangle(x1, dy, hv, hs2))
          .drawone(tgfx, ny, si, New Rectangle(x2, dy, hv, hs2))
        End With
        sd += 1
        si -= 1
      End If
      dy += vs
    Next
  End Sub

End Class
