Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Reflection
Imports System.Globalization

#If ODBC Then
Imports System.Data.Odbc
#End If

''' <summary>
''' Holds a single dbDatabase, built from the first table loaded. Later tables reuse it,
''' whatever their own provider or connection string.
''' </summary>
Friend Class DbDataManager
    Inherits DataManager

    Private Database As dbDatabase
    Private IsConnectionOK As Boolean = True

    Friend Sub New(ByVal UpdateExcel As UpdateExcelDelegate)
        MyBase.New(UpdateExcel)
    End Sub

    ''' <summary>
    ''' Reads the server's field metadata once. Result columns 0 and 1 form the qualified table
    ''' name, 2 is the ordinal position, 3 the column name, 4 the data type and 6 the index
    ''' name.
    ''' </summary>
    Friend Shared Function LoadDatabase(ByVal database As dbDatabase) As Boolean
        Dim command As String = database.ServerInfo.Queries.GetFields
        ' With no metadata query for this server type, the load fails.
        If String.IsNullOrEmpty(command) Then Return False

        If Not database.Connect.ExecuteReader(command,
                                           False,
                                           AddressOf LoadDatabase,
                                           database) Then
            Return False
        End If

        ' Add extra names for some tables
        AddUserTableNames(database)

        Return True
    End Function

    Private Shared Sub LoadDatabase(Of T)(ByVal reader As IDataReader, ByRef context As T)
        ' The generic context is converted through Object because T is not constrained.
        Dim database As dbDatabase = CType(CType(context, Object), dbDatabase)
        Dim tableName As String
        Dim columnName As String
        Dim indexName As String

        Dim table As dbTable
        Dim column As dbColumn
        Dim index As dbIndex

        While reader.Read

            tableName = database.ServerInfo.QualifiedName(
                DataReaderHelper.GetString(reader, 0),
                DataReaderHelper.GetString(reader, 1))
            columnName = DataReaderHelper.GetString(reader, 3)
            indexName = DataReaderHelper.GetString(reader, 6)

            table = Nothing
            column = Nothing
            index = Nothing

            ' Tables, columns and indexes are created the first time they are seen, so
            ' metadata rows may arrive in any order.
            If Not database.TableByNames.TryGetValue(tableName, table) Then
                table = New dbTable(database, tableName)
                database.TableByNames.Add(tableName, table)
            End If
            If Not table.ColumnByNames.TryGetValue(columnName, column) Then
                column = New dbColumn(table, columnName)
                table.ColumnByNames.Add(columnName, column)
            End If

            ' A row with an empty index name defines a column; any other row adds that column
            ' to the named index.
            If String.IsNullOrEmpty(indexName) Then
                column.OrdinalPosition = DataReaderHelper.GetInteger(reader, 2)
                column.DataType = DataReaderHelper.GetString(reader, 4)
                ' A column row that appears twice is added to Columns twice.
                table.Columns.Add(column)
            Else
                If Not table.IndexByNames.TryGetValue(indexName, index) Then
                    index = New dbIndex(table, indexName)
                    table.IndexByNames.Add(indexName, index)
                End If
                ' Index columns keep the reader's row order. Parameter i and key i are matched
                ' by this order.
                index.Columns.Add(column)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Adds an alias without underscores, so "ORDER_LINES" is also found as "ORDERLINES". An
    ''' existing name keeps its entry on a conflict. Keys are copied to an array because the
    ''' dictionary is changed inside the loop.
    ''' </summary>
    Private Shared Sub AddUserTableNames(ByVal database As dbDatabase)
        ' Remove underscores in table names, this allows some
        ' underscores to be used in Excel names
        Dim name As String
        Dim shortName As String

        For Each name In database.TableByNames.Keys.ToArray
            shortName = name.Replace("_", "")
            If Not String.Equals(name, shortName, StringComparison.Ordinal) Then
                If Not database.TableByNames.ContainsKey(shortName) Then
                    database.TableByNames(shortName) = database.TableByNames(name)
                End If
            End If
        Next

    End Sub

    Private Shared Sub AddUserColumnNames(ByVal table As dbTable)
        ' Runs once per table.
        If table.UserColumnsAdded Then Exit Sub

        ' Remove underscores in column names, this allows some
        ' underscores to be used in Excel names
        Dim name As String
        Dim shortName As String

        For Each name In table.ColumnByNames.Keys.ToArray
            shortName = name.Replace("_", "")
            If Not String.Equals(name, shortName, StringComparison.Ordinal) Then
                If Not table.ColumnByNames.ContainsKey(shortName) Then
                    table.ColumnByNames(shortName) = table.ColumnByNames(name)
                End If
            End If
        Next

        table.UserColumnsAdded = True
    End Sub

    ' Get cached data for a topic
    Friend Overrides Sub LoadFromCache(ByVal row As RtdRow)
    End Sub

    ' Load the data for a whole table
    Friend Overrides Sub DoLoad(ByVal table As RtdTable)

        ' If the first metadata load fails, IsConnectionOK stays False for the life of this
        ' manager. Every later table then fails with -100 and the same message, with no retry.
        If Database Is Nothing Then
            Database = New dbDatabase(table.ProviderName, table.ConnectionString, table.DefaultSchema)

            If Not LoadDatabase(Database) Then
                IsConnectionOK = False
                table.LastError = -100
                table.LastMessage = Database.Connect.LastMessage
                Exit Sub
            End If
        Else
            If Not IsConnectionOK Then
                table.LastError = -100
                table.LastMessage = Database.Connect.LastMessage
                Exit Sub
            End If
        End If

        ' The matching database table is cached on the RtdTable, so the lookup and the column
        ' aliasing happen once.
        Dim dbTable As dbTable = table.DatabaseTable
        If dbTable Is Nothing Then
            dbTable = Database.FindDatabaseTable(table.DatabaseTableName)
            If dbTable Is Nothing Then
                table.LastError = -110
                table.LastMessage = "The table does not exist in a database"
                Exit Sub
            End If
            table.DatabaseTable = dbTable
            AddUserColumnNames(dbTable)
        End If

        ' ExecuteCommand supplies the command and calls DoLoadCommand with the table as
        ' context.
        If Not Database.Connect.ExecuteCommand(Nothing,
                                               False,
                                               AddressOf DoLoadCommand,
                                               table) Then
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' currentIndex is shared by all rows of this call, so the SQL and parameters are rebuilt
    ''' only when a row needs a different index.
    ''' </summary>
    Private Sub DoLoadCommand(Of T)(ByVal command As System.Data.Common.DbCommand, ByRef context As T)
        Dim table As RtdTable = CType(CType(context, Object), RtdTable)
        Dim rows As RtdRow() = table.GetRows()

        ' Get the (possibly new) unique constraint to be used
        ' The unique constraint is obtained starting from first row
        ' This procedure will be called when some rows may be moved from an
        ' index to another, but as a rule we decide not to check for this
        ' case here, it will be checked later
        Dim currentIndex As dbIndex = Nothing

        ' Load the data for all rows
        LoadRows(table, rows, command, currentIndex)

        ' Add also all rows added while loading (usually appends)
        rows = table.GetNewRows()
        ' Repeats until GetNewRows returns none, so rows appended during a pass are loaded in
        ' the same task.
        While rows.Length > 0
            LoadRows(table, rows, command, currentIndex)
            rows = table.GetNewRows()
        End While

    End Sub

    Friend Sub LoadRows(
        ByVal table As RtdTable,
        ByVal rows As RtdRow(),
        ByVal command As System.Data.Common.DbCommand,
        ByRef currentIndex As dbIndex)

        For Each row As RtdRow In rows
            If row.LastError <> 0 Then Continue For
            ' Skips rows with an error, rows refreshed within RefreshInterval, and rows that
            ' no topic uses.
            If Now.Subtract(row.LastUpdate) <= table.RefreshInterval Then Continue For
            If row.TopicCount < 1 Then Continue For
            LoadRow(row, command, currentIndex)
        Next

    End Sub

    Friend Sub LoadRow(ByVal row As RtdRow, ByVal command As System.Data.Common.DbCommand, ByRef currentIndex As dbIndex)
        PrepareSelect(row, command, currentIndex)

        ' Read data from the reader, which should have just one 
        ' record with multiple columns
        Dim reader As System.Data.IDataReader = Nothing
        Try
            Try
                reader = command.ExecuteReader()
            Catch ex As System.Exception
                ' The row records the failure, and the exception is rethrown out of LoadRow.
                row.LastError = -2
                row.LastMessage = ex.Message
                Throw
            End Try

            ' Clear error if last executution was unsuccessful
            If row.LastError <> 0 Then
                ' If last read failed, reset it
                row.LastError = 0
                ' The error is cleared only after the command executes.
                row.LastMessage = Nothing
            End If

            ' Read a row if available
            If reader.Read Then
                ' Create a dictionary with all read columns, map in a
                ' case unsensitive way from names to values
                Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

                ' Get the current time before reading values
                Dim eventTime As DateTime = Now

                ' Get the metadata from the reader, to know column names
                ' The first column is sometimes missing (ODP)
                Dim metaData = reader.GetSchemaTable.Rows
                Dim start As Integer = 0
                ' When the first schema field is not a string, the column names are read from
                ' schema column 1 instead of 0.
                If metaData.Count > 0 AndAlso Not TypeOf (metaData(0).Item(0)) Is String Then start = 1
                ' Read all values
                For i As Integer = 0 To reader.FieldCount - 1
                    ' DBNull is stored as Nothing. Names are compared ignoring case, so a
                    ' later column with the same name overwrites an earlier one.
                    values(CStr(metaData(i).Item(start))) = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
                Next i

                ' Set the values to the row
                row.Update(values, eventTime)

                ' Update Excel and reset flags for next time
                UpdateExcel.Invoke()
                ' Only the first record is read; any further records are ignored.
                Exit Sub
            End If

            ' If the procedure did not exit, log that no row was
            ' returned by the SELECT (not performed if tracing
            ' of downloads is not enabled)
            If RtdConfiguration.TraceDownload Then
                RtdTrace.WriteLine("No rows for " & dbConnect.GetLogCommandText(command))
            End If

        Finally
            If reader IsNot Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                End If
                reader.Dispose()
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Builds the SELECT for the row's index when the index differs from currentIndex, then
    ''' binds the row's keys as parameters.
    ''' </summary>
    Public Sub PrepareSelect(
ByVal row As RtdRow,
ByVal command As System.Data.Common.DbCommand,
ByRef currentIndex As dbIndex)

        ' Check if the server is Oracle, so DateTime keys are manipulated differently
        Dim serverIsOracle As Boolean = (Database.ServerInfo.ServerType = DbServerType.Oracle)

        ' Get the qualifed name of the table to download
        Dim table As RtdTable = row.Table

        ' Find the index to use for this row
        ' Once set at row level, do not check anymore
        If row.DatabaseIndex Is Nothing Then

            ' If there is a unique index with same column count as the number
            ' of keys presented, use it
            For Each dbIndex As dbIndex In table.DatabaseTable.IndexByNames.Values
                ' Takes the first index whose column count equals the key count, in dictionary
                ' order. Column names are not compared.
                If dbIndex.Columns.Count = row.Keys.Count Then
                    row.DatabaseIndex = dbIndex
                    Exit For
                End If
            Next

            ' If none found, use the first index
            If row.DatabaseIndex Is Nothing Then
                ' Falls back to the first index in dictionary order.
                row.DatabaseIndex = table.DatabaseTable.IndexByNames(
                    table.DatabaseTable.IndexByNames.Keys(0))
            End If

            ' Do not check index changes, an exception will be returned by SQL

        End If

        ' Check if the unique index changed, because it will require a 
        ' redefinition of parameters and of the SQL text
        If Not Object.Equals(row.DatabaseIndex, currentIndex) Then
            ' Prepare SQL statement and parameters
            currentIndex = row.DatabaseIndex
            ' FieldsSql and WhereSql are cached and built only when empty, so only the
            ' parameters are recreated here.
            PrepareTableFieldsSql(table)
            PrepareIndexWhereSql(row.DatabaseIndex)
            PrepareIndexCommand(row.DatabaseIndex, command)
            command.CommandText = String.Format(CultureInfo.InvariantCulture,
                                                "SELECT {0} FROM {1} WHERE {2}",
                                                table.FieldsSql,
                                                table.DatabaseTable.Name,
                                                row.DatabaseIndex.WhereSql)
        End If

        ' Bind parameters to row keys
        Dim i As Integer
        ' Parameter i is bound to key i, so row.DatabaseKeys must follow the index column
        ' order and count.
        For i = 0 To row.Keys.Count - 1
            If serverIsOracle Then
                ' Bind parameters to keys, special code for Oracle that
                ' manipulates dates as strings because of synonymous names 
                ' and because Oracle date type is a DataTime by default
                Select Case row.DatabaseIndex.Columns(i).DbType
                    Case DbType.Date
                        command.Parameters(i).DbType = DbType.String
                        ' Eight-digit date text, matched by the 'YYYYMMDD' mask in
                        ' PrepareIndexWhereSql.
                        command.Parameters(i).Value = CDate(row.DatabaseKeys(i)).ToString("yyyyMMdd", CultureInfo.InvariantCulture)

                    Case DbType.DateTime, DbType.DateTime2
                        command.Parameters(i).DbType = DbType.String
                        ' The escaped colons stay literal whatever the culture's time
                        ' separator, matching 'YYYYMMDD HH24:MI:SS'.
                        command.Parameters(i).Value = CDate(row.DatabaseKeys(i)).ToString("yyyyMMdd HH\:mm\:ss", CultureInfo.InvariantCulture)

                    Case Else
                        command.Parameters(i).Value = row.DatabaseKeys(i)
                End Select

            Else
                ' Bind parameters to keys, generic code
                command.Parameters(i).Value = row.DatabaseKeys(i)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds the comma-separated select list once per table. Columns missing from the database
    ''' are marked NotExists and left out from then on. Values are read back by name, so the
    ''' column order does not matter.
    ''' </summary>
    Private Sub PrepareTableFieldsSql(
        ByVal table As RtdTable)

        If Not String.IsNullOrEmpty(table.FieldsSql) Then Exit Sub

        Dim fieldsSql As New Text.StringBuilder
        Dim columnNameFormat As String = Database.ServerInfo.ObjectNameFormat

        For Each column As RtdColumn In table.Columns.Values.ToArray
            If column.NotExists Then Continue For

            ' Associate server column with this topic
            If column.DatabaseColumn Is Nothing Then
                Dim dbColumn As dbColumn = Nothing
                If Not table.DatabaseTable.ColumnByNames.TryGetValue(column.Name, dbColumn) Then
                    ' Column name does not exist
                    column.NotExists = True
                    Continue For
                End If
                column.DatabaseColumn = dbColumn
            End If

            If fieldsSql.Length > 0 Then fieldsSql.Append(",")
            fieldsSql.AppendFormat(CultureInfo.InvariantCulture,
                                   columnNameFormat,
                                   column.DatabaseColumn.Name)
        Next

        ' An empty list is rebuilt on the next call, since the cache test is on emptiness.
        table.FieldsSql = fieldsSql.ToString
    End Sub

    ''' <summary>
    ''' Builds "name= parameter" for each index column, joined by AND. Parameter i is numbered
    ''' from 0 in the same order as the parameters PrepareIndexCommand creates.
    ''' </summary>
    Private Sub PrepareIndexWhereSql(
        ByVal index As dbIndex)

        If Not String.IsNullOrEmpty(index.WhereSql) Then Exit Sub

        Dim columnNameFormat As String = Database.ServerInfo.ObjectNameFormat
        ' Get prefix parameter format used for keys (e.g. "?")
        Dim uniqueParameterFormat As String = Database.Connect.ParameterNameFormat
        Dim serverIsOracle As Boolean = (Database.ServerInfo.ServerType = DbServerType.Oracle)

        Dim whereSql As New Text.StringBuilder

        For i As Integer = 0 To index.Columns.Count - 1
            Dim column As dbColumn = index.Columns(i)
            If whereSql.Length > 0 Then whereSql.Append(" AND ")
            whereSql.AppendFormat(CultureInfo.InvariantCulture,
                                    columnNameFormat,
                                    column.Name)
            whereSql.Append("= ")
            ' Oracle date keys are bound as strings in PrepareSelect, so they are converted
            ' back with TO_DATE here. The two masks must change together.
            If serverIsOracle Then
                Select Case column.DbType
                    Case DbType.Date
                        whereSql.Append(String.Format(CultureInfo.InvariantCulture,
                                                      "TO_DATE(" & uniqueParameterFormat & ", 'YYYYMMDD')",
                                                      i))

                    Case DbType.DateTime, DbType.DateTime2
                        whereSql.Append(String.Format(CultureInfo.InvariantCulture,
                                                      "TO_DATE(" & uniqueParameterFormat & ", 'YYYYMMDD HH24:MI:SS')",
                                                      i))
                    Case Else
                        whereSql.Append(String.Format(CultureInfo.InvariantCulture,
                                                      uniqueParameterFormat,
                                                      i))
                End Select
            Else
                whereSql.Append(String.Format(CultureInfo.InvariantCulture,
                                              uniqueParameterFormat,
                                              i))
            End If
        Next

        index.WhereSql = whereSql.ToString

    End Sub

    Private Sub PrepareIndexCommand(
        ByVal index As dbIndex,
        ByVal command As System.Data.Common.DbCommand)

        ' Create the parameters in the command
        command.Parameters.Clear()
        For i As Integer = 0 To index.Columns.Count - 1
            Dim column As dbColumn = index.Columns(i)
            Dim parameter As System.Data.Common.DbParameter = command.CreateParameter()
            parameter.Direction = ParameterDirection.Input
            parameter.ParameterName = String.Format(CultureInfo.InvariantCulture,
                                                    "@P{0}",
                                                    i)
            parameter.DbType = column.DbType
#If Not NoDatabase Then
            ' Reads the DbType back; if the provider altered it on assignment, SqlClient Time
            ' is set through SqlDbType instead.
            If parameter.DbType <> column.DbType Then
                ' Fix some buggy types returned by SQL server data reader
                If column.DbType = DbType.Time AndAlso TypeOf command Is SqlClient.SqlCommand Then
                    CType(parameter, SqlClient.SqlParameter).SqlDbType = SqlDbType.Time
                End If
            End If
#End If
            command.Parameters.Add(parameter)
        Next
    End Sub


End Class
