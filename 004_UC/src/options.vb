''' <summary>
''' Assembly-wide settings for command display, ping timing, reconnect behaviour and debug flags,
''' defaulting to False or zero.
''' </summary>
Friend Module options
    Public Com_ShowCommands As Boolean
    Public PingTimeout As Long
    Public PingAsync As Boolean
    Public WaitFirstPing As Byte
    Public woReconnect As Boolean
    Public isDBCom1 As Boolean
    Public isDBCom2 As Boolean
    Public isDBCom4 As Boolean
    Public isDBCom8 As Boolean
    Public WaitNextPing As Integer
End Module
