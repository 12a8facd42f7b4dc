' Debug panel that lists each string of a.stackt, one per line. The Paint handler draws into an
' off-screen bitmap sized by resiz and then copies it onto the control. upd only invalidates, so
' every refresh goes through that handler.
Imports System.Drawing
Imports System.Windows.Forms
Imports vpwidget

Public Class callP
    Inherits DebItem

    Private img As Image
    Private show As String


    Public Sub New()
        img = New Bitmap(1, 1)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)

    End Sub

    Public Overrides Sub upd()
        Invalidate()

    End Sub

    Private Sub PaintImage(ByVal b As Object, ByVal c As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        Try

            Using g As Graphics = Graphics.FromImage(img)
            With g
                .Clear(Color.White)
                Dim h As Integer
                If a.stackt.Count > 0 Then
                    For Each t As String In a.stackt

                        .DrawString(t, Font, Brushes.Black, 0, h)
                        ' Rows step down by the font height; strings past the bottom fall outside
                        ' the bitmap and are not shown.
                        h += Font.Height
                    Next
                End If

            End With
            End Using
            c.Graphics.DrawImage(img, 0, 0)


        Catch e As Exception
            Tracer("Error update bracket" & e.Message, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Left empty so the background is never erased separately; the bitmap, cleared to white,
    ''' covers the control and avoids flicker.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)

    End Sub

    Private Sub resizeImage(ByVal b As Object, ByVal c As EventArgs) Handles Me.Resize
        resiz()

    End Sub

    Public Overrides Sub resiz()

        Try
            Dim j As Image

            j = img
            ' Kept at least 1 by 1 because Bitmap rejects a zero size; the old image is disposed
            ' only after the new one exists.
            img = New Bitmap(Math.Max(1, Width), Math.Max(1, Height))
            j.Dispose()

        Catch e As Exception
            Tracer("Error update bracket" & e.Message, 0)
        End Try

    End Sub
End Class
