''' <summary>
''' Represents one keyed row of a table, shared by every topic that asks for it, and holds the
''' latest column values plus update, error and licensing state. The constructor copies the key
''' strings and may derive a data-file prefix from the table's data provider. It then asks the
''' table's DataManager to fill the row from cache. CreateTopic and RemoveTopic keep a count of live
''' topics, and the row asks its table to drop it when that count reaches zero. GetData resolves a
''' column name against the stored values first, then through the database column map, then against
''' the rtd_ status names. Update replaces the whole value set together with its timestamp.
''' </summary>
Friend Class RtdRow

#Region "Properties"
    Friend Property Table() As RtdTable

    Friend Property RowID() As String

    Friend Property DataFilePrefix() As String

    Friend Property Keys() As IList(Of String)

    Friend Property TopicCount() As Integer

    Friend Property LastUpdate() As Date

    ''' <summary>
    ''' Lookups ignore letter case, so a value stored as "Close" is found for "close".
    ''' </summary>
    Friend Property Values() As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Friend Property StaticValues() As Boolean

    ''' <summary>
    ''' Setting the code to 0 also clears LastMessage, so a success state never shows an old
    ''' message. Nonzero codes leave the message as it is.
    ''' </summary>
    Friend Property LastError() As Integer
        Get
            Return _LastError
        End Get
        Set(ByVal value As Integer)
            _LastError = value

            Select Case _LastError
                Case 0
                    LastMessage = Nothing
            End Select
        End Set
    End Property
    Private _LastError As Integer

    Friend Property LastMessage() As String

    ''' <summary>
    ''' Each assignment replaces DatabaseKeys and rebuilds it from the current Keys, so Keys must be
    ''' set before the index is assigned.
    ''' </summary>
    Friend Property DatabaseIndex() As dbIndex
        Get
            Return _DatabaseIndex
        End Get
        Set(value As dbIndex)
            _DatabaseIndex = value
            DatabaseKeys = New List(Of Object)
            CalculateDatabaseKeys()
        End Set
    End Property
    Private _DatabaseIndex As dbIndex

    Friend Property DatabaseKeys() As IList(Of Object)

    Private Sub CalculateDatabaseKeys()
        For n As Integer = 0 To _DatabaseIndex.Columns.Count - 1
            ' Keys are matched to index columns by position and converted to each column's DbType,
            ' so Keys needs at least as many entries as the index has columns.
            DatabaseKeys.Add(dbValue.ExcelValueToDbValue(Keys(n), _DatabaseIndex.Columns(n).DbType))
        Next n
    End Sub

    Friend Property IsLicensed() As Boolean

#End Region

#Region "Constructor"
    ''' <summary>
    ''' The keys argument is cast to a String array, so callers must pass strings; the row keeps its
    ''' own list copy.
    ''' </summary>
    Friend Sub New(ByVal table As RtdTable, ByVal rowID As String, ByRef keys As Array)
        Me.Table = table
        Me.RowID = rowID
        Me.Keys = New List(Of String)(CType(keys, String()))
        If table.DataProvider IsNot Nothing Then
            DataFilePrefix = table.DataProvider.GetDataKey(Me.Keys)
            If Not String.IsNullOrEmpty(DataFilePrefix) Then
                ' A prefix that ends in "." gets the ".xml" extension, so "abc." becomes
                ' "abc.xml". Other prefixes are kept as returned.
                If DataFilePrefix.EndsWith(".", StringComparison.Ordinal) Then
                    DataFilePrefix = System.IO.Path.ChangeExtension(DataFilePrefix, ".xml")
                End If
            End If
        End If

        ' The cache load comes last, so the row's keys and prefix are already set when it is
        ' handed to the data manager.
        table.DataManager.LoadFromCache(Me)
    End Sub
#End Region

