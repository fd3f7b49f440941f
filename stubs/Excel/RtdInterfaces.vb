' Stand-in for Excel's interop interfaces of a real-time data server: what Excel calls on the
' server, and the callback that the server calls on Excel. Only the members that RenlaLix uses.

''' <summary>
''' What Excel calls on a real-time data server.
''' </summary>
Public Interface IRtdServer
    Function ServerStart(ByVal CallbackObject As IRTDUpdateEvent) As Integer
    Function ConnectData(ByVal TopicID As Integer, ByRef Strings As System.Array, ByRef GetNewValues As Boolean) As Object
    Function RefreshData(ByRef TopicCount As Integer) As System.Array
    Sub DisconnectData(ByVal TopicID As Integer)
    Function Heartbeat() As Integer
    Sub ServerTerminate()
End Interface

''' <summary>
''' Excel's callback: UpdateNotify asks Excel to call RefreshData.
''' </summary>
Public Interface IRTDUpdateEvent
    Sub UpdateNotify()
End Interface
