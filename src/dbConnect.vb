Imports System.Data.Common
Imports System.Globalization
Imports System.Text

''' <summary>
''' روال ارتباط با سرور بانک اطلاعاتی
''' </summary>
''' <remarks></remarks>
<Diagnostics.DebuggerDisplay("ProviderName: {ProviderName} ConnectionString: {ConnectionString}")>
Public Class dbConnect
    ''' <summary>
    ''' Created on the first Execute call and kept for later calls. It is opened and closed
    ''' around each call, and set back to Nothing when opening fails so that the next call
    ''' builds a new one.
    ''' </summary>
    Private Connection As DbConnection

    ''' <summary>
    ''' Gets or sets the Name of the Provider for ADO.NET data provider.
    ''' </summary>
    ''' <value>ADO.NET data provider.</value>
    ''' <returns>
    '''   The ADO.NET data provider.
    ''' </returns>
    Public Property ProviderName As String
        Get
            Return _ProviderName
        End Get
        Set(value As String)
            _ProviderName = value
            ' Every assignment resets the flag, so a value set on IsCommandTimeoutSupported
            ' before ProviderName is overwritten. Only provider names starting with
            ' System.Data.SqlServerCe turn it off.
            Me.IsCommandTimeoutSupported = True
            If value IsNot Nothing AndAlso value.StartsWith("System.Data.SqlServerCe", StringComparison.OrdinalIgnoreCase) Then
                Me.IsCommandTimeoutSupported = False
            End If
        End Set
    End Property
    Private _ProviderName As String

    ''' <summary>
    ''' Gets or sets the connection string to connect to SQL server.
    ''' This string is used to instantiate a <see cref="DbConnection">DbConnection</see> object.
    ''' </summary>
    ''' <value>The connection string.</value>
    ''' <returns>
    ''' The connection string to connect to SQL server.
    ''' </returns>
    Public Property ConnectionString As String
        Get
            Return _ConnectionString
        End Get
        Set(value As String)
            _ConnectionString = value
        End Set
    End Property
    Private _ConnectionString As String

    Public Property LastMessage As String
        Get
            Return _LastMessage
        End Get
        Set(value As String)
            _LastMessage = value
        End Set
    End Property
    Private _LastMessage As String

    ''' <summary>
    ''' The default value is -1; this value can be increased if connection to a heavily loaded SQL server fails.
    ''' </summary>
    ''' <value>The connection timeout in seconds.</value>
    ''' <returns>
    ''' This value is used to specify the connection timeout property of the data connections.
    ''' </returns>
    Public Shared Property ConnectionTimeout As Integer = -1
    ''' <summary>
    ''' The default value is -1; this value can be increased if command execution fails due to loaded SQL server.
    ''' </summary>
    ''' <value>The command timeout in seconds.</value>
    ''' <returns>
    ''' This value is used to specify the command timeout property of the data commands.
    ''' If the IsCommandTimeoutSupported is False then the value of the CommandTimeout would be ignored.
    ''' </returns>
    Public Shared Property CommandTimeout As Integer = -1

    ''' <summary>
    ''' Recomputed whenever ProviderName is set. When False, the shared CommandTimeout is not
    ''' applied to commands.
    ''' </summary>
    Public Property IsCommandTimeoutSupported As Boolean

    Public Sub New(providerName As String, connectionString As String)
        Me.ProviderName = providerName
        Me.ConnectionString = connectionString
    End Sub


    ''' <summary>
    ''' DbException and ArgumentException are recorded in LastMessage and give Nothing. Any
    ''' other exception is recorded and rethrown.
    ''' </summary>
    Private Function GetFactory(providerName As String) As DbProviderFactory
        Try
            Return DbProviderFactories.GetFactory(providerName)
        Catch ex As DbException
            Me.LastMessage = String.Format(CultureInfo.InvariantCulture, "GetFactory Exception: {0}", ex.Message)
        Catch ex As ArgumentException
            Me.LastMessage = String.Format(CultureInfo.InvariantCulture, "GetFactory Exception: {0}", ex.Message)
        Catch ex As Exception
            Me.LastMessage = String.Format(CultureInfo.InvariantCulture, "GetFactory Exception: {0}", ex.Message)
            Throw
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' If the target connection string contain pattern of %variable name% then
    ''' it would be expanded using the value of the environment variable.
    ''' </summary>
    ''' <param name="connectionString">The String to connect to database.</param>
    ''' <returns>The connection string with expanded values for the variables.</returns>
    Public Shared Function ExpandConnectionString(connectionString As String) As String
        If String.IsNullOrEmpty(connectionString) Then Return connectionString
        ' Only the first %name% pair is expanded, and any later pair stays as written.
        Dim index1 As Integer = connectionString.IndexOf("%"c)
        If index1 < 0 Then Return connectionString
        Dim index2 As Integer = connectionString.IndexOf("%"c, index1 + 1)
        If index2 < 0 Then Return connectionString
        ' For "Data Source=%DBHOST%" the percent signs are at 12 and 19. The name is therefore
        ' the 6 characters DBHOST, and Remove(12, 8) drops the whole 8-character token before
        ' the value is inserted.
        Dim name As String = connectionString.Substring(index1 + 1, (index2 - index1) - 1)
        Dim value As String = Environment.GetEnvironmentVariable(name)
        ' An unset or empty variable leaves the string untouched, percent signs included.
        If String.IsNullOrEmpty(value) Then Return connectionString
        Return connectionString.Remove(index1, index2 - index1 + 1).Insert(index1, value)
    End Function

    ''' <summary>
    ''' If the connection timeout is assigned a value, it would be applied
    ''' </summary>
    ''' <param name="providerName">Name of the Provider for the database connection.</param>
    ''' <param name="connectionString">The String to connect to database.</param>
    ''' <returns></returns>
    Private Function CreateDbConnectionByFactory(providerName As String, connectionString As String) As DbConnection
        ' Nothing here means GetFactory has already set LastMessage.
        Dim dbFactory As DbProviderFactory = GetFactory(providerName)
        If dbFactory Is Nothing Then Return Nothing
        Dim conn As DbConnection = Nothing
        Try
            conn = dbFactory.CreateConnection()
            If conn Is Nothing Then
                Me.LastMessage = "CreateConnection Connection is Nothing"
                Return conn
            End If
            ' A missing connection string still yields a connection, with no string assigned
            ' and LastMessage set.
            If connectionString Is Nothing Then
                Me.LastMessage = "CreateConnection ConnectionString is Nothing"
                Return conn
            End If
            ' Environment variables are expanded before the timeout is added, and the expanded
            ' string is also the fallback used below.
            connectionString = dbConnect.ExpandConnectionString(connectionString)
            Dim cnString As String = connectionString
            ' The shared ConnectionTimeout is applied only above -1. ODBC takes it through the
            ' connection property. OLE DB provider names containing Oracle get Connect
            ' Timeout= appended, SQL Server Compact gets nothing, and all others get
            ' Connection Timeout=.
            If dbConnect.ConnectionTimeout > -1 Then
                Dim timeoutKeyword As String = Nothing
                If TypeOf conn Is Odbc.OdbcConnection Then
                    DirectCast(conn, Odbc.OdbcConnection).ConnectionTimeout = dbConnect.ConnectionTimeout
                ElseIf TypeOf conn Is OleDb.OleDbConnection Then
                    If providerName.IndexOf("Oracle", StringComparison.OrdinalIgnoreCase) > 0 Then
                        timeoutKeyword = "Connect Timeout="
                    Else
                        timeoutKeyword = "Connection Timeout="
                    End If
                ElseIf providerName.StartsWith("System.Data.SqlServerCe", StringComparison.OrdinalIgnoreCase) Then
                    'not supported
                Else
                    timeoutKeyword = "Connection Timeout="
                End If
                If timeoutKeyword IsNot Nothing Then
                    ' A keyword already in the string wins over the shared value. With a
                    ' timeout of 30, "Data Source=x" becomes "Data Source=x;Connection
                    ' Timeout=30".
                    If cnString.IndexOf(timeoutKeyword, StringComparison.OrdinalIgnoreCase) < 0 Then
                        cnString = String.Format(CultureInfo.InvariantCulture, "{0};{1}{2}", cnString, timeoutKeyword, dbConnect.ConnectionTimeout)
                    End If
                End If
            End If
            ' If the provider rejects the string with the added keyword, the error is dropped
            ' and the expanded string without it is assigned instead.
            Try
                conn.ConnectionString = cnString
                Return conn
            Catch ex As DbException
            Catch ex As ArgumentException
            End Try
            conn.ConnectionString = connectionString
            Return conn
        Catch ex As DbException
            Me.LastMessage = String.Format(CultureInfo.InvariantCulture, "CreateDbConnectionByFactory Exception: {0}", ex.Message)
        Catch ex As ArgumentException
            Me.LastMessage = String.Format(CultureInfo.InvariantCulture, "CreateDbConnectionByFactory Exception: {0}", ex.Message)
        Catch ex As Exception
            Me.LastMessage = String.Format(CultureInfo.InvariantCulture, "CreateDbConnectionByFactory Exception: {0}", ex.Message)
            Throw
        End Try
        ' Reached only after a DbException or ArgumentException was recorded. The half-built
        ' connection is disposed and Nothing is returned.
        If conn IsNot Nothing Then
            conn.Dispose()
            conn = Nothing
        End If
        Return Nothing
    End Function

    'ارسال دستور مدیریتی
    Friend Function ExecuteNonQuery(commandText As String, useTransaction As Boolean) As Boolean
        ' Empty text returns False without touching LastMessage.
        If String.IsNullOrEmpty(commandText) Then Return False
        Dim processor As DbCommandProcessor(Of Object) = Nothing
        Dim context As Object = Nothing
        Return Me.Execute(Of Object)(processor, context, commandText, useTransaction, Nothing)
    End Function

    'دریافت اطلاعات 
    Friend Function ExecuteReader(Of T)(commandText As String, useTransaction As Boolean, processor As DbDataReaderProcessor(Of T), ByRef context As T) As Boolean
        If String.IsNullOrEmpty(commandText) Then Return False
        If processor Is Nothing Then Return False
        Return Me.Execute(Of T)(Nothing, context, commandText, useTransaction, processor)
    End Function

    'اجرای دستور شی
    Friend Function ExecuteCommand(Of T)(commandText As String, useTransaction As Boolean, processor As DbCommandProcessor(Of T), ByRef context As T) As Boolean
        ' The processor receives a command that already has its connection, timeout and
        ' transaction but no text. It must set CommandText and run the command itself.
        If processor Is Nothing Then Return False
        Return Me.Execute(Of T)(processor, context, commandText, useTransaction, Nothing)
    End Function

    'اجرای را انجام می دهد
    Private Function Execute(Of T)(processor As DbCommandProcessor(Of T), ByRef context As T, commandText As String, useTransaction As Boolean, dataReaderProcessor As DbDataReaderProcessor(Of T)) As Boolean
        ' Cleared so that the message only reports this call. The command processor is used
        ' when given, otherwise the reader processor, otherwise the text runs as a non-query.
        ' Any failure returns False with LastMessage set.
        Me.LastMessage = Nothing

        Dim command As DbCommand = Nothing
        Dim result As Boolean
        Try
            Try
                If Me.Connection Is Nothing Then
                    Me.Connection = Me.CreateDbConnectionByFactory(Me.ProviderName, Me.ConnectionString)
                End If
                If Me.Connection Is Nothing Then
                    Return False
                End If
                command = Me.Connection.CreateCommand()
                command.Connection = Me.Connection

                'باز کردن اتصال
                Try
                    ' Only a closed connection is opened. On failure the field is dropped so
                    ' that the next call creates a fresh connection.
                    If Me.Connection.State = ConnectionState.Closed Then Me.Connection.Open()
                Catch ex As Exception
                    Me.Connection = Nothing
                    Me.LastMessage = String.Format(CultureInfo.InvariantCulture, "Connection opening Exception: {0}", ex.Message)
                    Return False
                End Try
                ' Any value other than -1 is passed to the command, unless the provider is SQL
                ' Server Compact.
                If dbConnect.CommandTimeout <> -1 AndAlso Me.IsCommandTimeoutSupported Then
                    command.CommandTimeout = dbConnect.CommandTimeout
                End If
                'اگر روی تراکنش ارسال کند


                Dim transaction As DbTransaction = Nothing
                Try
                    If useTransaction Then
                        ' Read committed isolation; the transaction covers only this one call.
                        transaction = Me.Connection.BeginTransaction(IsolationLevel.ReadCommitted)
                        command.Transaction = transaction
                    End If
                    If processor IsNot Nothing Then
                        processor.Invoke(command, context)
                    Else
                        If dataReaderProcessor IsNot Nothing Then
                            dbConnect.FixCommandText(commandText)
                            command.CommandText = commandText
                            command.CommandType = CommandType.Text
                            ' The reader is disposed at the end of this block, before Commit
                            ' runs.
                            Using dataReader = command.ExecuteReader(CommandBehavior.[Default])
                                dataReaderProcessor.Invoke(dataReader, context)
                            End Using
                        Else
                            dbConnect.FixCommandText(commandText)
                            command.CommandText = commandText
                            command.CommandType = CommandType.Text
                            command.ExecuteNonQuery()
                        End If
                    End If
                    If transaction IsNot Nothing Then transaction.Commit()
                    result = True
                Catch ex As Exception
                    ' Appends to any message already set in this call. Trim removes the
                    ' leading space when there was none, and parameter values are added to the
                    ' log text.
                    Me.LastMessage = (Me.LastMessage & " " & String.Format(CultureInfo.InvariantCulture, "Execute exception: {0}", ex.Message)).Trim()
                    If command IsNot Nothing AndAlso Not String.IsNullOrEmpty(command.CommandText) Then
                        Me.LastMessage &= vbCrLf & String.Format(CultureInfo.InvariantCulture, "CommandText: {0}", dbConnect.GetLogCommandText(command))
                    End If
                    ' A Rollback that throws is caught by the outer handler, which records it
                    ' too.
                    If transaction IsNot Nothing Then transaction.Rollback()
                    Trace.WriteLine("dbConnect.Execute Exception: " & Me.LastMessage)
                    result = False
                Finally
                    If transaction IsNot Nothing Then transaction.Dispose()
                End Try
            Catch ex As Exception
                Me.LastMessage = (Me.LastMessage & " " & String.Format(CultureInfo.InvariantCulture, "Execute exception: {0}", ex.Message)).Trim()
                result = False
            End Try
        Finally
            ' Disposal also runs on the early Return False paths.
            If command IsNot Nothing Then command.Dispose()
            'Close all active connections
            If Me.Connection IsNot Nothing AndAlso Me.Connection.State <> ConnectionState.Closed Then
                ' The connection is closed after every call, successful or not; the
                ' DbConnection object itself is kept for reuse.
                Me.Connection.Close()
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Changes the caller's variable. Text longer than 8 characters that starts with SELECT
    ''' followed directly by CR or LF gets a space inserted, so "SELECT\r\nA FROM T" becomes
    ''' "SELECT \r\nA FROM T". Other text is left alone.
    ''' </summary>
    Friend Shared Sub FixCommandText(ByRef commandText As String)
        If String.IsNullOrEmpty(commandText) Then Return
        If commandText.Length <= 8 Then Return
        If Not commandText.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then Return
        If commandText.Substring(6, 1) = vbCr OrElse commandText.Substring(6, 1) = vbLf Then
            commandText = commandText.Substring(0, 6) & " " & commandText.Substring(6)
        End If
    End Sub

    Friend Shared Function GetLogCommandText(command As DbCommand) As String
        If command Is Nothing Then Return Nothing
        If command.Parameters.Count = 0 Then Return command.CommandText

        Dim sb As New StringBuilder()

        For Each parameter As DbParameter In command.Parameters
            sb.AppendLine()
            sb.AppendFormat(CultureInfo.InvariantCulture, "{0} ({1}) = {2}", parameter.ParameterName, parameter.DbType, If(IsDBNull(parameter.Value), "NULL", parameter.Value))
        Next


        Return command.CommandText & sb.ToString()
    End Function

    ''' <summary>
    ''' Copies only the connection, timeout and transaction; text, type and parameters start
    ''' empty. command.Connection must not be Nothing.
    ''' </summary>
    Friend Shared Function CloneCommand(command As DbCommand) As DbCommand
        Dim newCommand As DbCommand = command.Connection.CreateCommand()
        newCommand.Connection = command.Connection
        newCommand.CommandTimeout = command.CommandTimeout
        newCommand.Transaction = command.Transaction
        Return newCommand
    End Function


    ''' <summary>
    ''' Assumes that @p1,@p2,... or ? format should be used for sql cmd parameters.
    ''' </summary>
    ''' <remarks>Oracle does not support @P{0} format</remarks>
    ''' <returns></returns>
    Friend Function ParameterNameFormat() As String
        ' Only SqlClient gets named placeholders, numbered through String.Format as @P0, @P1
        ' and so on. Every other provider gets positional ?, so parameters must be added in
        ' the order they appear in the text. ProviderName must not be Nothing.
        If Me.ProviderName.StartsWith("System.Data.SqlClient", StringComparison.OrdinalIgnoreCase) Then
            Return "@P{0}"
        Else
            Return "?"
        End If
    End Function
End Class
