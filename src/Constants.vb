''' <summary>
''' Names of settings and fixed texts the program shares.
''' </summary>
Public NotInheritable Class Constants
    Public Const cSpace As String = " "
    Public Const cScale As String = "scale"
    Public Const cCustom As String = "custom"
    Public Const cLevel As String = "level"
    ''' <summary>
    ''' The device dialog saves its port under this name.
    ''' </summary>
    Public Const cPort As String = "com"
    Public Const cHW As String = "hwfile"
    Public Const cRunMode As String = "runmode"
    Public Const spinFname As String = "spinFname"
    Public Const cFirm As String = "firmdir"
    Public Const cXbee As String = "xbeeports"
    Public Const cBt As String = "btports"
    Public Const cRemote As String = "remote"
    Public Const jpgmime As String = "image/jpeg"
End Class
