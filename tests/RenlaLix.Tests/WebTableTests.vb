''' <summary>
''' Drives web tables end to end: each test publishes XML quotes on a local WebServer, lays out a
''' provider plug-in with AddTable, then calls Start to build an Rtd with a 200 ms refresh timer and
''' its own cache folder, and checks what topics receive through Connect, WaitFor and Notified.
''' Quotes can be replaced while a test runs to make the next download see a new value.
''' WriteCacheFile seeds cached responses before Start. Dispose terminates the server when one was
''' started, closes the listener and deletes the cache folder, so no test sees another's files.
''' </summary>
Public Class WebTableTests
    Implements IDisposable

    Private ReadOnly Web As New WebServer
    ''' <summary>
    ''' A new GUID per test instance keeps cache files from one test out of the next.
    ''' </summary>
    Private ReadOnly CacheDirectory As String = Path.Combine(Path.GetTempPath(), "renlalix-" & Guid.NewGuid().ToString("N"))
    Private Rtd As Rtd

    Private Sub Start(ParamArray settings As String())
        ' The shared refresh interval and cache folder come first; each test's own settings are
        ' appended after them.
        Rtd = New Rtd({"RefreshTimerInterval=200", "DataCacheDirectory=" & CacheDirectory}.Concat(settings).ToArray())
    End Sub

    Private Sub WriteCacheFile(ByVal name As String, ByVal last As Double)
        Directory.CreateDirectory(CacheDirectory)
        Dim fileName = Path.Combine(CacheDirectory, name)
        File.WriteAllText(fileName, WebServer.Quote(last))
        ' Dated a day back; the tests expect this cached value at Connect and, unless downloads
        ' are skipped, the web value after the download.
        File.SetLastWriteTime(fileName, Date.Now.AddDays(-1))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Rtd stays Nothing when a test fails before Start.
        If Rtd IsNot Nothing Then Rtd.Terminate()
        Web.Dispose()
        If Directory.Exists(CacheDirectory) Then Directory.Delete(CacheDirectory, True)
    End Sub

    <Fact>
    Public Sub DownloadedValueArrivesThroughRefreshDataAndIsCached()
        Web.Files("MSFT.xml") = WebServer.Quote(420.5)
        Web.AddTable("Quotes", "RefreshInterval=01:00:00", "NextRequestDelay=10")
        Start()
        ' The first Connect gives Nothing; the downloaded value arrives later and is stored as
        ' Table.Key.xml in the cache folder.
        Assert.Null(Rtd.Connect(1, "Quotes", "MSFT", "Last"))
        Assert.Equal(420.5, Rtd.WaitFor(1, Function(value) True))
        Assert.True(File.Exists(Path.Combine(CacheDirectory, "Quotes.MSFT.xml")))
    End Sub

    <Fact>
    Public Sub TickTopicShowsTheDirectionOfTheLastChange()
        Web.Files("IBM.xml") = WebServer.Quote(100)
        Web.AddTable("Ticks", "RefreshInterval=00:00:01", "NextRequestDelay=10")
        Start()
        ' The tick topic starts at 0, then reads 1 after the quote moves 100 to 101 and -1 after
        ' 101 to 99.
        Assert.Equal(0, Rtd.Connect(1, "Ticks", "IBM", "Last:tick"))
        Rtd.Connect(2, "Ticks", "IBM", "Last")
        Assert.Equal(100.0, Rtd.WaitFor(2, Function(value) True))
        Web.Files("IBM.xml") = WebServer.Quote(101)
        Assert.Equal(1, Rtd.WaitFor(1, Function(value) True))
        Web.Files("IBM.xml") = WebServer.Quote(99)
        Assert.Equal(-1, Rtd.WaitFor(1, Function(value) CInt(value) <> 0))
    End Sub

    <Fact>
    Public Sub RowStatusFieldsDescribeTheRowAndItsLastError()
        Web.Files("MSFT.xml") = WebServer.Quote(1)
        Web.AddTable("Status", "RefreshInterval=01:00:00", "NextRequestDelay=10")
        Start()
        Assert.Equal("MSFT", Rtd.Connect(1, "Status", "MSFT", "rtd_RowId"))
        Assert.Equal("Status", Rtd.Connect(2, "Status", "MSFT", "rtd_Table"))
        ' Three topics, ids 1 to 3, are connected on the MSFT row, so the count is 3.
        Assert.Equal(3, Rtd.Connect(3, "Status", "MSFT", "rtd_TopicCount"))
        ' A key with no file gets the HTTP status 404 as its last error; a 300-character key gets
        ' -2 even though its file exists.
        Assert.Equal(404, Rtd.WaitForError(4, "Status", "NOPE", "rtd_LastError"))
        Assert.Contains("404", CStr(Rtd.Connect(5, "Status", "NOPE", "rtd_LastMessage")))
        Dim longKey = New String("k"c, 300)
        Web.Files(longKey & ".xml") = WebServer.Quote(1)
        Assert.Equal(-2, Rtd.WaitForError(6, "Status", longKey, "rtd_LastError"))
    End Sub

    <Fact>
    Public Sub ALoadThatThrowsLeavesTheTableToLoadAgain()
        Web.Files("MSFT/X.xml") = WebServer.Quote(1)
        ' The source has two placeholders, yet the IBM row gives only one key; the MSFT row is
        ' still expected to refresh from 1 to 2 afterwards.
        Web.AddTable("Pairs", String.Format("DataSource=http://127.0.0.1:{0}/{{0}}/{{1}}.xml", Web.Port), "RefreshInterval=00:00:01", "NextRequestDelay=10")
        Start()
        Rtd.Connect(1, "Pairs", "MSFT", "X", "Last")
        Rtd.Connect(2, "Pairs", "IBM", "Last")
        Assert.Equal(1.0, Rtd.WaitFor(1, Function(value) True))
        Web.Files("MSFT/X.xml") = WebServer.Quote(2)
        Assert.Equal(2.0, Rtd.WaitFor(1, Function(value) CDbl(value) = 2))
    End Sub

    <Fact>
    Public Sub DisconnectingTheLastTopicRemovesTheRowAndStopsTheTimer()
        Web.Files("MSFT.xml") = WebServer.Quote(1)
        Web.AddTable("Quotes", "RefreshInterval=01:00:00", "NextRequestDelay=10")
        Start()
        Rtd.Connect(1, "Quotes", "MSFT", "Last")
        Rtd.Connect(2, "Quotes", "MSFT", "Name")
        Rtd.WaitFor(1, Function(value) True)
        Dim table = RtdManager.Tables("Quotes")
        ' The private shared RefreshTimer is read by reflection to see that it runs while any row
        ' remains and stops after the last.
        Dim timer = CType(GetType(RtdServer).GetField("RefreshTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Timers.Timer)
        Rtd.Server.DisconnectData(1)
        Assert.Equal(1, table.RowCount)
        Assert.True(timer.Enabled)
        Rtd.Server.DisconnectData(2)
        Assert.Equal(0, table.RowCount)
        Assert.False(table.IsLicensed)
        Assert.False(timer.Enabled)
    End Sub

    <Fact>
    Public Sub TwentyFirstRowOfATableIsNotLicensed()
        ' NextRequestDelay=0 lets the twenty rows load back to back.
        Web.AddTable("Many", "RefreshInterval=01:00:00", "NextRequestDelay=0")
        Start()
        For n = 1 To 20
            Web.Files("K" & n & ".xml") = WebServer.Quote(n)
            Rtd.Connect(n, "Many", "K" & n, "rtd_LastMessage")
        Next
        ' Rows 1 to 20 are licensed and report an empty message; the 21st row reports that it is
        ' not licensed.
        Assert.Equal("", Rtd.Connect(20, "Many", "K20", "rtd_LastMessage"))
        Assert.Equal("Row is not licensed", Rtd.Connect(21, "Many", "K21", "rtd_LastMessage"))
    End Sub

    <Fact>
    Public Sub YahooTableSignsItsRequests()
        Web.Files("MSFT.xml") = WebServer.Quote(1)
        Web.AddTable("Yahoo", "RefreshInterval=01:00:00", "AuthProvider=Yahoo")
        Start("YahooConsumerKey=key", "YahooConsumerSecret=secret")
        Rtd.Connect(1, "Yahoo", "MSFT", "Last")
        Assert.Equal(1.0, Rtd.WaitFor(1, Function(value) True))
        ' Single asserts that exactly one request was made; its Authorization header must start
        ' with the OAuth realm of this host and the configured consumer key.
        Dim authorization = Web.Requests.Single().Value
        Assert.StartsWith(String.Format("OAuth realm=""http://127.0.0.1:{0}"",oauth_consumer_key=""key""", Web.Port), authorization)
        Assert.Matches("oauth_signature=""[^""]+""", authorization)
    End Sub

    <Fact>
    Public Sub SkipDownloadUsesTheCacheFileWithoutARequest()
        WriteCacheFile("Quotes.MSFT.xml", 1.5)
        Web.Files("MSFT.xml") = WebServer.Quote(2.5)
        Web.AddTable("Quotes", "RefreshInterval=00:00:01", "NextRequestDelay=10")
        Start("SkipDownload=True")
        ' With SkipDownload the cached 1.5 comes back at Connect with a notification, and no
        ' request reaches the server although it holds 2.5.
        Assert.Equal(1.5, Rtd.Connect(1, "Quotes", "MSFT", "Last"))
        Assert.True(Rtd.Notified())
        Assert.Empty(Web.Requests)
    End Sub

    <Fact>
    Public Sub CacheFileGivesTheValueAtConnectUntilTheDownload()
        WriteCacheFile("Quotes.MSFT.xml", 1.5)
        Web.Files("MSFT.xml") = WebServer.Quote(2.5)
        Web.AddTable("Quotes", "RefreshInterval=00:10:00", "NextRequestDelay=10")
        Start()
        ' Without SkipDownload the cached 1.5 holds only until the download replaces it with 2.5.
        Assert.Equal(1.5, Rtd.Connect(1, "Quotes", "MSFT", "Last"))
        Assert.Equal(2.5, Rtd.WaitFor(1, Function(value) True))
    End Sub

    <Fact>
    Public Sub StaticValuesStopLaterDownloads()
        Web.Files("MSFT.xml") = "<quote><Last>1</Last><rtd_StaticValues>1</rtd_StaticValues></quote>"
        Web.AddTable("Static", "RefreshInterval=00:00:01", "NextRequestDelay=10")
        Start()
        ' The topic starts at 0 and turns 1 from the response; over 2.5 s with a 1 s refresh, only
        ' that first request is made.
        Assert.Equal(0, Rtd.Connect(1, "Static", "MSFT", "rtd_StaticValues"))
        Assert.Equal(1, Rtd.WaitFor(1, Function(value) True))
        Threading.Thread.Sleep(2500)
        Assert.Single(Web.Requests)
    End Sub

    <Fact>
    Public Sub TestDataUrlReadsTheCacheFileInsteadOfTheWeb()
        WriteCacheFile("Offline.MSFT.xml", 1.5)
        ' This DataSource comes after the default one written by AddTable, and the value is read
        ' from the Offline.MSFT.xml cache file.
        Web.AddTable("Offline", "DataSource=test-data", "RefreshInterval=00:00:01", "NextRequestDelay=10")
        Start()
        Assert.Equal(1.5, Rtd.Connect(1, "Offline", "MSFT", "Last"))
        Assert.True(Rtd.Notified())
    End Sub
End Class
