''' <summary>
''' Holds one table's settings: its data source, its schedule times and its authorization choice,
''' along with case-insensitive dictionaries of rows and columns. GetRow creates rows on demand,
''' queues them in NewRows until a consumer drains them with GetNewRows, and passes the table to
''' DataManager.Add. A row limit shared by the whole process is computed from the registry product
''' code. Rows added while the dictionary count is within that limit are flagged licensed, and
''' RemoveRow hands the flag to an unlicensed row when a licensed one leaves. The source kind
''' follows from which settings are present: a data provider makes a web table, a provider name plus
''' connection string makes a database table, and neither makes an error table.
''' </summary>
Friend Class RtdTable

#Region "Constructors"

    Sub New(ByVal tableName As String)
        _TableName = tableName
        ' The shared limit starts at 19, a value CalculateRowCount never assigns because it always
        ' sets 20 or more, so only the first table built in the process reads the registry and
        ' later tables reuse the stored limit.
        If LicensedRowCount = 19 Then CalculateRowCount()
    End Sub

#End Region

#Region "Membership"

#Region "TableName"

    Private ReadOnly _TableName As String
    Friend ReadOnly Property TableName() As String
        Get
            Return _TableName
        End Get
    End Property

#End Region

#Region "DatabaseTableName"

    Private _DatabaseTableName As String
    Friend Property DatabaseTableName() As String
        Get
            Return _DatabaseTableName
        End Get
        Set(ByVal Value As String)
            _DatabaseTableName = Value
        End Set
    End Property

#End Region

#Region "IsErrorTable"

    ''' <summary>
    ''' True only when neither IsWebTable nor IsDbTable holds; the other two are not exclusive, so a
    ''' table with a data provider and full database settings counts as both.
    ''' </summary>
    Friend ReadOnly Property IsErrorTable() As Boolean
        Get
            Return Not (Me.DataProvider IsNot Nothing OrElse
                       (Not String.IsNullOrEmpty(Me.ProviderName) AndAlso
                        Not String.IsNullOrEmpty(Me.ConnectionString)))
        End Get
    End Property

#End Region

#Region "IsWebTable"

    Friend ReadOnly Property IsWebTable() As Boolean
        Get
            Return Me.DataProvider IsNot Nothing
        End Get
    End Property

#End Region

#Region "IsDbTable"

    Friend ReadOnly Property IsDbTable() As Boolean
        Get
            Return Not (String.IsNullOrEmpty(Me.ProviderName) OrElse
                        String.IsNullOrEmpty(Me.ConnectionString))
        End Get
    End Property

#End Region

#Region "DataProvider"

    Private _DataProvider As IDataProvider
    Friend Property DataProvider() As IDataProvider
        Get
            Return _DataProvider
        End Get
        Set(ByVal Value As IDataProvider)
            _DataProvider = Value
        End Set
    End Property

#End Region

#Region "DataManager"

    Private _DataManager As DataManager
    Friend Property DataManager() As DataManager
        Get
            Return _DataManager
        End Get
        Set(ByVal Value As DataManager)
            _DataManager = Value
        End Set
    End Property

#End Region

#Region "DatabaseTable"

    Private _DatabaseTable As dbTable
    Friend Property DatabaseTable() As dbTable
        Get
            Return _DatabaseTable
        End Get
        Set(ByVal Value As dbTable)
            _DatabaseTable = Value
        End Set
    End Property

#End Region

#Region "ServerType"

    Private _ServerType As DbServerType = DbServerType.NotInitialized
    Friend ReadOnly Property ServerType() As DbServerType
        Get
            ' The server type is detected lazily from ProviderName and ConnectionString on the
            ' first read and then cached, so later changes to either setting do not alter it; if
            ' detection returns NotInitialized it is retried on every read.
            If _ServerType = DbServerType.NotInitialized Then _ServerType = DbServerFinder.GetServerType(Me.ProviderName, Me.ConnectionString)
            Return _ServerType
        End Get
    End Property

