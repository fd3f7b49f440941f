''' <summary>
''' Calls shared helpers of RenlaLix directly, with no server or database, and asserts their results
''' for chosen edge inputs. The cases cover server detection, name parsing, value conversion, OAuth
''' encoding, trade dates and tick comparison. Each InlineData row is one case fed to a theory.
''' </summary>
Public Class RuleTests
    <Theory>
    <InlineData("System.Data.OleDb", "Provider=SQLOLEDB.1;Data Source=srv", "SqlServer")>
    <InlineData(Nothing, "Provider=OraOLEDB.Oracle;Data Source=orcl", "Oracle")>
    <InlineData("System.Data.OleDb", "Data Source=srv", "Unknown")>
    <InlineData("System.Data.OleDb", Nothing, "Unknown")>
    <InlineData("System.Data.Odbc", Nothing, "Unknown")>
    <InlineData("System.Data.Odbc", "Driver={MySQL ODBC 8.0 Unicode Driver};Server=127.0.0.1", "MySql")>
    <InlineData(Nothing, "Driver={SQL Server};Server=srv", "SqlServer")>
    <InlineData("System.Data.SqlClient", "Data Source=srv", "SqlServer")>
    <InlineData("NuoDb.Data.Client", "Server=srv", "NuoDB")>
    <InlineData("Some.Other.Client", "Server=srv", "Unknown")>
    <InlineData(Nothing, "Data Source=srv", "NotInitialized")>
    <InlineData(Nothing, Nothing, "NotInitialized")>
    Public Sub GetServerTypeReadsProviderAndConnectionString(providerName As String, connectionString As String, expected As String)
        ' A known provider name, or a known marker in the connection string, decides the type.
        ' With no provider name and no such marker, the result is NotInitialized; an unknown
        ' provider name gives Unknown.
        Assert.Equal(expected, DbServerFinder.GetServerType(providerName, connectionString).ToString())
    End Sub

    <Theory>
    <InlineData("dbo.Quotes", "dbo", "Quotes")>
    <InlineData("Quotes", Nothing, "Quotes")>
    <InlineData("[my db].[dbo].[Quo.tes]", "dbo", "Quo.tes")>
    <InlineData("`rtd`.`quotes`", "rtd", "quotes")>
    <InlineData("""rtd"".""quotes""", "rtd", "quotes")>
    Public Sub ParseQueryObjectSplitsSchemaAndName(queryObject As String, schema As String, name As String)
        Dim parsedSchema As String = Nothing
        Dim parsedName As String = Nothing
        ' Brackets, backticks and double quotes are removed, and a dot inside brackets stays part
        ' of the name. With three parts, the middle one is the schema; with one part, the schema
        ' stays Nothing.
        DbNameHelper.ParseQueryObject(queryObject, parsedSchema, parsedName)
        Assert.Equal(schema, parsedSchema)
        Assert.Equal(name, parsedName)
    End Sub

    <Fact>
    Public Sub ExcelValueToDbValueConvertsByColumnType()
        ' Percent text is divided by 100, so 12.5 % gives 0.125; text that is not a number, or is
        ' blank, becomes DBNull.
        Assert.Equal(0.125, dbValue.ExcelValueToDbValue("12.5 %", DbType.Double))
        Assert.Equal(3.7, dbValue.ExcelValueToDbValue("3.7", DbType.Int32))
        Assert.Equal(DBNull.Value, dbValue.ExcelValueToDbValue("abc", DbType.Decimal))
        Assert.Equal(DBNull.Value, dbValue.ExcelValueToDbValue("  ", DbType.String))
        Assert.Equal(New Date(2024, 1, 31), dbValue.ExcelValueToDbValue("2024-01-31", DbType.Date))
        Assert.Equal(New Date(2024, 1, 31), dbValue.ExcelValueToDbValue("20240131", DbType.Date))
        ' A number for a DateTime column is read as an OLE Automation date: 45322 is 2024-01-31,
        ' and .5 adds noon.
        Assert.Equal(Date.FromOADate(45322.5), dbValue.ExcelValueToDbValue("45322.5", DbType.DateTime))
        Assert.Equal(New TimeSpan(10, 30, 0), dbValue.ExcelValueToDbValue("10:30:00", DbType.Time))
        Assert.Equal("MSFT", dbValue.ExcelValueToDbValue("MSFT", DbType.String))
    End Sub

    <Fact>
    Public Sub SignatureBaseEncodesUtf8AndSortsParametersInByteOrder()
        ' é becomes its UTF-8 bytes C3 A9, and a space becomes %20, not +.
        Assert.Equal("%C3%A9%20", OAuthBase.UrlEncode(ChrW(&HE9) & " "))
        Dim normalizedUrl As String = Nothing
        Dim normalizedParameters As String = Nothing
        Dim parameters = {New KeyValuePair(Of String, String)("a", "1"), New KeyValuePair(Of String, String)("B", "2")}
        OAuthBase.GenerateSignature(New Uri("http://127.0.0.1/q"), "GET", "secret", Nothing, parameters, normalizedUrl, normalizedParameters)
        ' Parameters sort by byte value, so uppercase B (0x42) comes before lowercase a (0x61).
        Assert.Equal("B=2&a=1", normalizedParameters)
    End Sub

    <Theory>
    <InlineData("2026-12-14", "2026-12-11")>
    <InlineData("2026-12-13", "2026-12-11")>
    <InlineData("2026-12-12", "2026-12-11")>
    <InlineData("2026-12-16", "2026-12-15")>
    Public Sub LastTradeDateStepsOverWeekends(day As String, expected As String)
        ' Monday 2026-12-14, Sunday and Saturday all give Friday the 11th, and Wednesday the 16th
        ' gives Tuesday, so the result is the last weekday before the given day.
        Assert.Equal(Date.Parse(expected), RtdServer.GetLastTradeDate(Date.Parse(day)))
    End Sub

    <Fact>
    Public Sub TickCompareGivesDirectionOfSameTypedNumbers()
        Assert.Equal(1, RtdTopicTick.Compare(2.5, 1.5))
        Assert.Equal(-1, RtdTopicTick.Compare(1, 2))
        Assert.Equal(0, RtdTopicTick.Compare(2L, 2L))
        ' Only numbers of the same type compare: Integer 3 against Long 2 gives 0, as do Nothing,
        ' NaN and strings.
        Assert.Equal(0, RtdTopicTick.Compare(3, 2L))
        Assert.Equal(0, RtdTopicTick.Compare(Nothing, 2.0))
        Assert.Equal(0, RtdTopicTick.Compare(Double.NaN, 2.0))
        Assert.Equal(0, RtdTopicTick.Compare("b", "a"))
    End Sub
End Class
