Partial Public Class OpenCVBgnd
    ''' <summary>
    ''' Four low-resolution frames (120 × 100, 4-bit levels, 6000 bytes each) sent one after the
    ''' other, shown tiled two by two in the 240 × 200 image: frame k at column (k mod 2) × 120 and
    ''' row (k \ 2) × 100.
    ''' </summary>
    Public Overloads Shared Sub do4LoFrame(ByVal propf As propImage)
        Dim ptr, k, j, i, x, y, p As Integer
        Dim v As Byte
        With propf
            .width = 240 : .height = 200
            .hascol = False : .hashsv = False
            For k = 0 To 3
                For j = 0 To 99
                    y = (k \ 2) * 100 + j
                    x = (k Mod 2) * 120
                    p = y * 720 + x * 3
                    For i = 0 To 119
                        v = picv(extd.tv.get4bit(ptr))
                        .rowd(y).cold(x + i).r = v
                        .id(p) = v : .id(p + 1) = v : .id(p + 2) = v
                        p += 3
                        ptr += 1
                    Next
                Next
            Next
        End With
    End Sub
End Class