#End Region

#Region "LastError"

    Private _LastError As Integer
    Friend Property LastError() As Integer
        Get
            Return _LastError
        End Get
        Set(ByVal Value As Integer)
            _LastError = Value
            ' Setting the code to 0 also clears LastMessage; any other code leaves the message as
            ' it was, so callers set the message separately.
            Select Case _LastError
                Case 0
                    Me.LastMessage = String.Empty
            End Select
        End Set
    End Property

#End Region

#Region "LastMessage"

    Private _LastMessage As String = String.Empty
    Friend Property LastMessage() As String
        Get
            Return _LastMessage
        End Get
        Set(ByVal Value As String)
            _LastMessage = Value
        End Set
    End Property

#End Region

#Region "InQueue"

    Private _InQueue As Boolean
    Friend Property InQueue() As Boolean
        Get
            Return _InQueue
        End Get
        Set(ByVal Value As Boolean)
            _InQueue = Value
        End Set
    End Property

#End Region

#Region "FieldsSql"

    ''' <summary>
    ''' GetColumn resets this to Nothing whenever it adds a column, so a stored field list never
    ''' outlives a change to the column set.
    ''' </summary>
    Private _FieldsSql As String
    Friend Property FieldsSql() As String
        Get
            Return _FieldsSql
        End Get
        Set(ByVal Value As String)
            _FieldsSql = Value
        End Set
    End Property

#End Region

#Region "IsLicensed"

    Private _IsLicensed As Boolean
    Friend Property IsLicensed() As Boolean
        Get
            Return _IsLicensed
        End Get
        Set(ByVal Value As Boolean)
            _IsLicensed = Value
        End Set
    End Property

#Region "LicensedRowCount"

    ''' <summary>
    ''' Shared by every table; 19 serves as the not-yet-calculated marker checked in the
    ''' constructor.
    ''' </summary>
    Private Shared _LicensedRowCount As Integer = 19
    Private Shared Property LicensedRowCount() As Integer
        Get
            Return _LicensedRowCount
        End Get
        Set(ByVal Value As Integer)
            _LicensedRowCount = Value
        End Set
    End Property

    ''' <summary>
    ''' A product code that is missing, fails to parse (the exception is swallowed) or fails
    ''' VerifyCode leaves the local code at 0, which matches none of the branches below.
    ''' </summary>
    Private Shared Sub CalculateRowCount()
        Dim _ProductCode As Integer

        If Not String.IsNullOrEmpty(DbRegRegistry.ProductCode) Then
            Try
                Dim productCodeInfo As New PCode(DbRegRegistry.ProductCode)
                If productCodeInfo.VerifyCode Then _ProductCode = productCodeInfo.Product
            Catch ex As Exception

            End Try
        End If

        LicensedRowCount = 20

        ' The limit stays at 20 unless IsCodeOK holds and the product is one of the four listed;
        ' for example, a verified product 147 gives 1000 licensed rows, while an unlisted product
        ' or a failed IsCodeOK keeps 20.
        If Not DbRegRegistry.IsCodeOK Then
            'do nothing
        ElseIf _ProductCode = 145 Then
            LicensedRowCount = 50
        ElseIf _ProductCode = 146 Then
            LicensedRowCount = 500
        ElseIf _ProductCode = 147 Then
            LicensedRowCount = 1000
        ElseIf _ProductCode = 149 Then
            LicensedRowCount = 10000
        End If
    End Sub

#End Region

#End Region

#End Region

#Region "Table Settings"

#Region "RefreshInterval"

    Private _RefreshInterval As TimeSpan = New TimeSpan(1, 0, 0)
    Friend Property RefreshInterval() As TimeSpan
        Get
            Return _RefreshInterval
        End Get
        Set(ByVal Value As TimeSpan)
            _RefreshInterval = Value
        End Set
    End Property

