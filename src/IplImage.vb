Public Structure IplImage
End Structure