#Region "Interface"
    ''' <summary>
    ''' Each call counts one more topic. A name ending in ":tick" that is longer than the suffix has
    ''' the five characters removed and yields a tick topic, so "Last:tick" gives an RtdTopicTick on
    ''' column "Last". A bare ":tick" is treated as an ordinary column name.
    ''' </summary>
    Public Function CreateTopic(ByVal columnName As String) As IRtdTopic
        TopicCount += 1

        Dim c As RtdColumn
        If columnName.EndsWith(":tick", StringComparison.OrdinalIgnoreCase) AndAlso columnName.Length <> 5 Then
            columnName = columnName.Substring(0, columnName.Length - 5)
            c = Table.GetColumn(columnName)
            Return New RtdTopicTick(Me, c)
        End If
        c = Table.GetColumn(columnName)
        Return New RtdTopic(Me, c)
    End Function

    ''' <summary>
    ''' The topic argument is not consulted; only the count matters here.
    ''' </summary>
    Public Sub RemoveTopic(ByVal topic As IRtdTopic)
        TopicCount -= 1
        If TopicCount = 0 Then
            Table.RemoveRow(RowID)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' For a licensed row in a licensed table, a value stored under the exact name wins. A name
    ''' that maps to a database column is then looked up under that column's Name, and the method
    ''' returns Nothing when that value is absent, so such names never reach the status cases.
    ''' </summary>
    Friend Function GetData(ByVal columnName As String) As Object
        Dim value As Object = Nothing
        If IsLicensed AndAlso Table.IsLicensed AndAlso Values.TryGetValue(columnName, value) Then
            Return value
        End If
        Dim dbCol As dbColumn = Nothing
        If IsLicensed AndAlso
           Table.IsLicensed AndAlso
           Table.DatabaseTable IsNot Nothing AndAlso
           Table.DatabaseTable.ColumnByNames.TryGetValue(columnName, dbCol) Then
            If Values.TryGetValue(dbCol.Name, value) Then
                Return value
            End If
            Return Nothing
        End If

        ' Status names match in any letter case. A table-level error takes precedence over the
        ' row's own error and message, and licensing text appears only in rtd_lastmessage.
        Select Case LCase(columnName)
            Case "rtd_lasterror"
                If Table.LastError Then Return Table.LastError
                Return LastError

            Case "rtd_lastmessage"
                If Table.LastError Then Return Table.LastMessage
                If Not IsLicensed Then Return "Row is not licensed"
                If Not Table.IsLicensed Then Return "Table is not licensed"
                If String.IsNullOrEmpty(LastMessage) Then Return String.Empty
                Return LastMessage

            Case "rtd_lastupdate"
                ' LastUpdate is read as local time and shifted into the configured zone. The time
                ' variant keeps only the time of day, added to Date.MinValue.
                Return TimeZoneInfo.ConvertTime(LastUpdate, TimeZoneInfo.Local, RtdConfiguration.TimeZone)

            Case "rtd_lastupdatedate"
                Return TimeZoneInfo.ConvertTime(LastUpdate, TimeZoneInfo.Local, RtdConfiguration.TimeZone).Date

            Case "rtd_lastupdatetime"
                Return Date.MinValue.Add(TimeZoneInfo.ConvertTime(LastUpdate, TimeZoneInfo.Local, RtdConfiguration.TimeZone).TimeOfDay)

            Case "rtd_table"
                Return Table.TableName

            Case "rtd_rowid"
                Return Me.RowID

            Case "rtd_topiccount"
                Return TopicCount

            Case "rtd_inqueue"
                Return Table.InQueue

            Case "rtd_refreshinterval"
                Return Table.RefreshInterval

            Case "rtd_staticvalues"
                Return If(StaticValues, 1, 0)
        End Select

        ' Unknown names, including those from unlicensed rows, give Nothing while the row has no
        ' values yet, and #N/A once it has some.
        If Values.Count = 0 Then Return Nothing

        Return ExcelFunctions.CVErr(ExcelFunctions.CVErrEnum.ErrNA)
    End Function

    ''' <summary>
    ''' An empty set is ignored and keeps the previous values and LastUpdate. Otherwise the values
    ''' are replaced wholesale, so columns missing from the new set disappear.
    ''' </summary>
    Friend Sub Update(ByVal values As Dictionary(Of String, Object), ByVal timeStamp As Date)
        If values.Count = 0 Then
            Return
        End If
        Me.Values.Clear()
        For Each pair As KeyValuePair(Of String, Object) In values
            Me.Values.Add(pair.Key, pair.Value)
        Next pair
        LastUpdate = timeStamp
    End Sub

End Class
