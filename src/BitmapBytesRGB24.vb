Public Class BitmapBytesRGB24
End Class
