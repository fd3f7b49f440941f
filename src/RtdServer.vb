' Implements Excel's RTD server interface by mapping Excel topic IDs to topic objects built by
' RtdManager and answering connect, disconnect and refresh calls. ServerStart must run first: it
' stores Excel's callback, loads configuration, creates the shared refresh timer and gives Update
' to RtdManager so data changes can notify Excel. The timer starts on the first connected topic
' and stops when the last one disconnects; each tick runs RtdManager.Refresh, and Excel then pulls
' changed values through RefreshData. CriticalLock guards the topic dictionary, and TimerLock
' keeps refresh work from overlapping server termination.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Timers

''' <summary>
''' Main RTD class
''' </summary>
<ProgId("galtario.rtd"),
 ComVisible(True),
 Guid("1C6732AF-8052-4948-A49E-F49DEF2F64B1")>
Public Class RtdServer
    Implements Microsoft.Office.Interop.Excel.IRtdServer

#Region "Globals"

    ''' <summary>
    ''' Shared across instances, while Topics belongs to each server instance.
    ''' </summary>
    Private Shared CriticalLock As Object = New Object

    Private ExcelRTDUpdate As Microsoft.Office.Interop.Excel.IRTDUpdateEvent

    Private Topics As New Dictionary(Of Integer, IRtdTopic)

    ''' <summary>
    ''' ServerTerminate takes this lock so RtdManager shuts down only after a running refresh
    ''' finishes.
    ''' </summary>
    Private Shared TimerLock As Object = New Object

    ''' <summary>
    ''' One timer per process, replaced on each ServerStart.
    ''' </summary>
    Private Shared RefreshTimer As Timers.Timer
#End Region

#Region "Constructor"
    Sub New()
    End Sub
#End Region

#Region "Interface"
    ''' <summary>
    ''' Lets timer ticks that overlap a running refresh return at once instead of queueing on
    ''' TimerLock.
    ''' </summary>
    Private Shared IsTimerProcessed As Boolean

    ''' <summary>
    ''' RtdManager invokes this through the delegate given in ServerStart. UpdateNotify asks Excel
    ''' to call RefreshData, and any failure of that call is ignored.
    ''' </summary>
    Friend Sub Update()
        If ExcelRTDUpdate IsNot Nothing Then
            Try
                ExcelRTDUpdate.UpdateNotify()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' GetNewValues stays False for every #N/A failure return and becomes True when a value is
    ''' served.
    ''' </summary>
    Public Function ConnectData(ByVal TopicID As Integer, ByRef Strings As System.Array, ByRef GetNewValues As Boolean) As Object Implements Microsoft.Office.Interop.Excel.IRtdServer.ConnectData
        GetNewValues = False
        If Strings Is Nothing OrElse Strings.Length = 0 Then Return ExcelFunctions.CVErr(ExcelFunctions.CVErrEnum.ErrNA)

        ' One or two arguments form a status query: only the first string is read, in any case.
        ' For example, "rtd_server_version" returns this assembly's version as major.minor.
        ' Unknown names reset GetNewValues and return #N/A.
        If Strings.Length < 3 Then
            ' request to return server status information
            GetNewValues = True
            Select Case UCase(CStr(DirectCast(Strings, Object())(0)))
                Case "RTD_SERVER_VERSION"
                    Dim assemblyVersion As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
                    Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}.{1}", assemblyVersion.Major, assemblyVersion.Minor)
                Case "RTD_SERVER_REFRESHTIMERINTERVAL"
                    Return RtdConfiguration.RefreshTimerInterval
                Case "RTD_SERVER_DATACACHEDIRECTORY"
                    Return RtdConfiguration.DataCacheDirectory
                Case "RTD_SERVER_DATAPROVIDERDIRECTORY"
                    Return RtdConfiguration.DataProviderDirectory
                Case "RTD_SERVER_DATETIME"
                    Return TimeZoneInfo.ConvertTime(Date.Now, TimeZoneInfo.Local, RtdConfiguration.TimeZone)
                Case "RTD_SERVER_DATE"
                    Return TimeZoneInfo.ConvertTime(Date.Now, TimeZoneInfo.Local, RtdConfiguration.TimeZone).Date
                Case "RTD_SERVER_TIME"
                    Return Date.MinValue.Add(TimeZoneInfo.ConvertTime(Date.Now, TimeZoneInfo.Local, RtdConfiguration.TimeZone).TimeOfDay)
                Case "RTD_SERVER_TIMEZONE"
                    Return RtdConfiguration.TimeZone.StandardName
                Case "RTD_SERVER_TRACEDOWNLOAD"
                    Return RtdConfiguration.TraceDownload
                Case "RTD_SERVER_LOGFILENAME"
                    Return RtdConfiguration.LogFileName
                Case "RTD_SERVER_YAHOOCONSUMERKEY"
                    Return RtdConfiguration.YahooConsumerKey
                Case "RTD_SERVER_LASTCLOSEDTRADEDATE"
                    ' The last closed trade date steps back from now in the configured zone, and
                    ' the previous one applies the same step to yesterday.
                    Return GetLastTradeDate(TimeZoneInfo.ConvertTime(Date.Now, TimeZoneInfo.Local, RtdConfiguration.TimeZone)).Date
                Case "RTD_SERVER_PREVCLOSEDTRADEDATE"
                    Return GetLastTradeDate(TimeZoneInfo.ConvertTime(Date.Now, TimeZoneInfo.Local, RtdConfiguration.TimeZone).AddDays(-1)).Date
                Case Else
                    GetNewValues = False
                    Return ExcelFunctions.CVErr(ExcelFunctions.CVErrEnum.ErrNA)
            End Select
        End If

        Dim topic As IRtdTopic = Nothing
        ' A known ID reuses its topic. If RtdManager cannot build a topic, the arguments are
        ' traced when enabled and #N/A is returned without registering the ID.
        SyncLock CriticalLock
            If Not Topics.TryGetValue(TopicID, topic) Then
                topic = RtdManager.CreateTopic(Strings)
                If topic Is Nothing Then
                    If RtdConfiguration.TraceDownload Then
                        RtdTrace.WriteLine("{0} {1,-7} {2}", CType(Strings, Object()))
                    End If
                    Return ExcelFunctions.CVErr(ExcelFunctions.CVErrEnum.ErrNA)
                End If
                Topics.Add(TopicID, topic)
            End If
        End SyncLock

        If Not RefreshTimer.Enabled Then
            RefreshTimer.Start()
        End If

        GetNewValues = True

        ' The initial value is read outside the lock, from the topic object itself.
        Dim value As Object = topic.GetData

        If RtdConfiguration.TraceDownload Then
            RtdTrace.WriteLine("{0} {1,-7} {2} {3} {4}", topic.Row.Table.TableName, topic.Row.RowID, "ConnectData", Strings.GetValue(Strings.Length - 1), If(value Is Nothing, "Nothing", value))
        End If

        Return value
    End Function

    ''' <summary>
    ''' Unknown IDs are ignored. The manager is told to remove the topic before the ID leaves the
    ''' dictionary, and the timer stops once no topics remain.
    ''' </summary>
    Public Sub DisconnectData(ByVal TopicID As Integer) Implements Microsoft.Office.Interop.Excel.IRtdServer.DisconnectData
        SyncLock CriticalLock
            Dim topic As IRtdTopic = Nothing
            If Topics.TryGetValue(TopicID, topic) Then
                If RtdConfiguration.TraceDownload Then
                    RtdTrace.WriteLine("{0} {1,-7} {2} {3}", topic.Row.Table.TableName, topic.Row.RowID, "DisconnectData", topic.Column.Name)
                End If
                RtdManager.RemoveTopic(topic)
                Topics.Remove(TopicID)
                If Topics.Count = 0 Then
                    RefreshTimer.Stop()
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' A nonzero result tells Excel the server is alive.
    ''' </summary>
    Public Function Heartbeat() As Integer Implements Microsoft.Office.Interop.Excel.IRtdServer.Heartbeat
        Return 1
    End Function

    ''' <summary>
    ''' IDs are copied under the lock, then a two-row array is filled in the RTD layout: row 0 holds
    ''' topic IDs and row 1 holds values, packed from column 0 for topics that report new data. For
    ''' example, if only IDs 4 and 9 have new data, data(0,0)=4, data(0,1)=9 and TopicCount=2. When
    ''' nothing changed, a 2x1 array is returned with count zero.
    ''' </summary>
    Public Function RefreshData(ByRef TopicCount As Integer) As System.Array Implements Microsoft.Office.Interop.Excel.IRtdServer.RefreshData
        Dim data As Object(,)

        Dim ids As Integer()
        SyncLock CriticalLock
            ids = Topics.Keys.ToArray
        End SyncLock

        ReDim data(1, ids.Length - 1)

        TopicCount = 0
        Dim topic As IRtdTopic = Nothing
        Dim value As Object = Nothing
        Dim traceLine As New StringBuilder
        If RtdConfiguration.TraceDownload Then
            traceLine.Append("RefreshData")
        End If
        For Each i As Integer In ids
            ' IDs disconnected after the copy are skipped here.
            If Topics.TryGetValue(i, topic) Then
                If topic.HasNewData(value) Then
                    data(0, TopicCount) = i
                    data(1, TopicCount) = value
                    TopicCount += 1
                    If RtdConfiguration.TraceDownload Then
                        traceLine.AppendLine()
                        traceLine.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{0} {1,-7} {2} {3}",
                                               topic.Row.Table.TableName, topic.Row.RowID, topic.Column.Name, If(value Is Nothing, "Nothing", value))
                    End If
                End If
            End If
        Next i

        If TopicCount = 0 Then
            ReDim data(1, 0)
            Return data
        End If

        If RtdConfiguration.TraceDownload Then
            RtdTrace.WriteLine(traceLine.ToString)
        End If

        Return data
    End Function

    ''' <summary>
    ''' Configuration is loaded before the timer is created because it supplies the interval. The
    ''' callback is kept only if it implements IRTDUpdateEvent. Returning 1 signals a successful
    ''' start.
    ''' </summary>
    Public Function ServerStart(ByVal CallbackObject As Microsoft.Office.Interop.Excel.IRTDUpdateEvent) As Integer Implements Microsoft.Office.Interop.Excel.IRtdServer.ServerStart
        DbRegRegistry.ProductAndVersion = "RealTimeToExcel\2.0"
        If TypeOf CallbackObject Is Microsoft.Office.Interop.Excel.IRTDUpdateEvent Then
            ExcelRTDUpdate = CallbackObject
        End If

        RtdConfiguration.LoadConfiguration()

        RefreshTimer = New Timers.Timer(RtdConfiguration.RefreshTimerInterval)
        RefreshTimer.AutoReset = True
        AddHandler RefreshTimer.Elapsed, AddressOf RtdServer.RefreshTimer_Elapsed

        RtdManager.ServerStart(AddressOf Update)

        RtdTrace.WriteLine("Server started")

        Return 1
    End Function

    ''' <summary>
    ''' The callback is dropped first so no further notifications go to Excel. The timer is disposed
    ''' before RtdManager terminates under TimerLock, and tracing is closed last so the final
    ''' message is still written.
    ''' </summary>
    Public Sub ServerTerminate() Implements Microsoft.Office.Interop.Excel.IRtdServer.ServerTerminate
        ExcelRTDUpdate = Nothing

        If RefreshTimer IsNot Nothing Then
            If RefreshTimer.Enabled Then RefreshTimer.Stop()
            RefreshTimer.Dispose()
            RefreshTimer = Nothing
        End If

        SyncLock TimerLock
            RtdManager.ServerTerminate()
        End SyncLock

        SyncLock CriticalLock
            Topics.Clear()
        End SyncLock

        RtdTrace.WriteLine("Server terminated")
        Trace.Close()
        Trace.Listeners.Clear()
    End Sub
    ''' <summary>
    ''' The flag is reset in Finally, so an exception from Refresh does not block later ticks.
    ''' </summary>
    Private Shared Sub RefreshTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        If IsTimerProcessed Then Return
        SyncLock TimerLock
            IsTimerProcessed = True
            Try
                RtdManager.Refresh()
            Finally
                IsTimerProcessed = False
            End Try
        End SyncLock
    End Sub
#End Region

    ''' <summary>
    ''' Steps back to the previous weekday: Monday goes back three days and Sunday two, both landing
    ''' on Friday. Any other day goes back one, so Saturday gives Friday and Tuesday gives Monday.
    ''' The time of day is kept; callers take .Date.
    ''' </summary>
    Friend Shared Function GetLastTradeDate(ByVal d As Date) As Date
        Select Case d.DayOfWeek
            Case DayOfWeek.Monday
                Return d.AddDays(-3.0)
            Case DayOfWeek.Sunday
                Return d.AddDays(-2.0)
            Case Else
                Return d.AddDays(-1.0)
        End Select
    End Function
End Class
