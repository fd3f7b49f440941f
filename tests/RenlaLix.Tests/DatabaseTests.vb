''' <summary>
''' Database tables on the MariaDB server that examples/mariadb.sh starts on 127.0.0.1.
''' </summary>
Public Class DatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' Both Execute and the provider configuration written by Start use this ODBC string;
    ''' RefusedConnectionGivesError100 swaps its port for one where nothing listens.
    ''' </summary>
    Private Const ConnectionString As String = "Driver={MySQL ODBC 8.0 Unicode Driver};Server=127.0.0.1;Port=3306;Database=rtd;Uid=renlalix;Pwd=renlalix"
    ''' <summary>
    ''' Only Start sets this, so it stays Nothing when a test fails before starting the server,
    ''' which Dispose allows for.
    ''' </summary>
    Private Rtd As Rtd

    ''' <summary>
    ''' Runs sql on the test database, with values as its ? parameters.
    ''' </summary>
    Private Shared Sub Execute(ByVal sql As String, ParamArray values As Object())
        Using connection As New Odbc.OdbcConnection(ConnectionString), command As New Odbc.OdbcCommand(sql, connection)
            For Each value In values
                ' ODBC binds parameters by position, so the values fill the ? markers in order,
                ' and the name given here plays no part.
                command.Parameters.AddWithValue("?", value)
            Next
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Lays out the database provider name as DataProviders\name.config, then starts the server.
    ''' </summary>
    Private Sub Start(ByVal name As String, Optional ByVal connection As String = ConnectionString)
        ' The provider file sets the default schema rtd and a one-second refresh interval, and
        ' gets a connection string named after the provider, inserted before the closing tag; the
        ' file is written before the server is created.
        File.WriteAllText(Path.Combine(Rtd.ProviderDirectory, name & ".config"), Rtd.Configuration({"DefaultSchema=rtd", "RefreshInterval=00:00:01"}).Replace(
            "</configuration>", String.Format("<connectionStrings><add name=""{0}"" providerName=""System.Data.Odbc"" connectionString=""{1}"" /></connectionStrings></configuration>", name, connection)))
        Rtd = New Rtd("RefreshTimerInterval=200")
    End Sub

    ''' <summary>
    ''' xUnit disposes each test's instance after that test, so every started server is terminated
    ''' before the next test begins.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Rtd IsNot Nothing Then Rtd.Terminate()
    End Sub

    <Fact>
    Public Sub RowValueArrivesAndFollowsAnUpdate()
        ' IF NOT EXISTS and REPLACE let the test run again on a database that already holds the
        ' table and row.
        Execute("CREATE TABLE IF NOT EXISTS rtd.prices (symbol VARCHAR(10) PRIMARY KEY, last DOUBLE)")
        Execute("REPLACE INTO rtd.prices VALUES (?, ?)", "MSFT", 420.5)
        Start("Db")
        ' The first ConnectData returns Nothing; the value arrives later through UpdateNotify and
        ' RefreshData.
        Assert.Null(Rtd.Connect(1, "Db", "rtd.prices", "MSFT", "last"))
        Assert.Equal(420.5, Rtd.WaitFor(1, Function(value) True))
        Execute("UPDATE rtd.prices SET last = ? WHERE symbol = ?", 421.0, "MSFT")
        Assert.Equal(421.0, Rtd.WaitFor(1, Function(value) True))
    End Sub

    <Fact>
    Public Sub TwoKeysUseTheTwoColumnUniqueIndexInItsColumnOrder()
        Execute("CREATE TABLE IF NOT EXISTS rtd.listings (id INT PRIMARY KEY, market VARCHAR(10), symbol VARCHAR(10), last DOUBLE, UNIQUE KEY symbol_market (symbol, market))")
        Execute("REPLACE INTO rtd.listings VALUES (?, ?, ?, ?), (?, ?, ?, ?)", 1, "XNAS", "MSFT", 420.5, 2, "XETR", "MSFT", 390.0)
        Start("Db")
        ' No schema is given, so DefaultSchema supplies rtd; MSFT and XETR match symbol and market
        ' in the unique index's order, which picks row 2, whose last is 390.0.
        Rtd.Connect(1, "Db", "listings", "MSFT", "XETR", "last")
        Assert.Equal(390.0, Rtd.WaitFor(1, Function(value) True))
        Dim table = RtdManager.Tables("Db.`rtd`.`listings`").DatabaseTable
        Assert.Equal({"id", "market", "symbol", "last"}, table.Columns.OrderBy(Function(c) c.OrdinalPosition).Select(Function(c) c.Name))
        Assert.Equal({DbType.Int32, DbType.String, DbType.String, DbType.Double}, table.Columns.Select(Function(c) c.DbType).ToArray())
        Assert.Equal({"id"}, table.IndexByNames("PRIMARY").Columns.Select(Function(c) c.Name))
        ' The index keeps its own column order, symbol before market, though market comes first in
        ' the table.
        Assert.Equal({"symbol", "market"}, table.IndexByNames("symbol_market").Columns.Select(Function(c) c.Name))
    End Sub

    <Fact>
    Public Sub MissingTableGivesError110()
        Start("Db")
        Assert.Equal(-110, Rtd.WaitForError(1, "Db", "rtd.nosuchtable", "MSFT", "rtd_LastError"))
        Assert.Equal("The table does not exist in a database", Rtd.Connect(2, "Db", "rtd.nosuchtable", "MSFT", "rtd_LastMessage"))
    End Sub

    <Fact>
    Public Sub RefusedConnectionGivesError100()
        Start("Closed", ConnectionString.Replace("Port=3306", "Port=" & Rtd.FreePort()))
        Assert.Equal(-100, Rtd.WaitForError(1, "Closed", "rtd.prices", "MSFT", "rtd_LastError"))
        Assert.StartsWith("Connection opening Exception", CStr(Rtd.Connect(2, "Closed", "rtd.prices", "MSFT", "rtd_LastMessage")))
    End Sub

    <Fact>
    Public Sub EighthTableIsNotLicensedWhileSevenHoldRows()
        ' Eight tables are created, but only seven are connected, because PCode refuses every
        ' code.
        For n = 1 To 8
            Execute(String.Format("CREATE TABLE IF NOT EXISTS rtd.licensed{0} (symbol VARCHAR(10) PRIMARY KEY, last DOUBLE)", n))
        Next
        Start("Db")
        For n = 1 To 7
            Rtd.Connect(n, "Db", "licensed" & n, "MSFT", "last")
        Next
        ' Topic ids 17 and 18 are new, so these calls only read each table's last message: empty
        ' for the seventh table, a licence refusal for the eighth.
        Assert.Equal("", Rtd.Connect(17, "Db", "licensed7", "MSFT", "rtd_LastMessage"))
        Assert.Equal("Table is not licensed", Rtd.Connect(18, "Db", "licensed8", "MSFT", "rtd_LastMessage"))
    End Sub
End Class
