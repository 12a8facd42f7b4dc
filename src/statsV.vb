' Draws a text panel of graph readouts: cursor values, per-channel measurements, channel name and
' unit labels, time, trigger status and fixed button rows. Which groups appear is set by a flag
' array that _fromXML fills from a comma-separated list of statt names. _Paint walks those flags
' in enum order and gives each drawn line the next position in scrP. _doMove hit-tests positions
' 20 and 21, and _doclick switches the selected channel that the ca and buttons groups display.
Imports System.Drawing
Imports System.Windows.Forms
Imports vpwidget

Public Class statsV
    Inherits wc


    Sub New()
        MyBase.New("Measurements",  "cwid_meas", String.Empty, True, False)

    End Sub

    ''' <summary>
    ''' Builds a label from the 1-based channel number, name and bracketed unit; for example c=0,
    ''' name "CH", unit "V" gives "1 :CH [V]". The bracket is left out when the unit is empty.
    ''' </summary>
    Function printchprop(ByVal c As Integer) As String
        Dim H As extch = mygraph.ch(c).ext
        If H.unit > String.Empty Then
            Return String.Format("{0} :{1} [{2}]", c + 1, H.name, H.unit)
        Else
            Return String.Format("{0} :{1}", c + 1, H.name)
        End If
    End Function

    ''' <summary>
    ''' Holds one flag per statt value, indices 0 to 11; _fromXML sets these flags and _Paint reads
    ''' them.
    ''' </summary>
    Dim blk(11) As Boolean
    Public Overrides Sub _Paint(ByVal tgfx As System.Drawing.Graphics)

        Try
            Dim j As Integer
            ' i is the scrP slot for the next line, so where a line lands depends on which blocks
            ' are enabled and how many channels exist.
            Dim i, k As Integer
            For j = 0 To blk.Length - 1
                If blk(j) Then

                    Select Case CType(j, statt)
                        Case statt.cu
                            For k = 0 To 3
                                drawst(tgfx, mygraph.curxs(k), scrP(i)) : i += 1
                            Next
                        Case statt.va
                            For k = 0 To 2
                                drawst(tgfx, mygraph.curys(k), scrP(i)) : i += 1
                            Next
                        Case statt.aa
                            ' Skipping without advancing i lets the following blocks move up into
                            ' the unused slots.
                            If mygraph.numch <= 0 Then Continue For
                            For k = 0 To 6
                                drawst(tgfx, mygraph.meas(k), scrP(i)) : i += 1
                            Next
                        Case statt.ba
                            If mygraph.numch <= 1 Then Continue For
                            For k = 0 To 6
                                drawst(tgfx, mygraph.meas(k + 7), scrP(i)) : i += 1
                            Next
                        Case statt.ca
                            If mygraph.numch = 0 Then Continue For

                            ' Shows meas 0 to 6 when ch(0) is selected and meas 7 to 13 when ch(1)
                            ' is; any other selection draws nothing and takes no slots.
                            If mygraph.selch Is mygraph.ch(0) Then
                                For k = 0 To 6
                                    drawst(tgfx, mygraph.meas(k), scrP(i)) : i += 1
                                Next
                            ElseIf mygraph.selch Is mygraph.ch(1) Then
                                For k = 0 To 6
                                    drawst(tgfx, mygraph.meas(k + 7), scrP(i)) : i += 1
                                Next
                            End If
                        Case statt.chaprop
                            If mygraph.numch > 0 Then drawst(tgfx, printchprop(0), scrP(i), 0)
                            ' The slot is used even when the channel is absent, which keeps the
                            ' positions of later lines fixed.
                            i += 1
                        Case statt.chbprop
                            If mygraph.numch > 1 Then drawst(tgfx, printchprop(1), scrP(i), 1)
                            i += 1
                        Case statt.time
                            drawst(tgfx, mygraph.timeStr, scrP(i)) : i += 1
                        Case statt.trigger
                            If mygraph.tr.isactive Then drawst(tgfx, mygraph.tr.statstr, scrP(i), mygraph.tr.source)
                            i += 1
                        Case statt.buttons
                            drawst(tgfx, "opts trig'd abs nav cur pr   | no ch. | no ch.", scrP(i), 2) : i += 1

                            drawst(tgfx, "digits colors fonts offsets size ranges time  |  autoscale  |  trigger  ", scrP(i), 3) : i += 1
                            ' numch is converted to Boolean, so any nonzero count adds the two
                            ' name lines.
                            If mygraph.numch Then
                                drawst(tgfx, mygraph.selch.ext.name, scrP(i), mygraph.selchn) : i += 1
                                drawst(tgfx, mygraph.selch.ext.name, scrP(i), mygraph.selchn) : i += 1
                            End If

                        Case Else
                    End Select
                End If
            Next

        Catch exk As Exception

        End Try
        ' Base painting still runs when drawing fails, because the exception above is swallowed;
        ' lines after the failing one are not drawn.
        MyBase._Paint(tgfx)
    End Sub
    Public Overrides Function _doMove(ByVal p As System.Drawing.Point) As moveres
        ' A result from the base class takes priority over the hit areas below.
        Dim m As moveres = MyBase._doMove(p)
        If m IsNot Nothing Then Return m
        ' Guards indices 20 and 21. Each hit area starts at its slot and is two font heights wide
        ' and one font height high.
        If scrP.Length < 22 Then Return Nothing
        If New Rectangle(scrP(20), New Size(fontP.Height * 2, fontP.Height)).Contains(p) Then Return New moveres(Cursors.Hand, Me, 1)
        If New Rectangle(scrP(21), New Size(fontP.Height * 2, fontP.Height)).Contains(p) Then Return New moveres(Cursors.Hand, Me, 1)
        Return Nothing
    End Function
    Public Overrides Sub _doclick(ByVal p As System.Drawing.Point)

        If extd.hovmode = 1 Then
            Dim j As Integer
            For Each ch As graphCh In mygraph.ch
                ' Selects the first channel, in list order, that has acdcMode other than 2 and is
                ' not already selected. With two eligible channels, clicks toggle 0 to 1 to 0. j
                ' supplies the index stored in selchn.
                If ch.ext.acdcMode <> 2 And mygraph.selch IsNot ch Then
                    mygraph.selch = ch : mygraph.selchn = j : Return
                End If
                j += 1
            Next


        End If

    End Sub

    Public Overrides Sub _fromXML(ByVal elem As xmlelement2)
        Dim j, k As Integer
        ' Clearing first ensures that only the listed blocks stay enabled.
        For j = 0 To blk.Length - 1
            blk(j) = False
        Next

        ' The list comes from name split on ", "; for example "cu, time" enables cu and time. An
        ' entry that is not a statt member name makes Enum.Parse throw.
        For Each b As String In vpwidget.globals.split(name, ", ")
            k = [Enum].Parse(GetType(statt), b)
            If k <> -1 Then blk(k) = True Else Throw New Exception("no such block: " + b)
        Next

        MyBase._fromXML(elem)
    End Sub
End Class
