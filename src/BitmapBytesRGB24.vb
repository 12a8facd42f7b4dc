Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
''' <summary>
''' The pixels of a bitmap as a byte array in 24-bit BGR rows: LockBitmap copies them out into
''' ImageBytes, UnlockBitmap writes ImageBytes back into the bitmap.
''' </summary>
Public Class BitmapBytesRGB24
    Public ImageBytes As Byte()
    Private bm As Bitmap
    Private bd As BitmapData
    Public Sub New(ByVal b As Bitmap)
        bm = b
    End Sub
    Public Sub LockBitmap()
        bd = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
        Dim n As Integer = bd.Stride * bm.Height
        If ImageBytes Is Nothing OrElse ImageBytes.Length <> n Then ImageBytes = New Byte(n - 1) {}
        Marshal.Copy(bd.Scan0, ImageBytes, 0, n)
    End Sub
    Public Sub UnlockBitmap()
        If bd Is Nothing Then Return
        Marshal.Copy(ImageBytes, 0, bd.Scan0, ImageBytes.Length)
        bm.UnlockBits(bd)
        bd = Nothing
    End Sub
End Class
