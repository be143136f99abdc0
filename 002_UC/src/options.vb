''' <summary>
''' Assembly-wide settings kept as public module fields; none is initialized here, so each starts at
''' its type's default value.
''' </summary>
Friend Module options
    Public Com_ShowCommands As Boolean
    Public PingTimeout As Long, PingAsync As Boolean, WaitFirstPing As Byte, woReconnect As Boolean
    Public isDBCom1 As Boolean, isDBCom2 As Boolean, isDBCom4 As Boolean, isDBCom8 As Boolean, WaitNextPing As Integer
End Module