#End Region

#Region "NextRequestDelay"

    Private _NextRequestDelay As Integer = 1000
    Friend Property NextRequestDelay() As Integer
        Get
            Return _NextRequestDelay
        End Get
        Set(ByVal Value As Integer)
            _NextRequestDelay = Value
        End Set
    End Property

#End Region

#Region "DataStartTime"

    ''' <summary>
    ''' Together with DataEndTime, the defaults span the whole day, from 00:00 to 24:00.
    ''' </summary>
    Private _DataStartTime As New TimeSpan(0, 0, 0)
    Friend Property DataStartTime() As TimeSpan
        Get
            Return _DataStartTime
        End Get
        Set(ByVal Value As TimeSpan)
            _DataStartTime = Value
        End Set
    End Property

#End Region

#Region "DataEndTime"

    Private _DataEndTime As New TimeSpan(24, 0, 0)
    Friend Property DataEndTime() As TimeSpan
        Get
            Return _DataEndTime
        End Get
        Set(ByVal Value As TimeSpan)
            _DataEndTime = Value
        End Set
    End Property

#End Region

#Region "LoadEndTime"

    Private _LoadEndTime As New TimeSpan(24, 0, 0)
    Friend Property LoadEndTime() As TimeSpan
        Get
            Return _LoadEndTime
        End Get
        Set(ByVal Value As TimeSpan)
            _LoadEndTime = Value
        End Set
    End Property

#End Region

#Region "LoadOnSaturday"

    Private _LoadOnSaturday As Integer = 1
    Friend Property LoadOnSaturday() As Integer
        Get
            Return _LoadOnSaturday
        End Get
        Set(ByVal Value As Integer)
            _LoadOnSaturday = Value
        End Set
    End Property

#End Region

#Region "LoadOnSunday"

    Private _LoadOnSunday As Integer = 1
    Friend Property LoadOnSunday() As Integer
        Get
            Return _LoadOnSunday
        End Get
        Set(ByVal Value As Integer)
            _LoadOnSunday = Value
        End Set
    End Property

#End Region

#End Region

#Region "Authorization Settings"

#Region "AuthProvider"

    Friend Enum AuthProviders
        None
        Yahoo
    End Enum

    Private _AuthProvider As AuthProviders
    Friend Property AuthProvider() As AuthProviders
        Get
            Return _AuthProvider
        End Get
        Set(ByVal Value As AuthProviders)
            _AuthProvider = Value
        End Set
    End Property

#End Region

#Region "ProviderName"

    Private _ProviderName As String
    Friend Property ProviderName() As String
        Get
            Return _ProviderName
        End Get
        Set(ByVal Value As String)
            _ProviderName = Value
        End Set
    End Property

#End Region

#Region "ConnectionString"

    Private _ConnectionString As String
    Friend Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(ByVal Value As String)
            _ConnectionString = Value
        End Set
    End Property

#End Region

#Region "DefaultSchema"

    Private _DefaultSchema As String
    Friend Property DefaultSchema() As String
        Get
            Return _DefaultSchema
        End Get
        Set(ByVal Value As String)
            _DefaultSchema = Value
        End Set
    End Property

#End Region

#End Region

#Region "Rows Collection"
    ''' <summary>
    ''' Both locks are Shared, so they serialize access to the lists of every table, not just this
    ''' one's.
    ''' </summary>
    Private Shared NewRowsLock As New Object
    ''' <summary>
    ''' Rows created since the last GetNewRows call.
    ''' </summary>
    Private NewRows As New List(Of RtdRow)

    ''' <summary>
    ''' The copy and the clear run under one lock, so a row added at the same moment lands in either
    ''' this snapshot or the next one and cannot be lost between them.
    ''' </summary>
    Friend Function GetNewRows() As RtdRow()
        SyncLock NewRowsLock
            GetNewRows = NewRows.ToArray
            NewRows.Clear()
        End SyncLock
    End Function

    Private Shared RowsLock As New Object
    ''' <summary>
    ''' Keys ignore case, so "ROW1" and "row1" resolve to the same row.
    ''' </summary>
    Private _Rows As New Dictionary(Of String, RtdRow)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Property RowCount() As Integer
        Get
            SyncLock RowsLock
                Return _Rows.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns a snapshot array so callers can iterate without holding RowsLock while rows are
    ''' added or removed.
    ''' </summary>
    Friend Function GetRows() As RtdRow()
        SyncLock RowsLock
            Return _Rows.Values.ToArray()
        End SyncLock
    End Function

    Private ReadOnly Property Rows() As IDictionary(Of String, RtdRow)
        Get
            Return _Rows
        End Get
    End Property

#End Region

#Region "Columns Collection"
    Private _Columns As New Dictionary(Of String, RtdColumn)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Property Columns() As IDictionary(Of String, RtdColumn)
        Get
            Return _Columns
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored column for the name, matched case-insensitively, or creates and stores
    ''' one; only the create path resets FieldsSql.
    ''' </summary>
    Friend Function GetColumn(ByVal columnName As String) As RtdColumn
        Dim column As RtdColumn = Nothing
        If Not Me.Columns.TryGetValue(columnName, column) Then
            column = New RtdColumn(columnName)
            Me.Columns.Add(columnName, column)
            FieldsSql = Nothing
        End If
        Return column
    End Function

#End Region

#Region "Rows"

    ''' <summary>
    ''' An existing row is returned as it is, without touching the queue or DataManager. On a miss a
    ''' new row is built from keys, and a web table discards it and returns Nothing if the row has
    ''' no DataFilePrefix.
    ''' </summary>
    Friend Function GetRow(ByVal rowID As String, ByRef keys As Array) As RtdRow
        Dim row As RtdRow = Nothing

        If Not _Rows.TryGetValue(rowID, row) Then
            row = New RtdRow(Me, rowID, keys)

            'do not add if web table data file prefix is not defined
            If Me.IsWebTable AndAlso String.IsNullOrEmpty(row.DataFilePrefix) Then
                Return Nothing
            End If

            SyncLock RowsLock
                _Rows.Add(rowID, row)
                ' The licensed flag depends on the count after adding: with a limit of 20, the
                ' 20th row added is licensed and the 21st is not.
                If _Rows.Count <= LicensedRowCount Then row.IsLicensed = True
            End SyncLock

            SyncLock NewRowsLock
                NewRows.Add(row)
            End SyncLock

            ' Called for every newly added row, after it is stored and queued.
            Me.DataManager.Add(Me)
        End If

        Return row
    End Function

    Friend Sub RemoveRow(ByVal rowId As String)
        Dim row As RtdRow = Nothing

        If _Rows.TryGetValue(rowId, row) Then
            ' A row whose LastUpdate is still MinValue has not yet received data and may still be
            ' in NewRows, so it is taken out of the queue as well.
            If row.LastUpdate = DateTime.MinValue Then
                SyncLock NewRowsLock
                    Me.NewRows.Remove(row)
                End SyncLock
            End If

            SyncLock RowsLock
                Me._Rows.Remove(rowId)
            End SyncLock

            ' When a licensed row leaves and the remaining count exceeds the limit minus 2, the
            ' first unlicensed row met while enumerating is promoted; for example, with a limit of
            ' 20 and 25 rows, removing a licensed one leaves 24, which is more than 18, so one
            ' unlicensed row becomes licensed.
            If row.IsLicensed Then
                If Me._Rows.Count > (LicensedRowCount - 2) Then
                    For Each scanRow As RtdRow In Me._Rows.Values
                        If Not scanRow.IsLicensed Then
                            scanRow.IsLicensed = True
                            Exit For
                        End If
                    Next scanRow
                End If
            End If
        End If
    End Sub

#End Region

End Class
