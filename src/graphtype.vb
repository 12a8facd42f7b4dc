''' <summary>
''' The plot widget under the type name the view files give it.
''' </summary>
Public Module graphtype
    Public Function graphic2() As graphV
        Return New graphV
    End Function
End Module
