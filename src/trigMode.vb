''' <summary>
''' How the graph's trigger runs: freely, once per trigger, or one frame synchronised with the
''' device.
''' </summary>
Public Enum trigMode
    auto = 0
    normal = 1
    [single] = 2
    framesynq = 3
End Enum
