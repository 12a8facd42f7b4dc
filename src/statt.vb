''' <summary>
''' The blocks a Measurements widget can show, in drawing order.
''' </summary>
Public Enum statt
    cu = 0
    va = 1
    aa = 2
    ba = 3
    ca = 4
    chaprop = 5
    chbprop = 6
    time = 7
    trigger = 8
    buttons = 9
End Enum
