''' <summary>
''' Draws a table of graph cursors: one header row of four column labels, then one row per remaining
''' label, each bound to a cursor number stored in cfg. When cfg was not loaded from XML, it is
''' built from the X values of the relative points after the first five. _doMove reports the cursor
''' row under the pointer, _doclick takes extd.hovmode as a row index into cfg to flip that cursor
''' in mygraph.curshow, and _Paintimg reads curshow to fill circles and print values.
''' </summary>
Public Class CursorsV
    Inherits vpwidget.wc
    Public Sub New()
        MyBase.New("", "", "", False, False)
    End Sub
    Public Overrides Sub _fromXML(elem As vpwidget.xmlelement2)
        MyBase._fromXML(elem)
        If cfg Is Nothing Then
            ' ReDim takes an upper bound, so with 7 points cfg gets two entries, from relP(5) and
            ' relP(6).
            ReDim cfg(relP.Length - 6)
            Dim i As Integer
            For i = 0 To cfg.Length - 1
                cfg(i) = CInt(relP(5 + i).X).ToString
            Next
        End If
    End Sub
    Public Overrides Sub _toXML(obj As vpwidget.xmlelement2)
        MyBase._toXML(obj)
    End Sub
    Public Overrides Function _updateRect(clip As Rectangle, Optional recurse As Boolean = True) As Boolean
        Dim i As Integer = fontP.Height
        ' One header row plus nlabels - 5 cursor rows; with a 12-pixel font and 7 labels the
        ' height is 36.
        scrR.Height = i * (nlabels - 4)
    End Function

    Public Overrides Function _doMove(p As Drawing.Point) As vpwidget.moveres
        Dim mv As vpwidget.moveres = MyBase._doMove(p)
        If mv IsNot Nothing Then Return mv
        If Not scrR.Contains(p) Then Return Nothing
        Dim i As Integer = fontP.Height
        If p.X > scrP(1).X And p.X < scrP(2).X And (p.Y - scrR.Y) > i Then
            ' The row counts from the first cursor row: 12-pixel font, pointer 30 below the top
            ' gives (30 - 12) \ 12 = 1.
            Return New vpwidget.moveres(Cursors.Hand, Me, (p.Y - scrR.Y - i) \ i)
        End If
        Return Nothing
    End Function

    Public Overrides Sub _doclick(p As Drawing.Point)
        Try
            ' Any exception, such as a row outside cfg, is swallowed so the click does nothing.
            Dim i As Integer = vali(cfg(extd.hovmode))
            mygraph.curshow(i) = Not mygraph.curshow(i)
        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Sub _Paintimg(tgfx As Graphics)
        If extd.bigr AndAlso extd.editing AndAlso extd.ctrll.Contains(Me) Then Return
        Dim lix As Integer = fontP.Height
        Dim cir As Integer = lix - 2
        Dim j, i As Integer
        Dim zs As String
        For i = 1 To 4
            tgfx.DrawString(labels(i), fontP, Brushes.Black, scrP(i).X, scrR.Y)
            j = scrP(i).X
            tgfx.DrawLine(Pens.Gray, j, scrR.Y, j, scrR.Bottom)
        Next
        j = scrR.Y
        For i = 5 To nlabels - 1
            j += lix
            tgfx.DrawLine(Pens.Gray, scrR.X, j, scrR.Right, j)
            ' cfg maps display row to cursor number; only cursors 0 and 1 print values, and every
            ' row gets an outline circle.
            Dim cn As Integer = vali(cfg(i - 5))
            zs = labels(i)
            If mygraph.curshow(cn) Then
                Select Case cn
                    Case 0
                        For k As Integer = 0 To 2
                            tgfx.DrawString(mygraph.curxs(k), fontP, Brushes.Black, scrP(2 + k).X, j)
                        Next
                        CheckCircle.draw(tgfx, br, (scrP(1).X + scrP(2).X - lix) \ 2, j + 1, cir)
                    Case 1
                        If mygraph.selch IsNot Nothing Then
                            zs += " - " + mygraph.selch.ext.name
                            For k As Integer = 0 To 2
                                tgfx.DrawString(mygraph.curys(k), fontP, Brushes.Black, scrP(2 + k).X, j)
                            Next
                            CheckCircle.draw(tgfx, br, (scrP(1).X + scrP(2).X - lix) \ 2, j + 1, cir)
                        End If
                End Select
            End If
            CheckCircle.drawOutline(tgfx, (scrP(1).X + scrP(2).X - lix) \ 2, j + 1, cir)
            tgfx.DrawString(zs, fontP, Brushes.Black, scrP(0).X, j)
        Next
    End Sub
End Class
