Imports System.Runtime.InteropServices
''' <summary>
''' The image header OpenCV (vpopencv.dll) reads and writes, laid out as its C struct _IplImage
''' (112 bytes in a 32-bit process). colorModel and channelSeq are char[4], held here as one Integer.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure IplImage
    Public nSize, ID, nChannels, alphaChannel, depth As Integer
    Public colorModel, channelSeq As Integer
    Public dataOrder, origin, align, width, height As Integer
    Public roi, maskROI, imageId, tileInfo As IntPtr
    Public imageSize As Integer
    Public imagedata As IntPtr
    Public widthStep As Integer
    Public BorderMode0, BorderMode1, BorderMode2, BorderMode3 As Integer
    Public BorderConst0, BorderConst1, BorderConst2, BorderConst3 As Integer
    Public imageDataOrigin As IntPtr
End Structure
