''' <summary>
''' Starts RenlaLix as Excel does, with the settings of a test in RenlaLix.dll.config, and counts
''' the server's UpdateNotify calls.
''' </summary>
Friend Class Rtd
    Implements IRTDUpdateEvent

    Friend ReadOnly Server As IRtdServer
    Private ReadOnly Updated As New Threading.AutoResetEvent(False)

    Friend Shared ReadOnly BinDirectory As String = Path.GetDirectoryName(New Uri(GetType(RtdServer).Assembly.CodeBase).LocalPath)
    Friend Shared ReadOnly ProviderDirectory As String = Directory.CreateDirectory(Path.Combine(BinDirectory, "DataProviders")).FullName

    ''' <summary>
    ''' A port on 127.0.0.1 where nothing listens.
    ''' </summary>
    Friend Shared Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>
    ''' Writes settings, "key=value" each, into RenlaLix.dll.config, then creates the server by its
    ''' ProgId and calls ServerStart.
    ''' </summary>
    Friend Sub New(ParamArray settings As String())
        File.WriteAllText(Path.Combine(BinDirectory, "RenlaLix.dll.config"), Configuration(settings))
        Server = CType(CreateObject("galtario.rtd"), IRtdServer)
        Assert.Equal(1, Server.ServerStart(Me))
    End Sub

    ''' <summary>
    ''' A configuration file with settings, "key=value" each, as its appSettings.
    ''' </summary>
    Friend Shared Function Configuration(ByVal settings As IEnumerable(Of String)) As String
        Dim lines = settings.Select(Function(s) String.Format("<add key=""{0}"" value=""{1}"" />", s.Split("="c)(0), s.Substring(s.IndexOf("="c) + 1)))
        Return "<configuration><appSettings>" & String.Join("", lines) & "</appSettings></configuration>"
    End Function

    Public Sub UpdateNotify() Implements IRTDUpdateEvent.UpdateNotify
        Updated.Set()
    End Sub

    ''' <summary>
    ''' Terminates the server and waits until its web loader has stopped, so that the next test
    ''' starts with none running.
    ''' </summary>
    Friend Sub Terminate()
        Server.ServerTerminate()
        Dim loader = CType(GetType(RtdManager).GetField("WebDataManager", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), DataManager)
        While loader.IsRunning
            Threading.Thread.Sleep(50)
        End While
    End Sub

    Friend Function Notified(Optional ByVal seconds As Integer = 20) As Boolean
        Return Updated.WaitOne(seconds * 1000)
    End Function

    ''' <summary>
    ''' Reads the row's rtd_LastError topic until it is not 0 or 20 seconds pass, since a failed load
    ''' sends no UpdateNotify. Returns the last value read.
    ''' </summary>
    Friend Function WaitForError(ByVal topicId As Integer, ParamArray strings As Object()) As Integer
        Dim deadline = Date.Now.AddSeconds(20)
        While CInt(Connect(topicId, strings)) = 0 AndAlso Date.Now < deadline
            Threading.Thread.Sleep(100)
        End While
        Return CInt(Connect(topicId, strings))
    End Function

    Friend Function Connect(ByVal topicId As Integer, ParamArray strings As Object()) As Object
        Dim getNewValues As Boolean
        Return Server.ConnectData(topicId, strings, getNewValues)
    End Function

    ''' <summary>
    ''' Waits for UpdateNotify and refreshes, until the topic has a new value that satisfies
    ''' accept or the seconds pass. Returns that value, or Nothing.
    ''' </summary>
    Friend Function WaitFor(ByVal topicId As Integer, ByVal accept As Func(Of Object, Boolean), Optional ByVal seconds As Integer = 20) As Object
        Dim deadline = Date.Now.AddSeconds(seconds)
        While Date.Now < deadline
            If Updated.WaitOne(deadline - Date.Now) Then
                Dim count As Integer
                Dim data = Server.RefreshData(count)
                For n = 0 To count - 1
                    If CInt(data.GetValue(0, n)) = topicId AndAlso accept(data.GetValue(1, n)) Then Return data.GetValue(1, n)
                Next
            End If
        End While
        Return Nothing
    End Function
End Class
