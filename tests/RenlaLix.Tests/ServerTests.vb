<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ServerTests
    ''' <summary>
    ''' True only for an ErrorWrapper whose code is #N/A; Nothing or any other value gives False.
    ''' </summary>
    Private Shared Function IsNA(ByVal value As Object) As Boolean
        Return TypeOf value Is ErrorWrapper AndAlso CType(value, ErrorWrapper).ErrorCode = ExcelFunctions.CVErrEnum.ErrNA
    End Function

    <Fact>
    Public Sub StatusTopicsAnswerAndUnknownNamesGiveNA()
        ' Settings go in as "name=value" strings, and the culture check shows that appCulture
        ' reached the shared RtdConfiguration.
        Dim rtd As New Rtd("RefreshTimerInterval=1500", "appCulture=fr-FR")
        Try
            Assert.Equal("fr-FR", RtdConfiguration.AppCultureInfo.Name)
            Dim getNewValues As Boolean
            Dim version = rtd.Server.ConnectData(1, New Object() {"RTD_SERVER_VERSION"}, getNewValues)
            Assert.Equal("2.0", version)
            Assert.True(getNewValues)
            Assert.Equal(1500, rtd.Connect(2, "rtd_server_RefreshTimerInterval", "ignored"))
            ' An unknown status name answers #N/A and leaves getNewValues False, unlike the
            ' version topic above.
            Assert.True(IsNA(rtd.Server.ConnectData(3, New Object() {"NOSUCHNAME"}, getNewValues)))
            Assert.False(getNewValues)
            Assert.True(IsNA(rtd.Connect(4)))
        Finally
            ' Terminating in Finally keeps one test's server from carrying into the next, since
            ' the assembly attribute runs tests one at a time.
            rtd.Server.ServerTerminate()
        End Try
    End Sub

    <Fact>
    Public Sub TraceDownloadWritesTheLogUnderTheLocalFolder()
        Dim logFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Galtario", "RealTimeToExcel", "test-trace.log")
        Dim rtd As New Rtd("TraceDownload=True", "LogFilename=test-trace.log")
        Try
            Assert.Equal(True, rtd.Connect(1, "RTD_SERVER_TRACEDOWNLOAD"))
            Assert.True(IsNA(rtd.Connect(2, "NoSuchProvider", "MSFT", "Last")))
        Finally
            rtd.Server.ServerTerminate()
        End Try
        ' The log is read only after the server has terminated; its line puts provider, key and
        ' field side by side.
        Dim log = File.ReadAllText(logFile)
        Assert.Contains("Server started", log)
        Assert.Contains("NoSuchProvider MSFT    Last", log)
    End Sub
End Class
