''' <summary>
''' Shared registry that turns RTD argument arrays into topics on tables and gives each table a data
''' manager. Web tables share one manager. Database tables share a manager per server and database.
''' ServerStart must run before any table is resolved, because it sets the delegate that managers
''' use to tell Excel to update. CreateTopic resolves a table through GetTable and then calls
''' CheckLicense. RemoveTopic calls RecalcLicenses when a table empties, so only a capped number of
''' tables with rows hold a license. ServerTerminate stops every manager and clears all caches, so
''' later calls reload configuration.
''' </summary>
Friend Class RtdManager

    Private Shared UpdateExcel As UpdateExcelDelegate
    Private Shared WebDataManager As WebDataManager
    Private Shared DatabaseDataManagers As New Dictionary(Of String, DbDataManager)(StringComparer.OrdinalIgnoreCase)
    Friend Shared Tables As New Dictionary(Of String, RtdTable)(StringComparer.OrdinalIgnoreCase)
    Friend Shared DbProviders As New Dictionary(Of String, RtdTable)(StringComparer.OrdinalIgnoreCase)

    Friend Shared Sub RemoveTopic(topic As IRtdTopic)
        Dim table = topic.Row.Table
        topic.Row.RemoveTopic(topic)
        ' When the table has emptied, its license slot can pass to a waiting table that has rows.
        If table.RowCount = 0 Then
            RecalcLicenses()
        End If
    End Sub

    ''' <summary>
    ''' Strings holds the provider name, then the object name for database tables only, then path
    ''' values, and finally the field name. For example, {"P","dbo.T","A","B","Price"} on a database
    ''' table gives index 2. It copies 5-1-2=2 values, so the key is "A.B" and the field is "Price".
    ''' </summary>
    Friend Shared Function CreateTopic(ByRef Strings As System.Array) As IRtdTopic
        Dim pathName As String
        Dim index As Integer

        Dim table = GetTable(Strings)
        If table Is Nothing Then
            Return Nothing
        End If

        ' The license is checked only when the table has no rows, that is, on its first topic or
        ' after it has emptied.
        If table.RowCount = 0 Then
            CheckLicense(table)
        End If

        index = If(table.IsDbTable, 2, 1)
        Dim pathValues = System.Array.CreateInstance(GetType(String), Strings.Length - 1 - index)
        System.Array.Copy(Strings, index, pathValues, 0, Strings.Length - 1 - index)
        Dim key = String.Join(".", DirectCast(pathValues, String()))

        Dim row As RtdRow = table.GetRow(key, pathValues)

        If row Is Nothing Then
            Return Nothing
        End If

        pathName = CStr(Strings.GetValue(Strings.Length - 1))
        Return row.CreateTopic(pathName)
    End Function

    Friend Shared Function GetTable(ByRef Strings As System.Array) As RtdTable
        Dim databaseTableName As String

        Dim table As RtdTable = Nothing
        Dim providerName = CStr(Strings.GetValue(0))
        ' Web tables are stored under the bare provider name, so a hit here returns at once.
        ' Database tables are stored under "provider.table" keys and miss here.
        If Tables.TryGetValue(providerName, table) Then
            Return table
        End If

        ' DbProviders caches provider configuration. A Nothing entry marks a provider that failed,
        ' so later calls return Nothing without reloading it.
        If Not DbProviders.TryGetValue(providerName, table) Then
            table = New RtdTable(providerName)
            RtdConfiguration.LoadTableConfiguration(table)
        ElseIf table Is Nothing Then
            Return Nothing
        End If

        If table.IsErrorTable Then
            DbProviders(providerName) = Nothing
            Return Nothing
        End If

        If table.IsWebTable Then
            table.DataManager = WebDataManager
            Tables(providerName) = table
            Return table
        End If

        Dim serverType = table.ServerType
        Select Case serverType
            Case DbServerType.NotInitialized, DbServerType.Unknown
                DbProviders(providerName) = Nothing
                Return Nothing
        End Select

        ' Only the first good load is stored. It acts as a template for the server type and
        ' default schema.
        If Not DbProviders.ContainsKey(providerName) Then
            DbProviders(providerName) = table
        End If

        Dim schema As String = Nothing
        Dim objectName As String = Nothing
        ' The second argument names the database object, and a missing schema falls back to the
        ' provider's default.
        DbNameHelper.ParseQueryObject(CStr(Strings.GetValue(1)), schema, objectName)
        If String.IsNullOrEmpty(schema) Then
            schema = table.DefaultSchema
        End If

        Dim server = DbServer.GetServer(serverType)
        databaseTableName = server.QualifiedName(schema, objectName)

        Dim tableKey = providerName & "." & databaseTableName
        If Tables.TryGetValue(tableKey, table) Then
            Return table
        End If

        ' Each database table gets its own RtdTable, loaded again from configuration, and is then
        ' given its qualified name.
        table = New RtdTable(providerName)
        RtdConfiguration.LoadTableConfiguration(table)

        table.DatabaseTableName = databaseTableName

        Tables.Add(tableKey, table)

        Dim serverName = DbNameHelper.GetServer(table.ConnectionString)
        Dim database = DbNameHelper.GetDatabase(table.ConnectionString)
        ' Tables on the same server type, server and database share one DbDataManager.
        Dim databaseKey = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}.{1}.{2}", serverType, serverName, database)
        Dim databaseDataManager As DbDataManager = Nothing
        If Not DatabaseDataManagers.TryGetValue(databaseKey, databaseDataManager) Then
            databaseDataManager = New DbDataManager(UpdateExcel)
            DatabaseDataManagers.Add(databaseKey, databaseDataManager)
        End If

        table.DataManager = databaseDataManager
        Return table
    End Function

    Friend Shared Sub ServerStart(UpdateExcel As UpdateExcelDelegate)
        RtdManager.UpdateExcel = UpdateExcel
        ' The web manager lives on across restarts; only its delegate is replaced.
        If WebDataManager Is Nothing Then
            WebDataManager = New WebDataManager(UpdateExcel)
        Else
            WebDataManager.UpdateExcel = UpdateExcel
        End If
    End Sub

    Friend Shared Sub ServerTerminate()
        WebDataManager.ServerTerminate()

        ' ToArray takes a snapshot of the managers before each one is stopped.
        For Each databaseDataManager In DatabaseDataManagers.Values.ToArray
            databaseDataManager.ServerTerminate()
        Next

        Tables.Clear()
        DbProviders.Clear()
        DatabaseDataManagers.Clear()
    End Sub

    Friend Shared Sub Refresh()
        For Each table In Tables.Values
            ' Tables with a recorded error are not handed back to their manager.
            If table.LastError = 0 Then
                table.DataManager.Add(table)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The first pass drops licenses from empty tables and counts the licensed tables that still
    ''' have rows. If the cap is still reached, nothing changes. Otherwise the second pass licenses
    ''' waiting tables with rows, in dictionary order, until the cap is hit. For example, with a cap
    ''' of 7 and one of seven tables emptied, the count is 6 and the first waiting table is
    ''' licensed. Its rows get LastUpdate stamped, and Excel is then asked to update.
    ''' </summary>
    Private Shared Sub RecalcLicenses()
        Dim liveCount = 0
        For Each table In Tables.Values
            If Not table.IsLicensed Then Continue For
            If table.RowCount = 0 Then
                table.IsLicensed = False
                Continue For
            End If
            liveCount += 1
        Next
        If liveCount >= LicensedTableCount Then Exit Sub

        liveCount = 0
        For Each table In Tables.Values
            If table.IsLicensed Then
                liveCount += 1
                Continue For
            End If
            If table.RowCount = 0 Then Continue For

            If liveCount >= LicensedTableCount Then Exit For

            table.IsLicensed = True
            liveCount += 1
            Dim row As RtdRow
            For Each row In table.GetRows
                row.LastUpdate = DateTime.Now
            Next
        Next

        UpdateExcel.Invoke()
    End Sub

    Private Shared Sub CheckLicense(table As RtdTable)
        If table.IsLicensed Then Exit Sub

        ' A cap of 5 means it has not been calculated yet, since CalculateTableCount always sets 7
        ' or more.
        If LicensedTableCount = 5 Then
            CalculateTableCount()
        End If

        ' Tables already contains the table being checked, because GetTable adds it before
        ' CreateTopic calls this method.
        If Tables.Count <= LicensedTableCount Then
            table.IsLicensed = True
            Exit Sub
        End If

        Dim liveCount = 0
        For Each t In Tables.Values
            If Not t.IsLicensed Then Continue For

            If t.RowCount = 0 Then
                t.IsLicensed = False
                Continue For
            End If
            liveCount += 1
        Next

        ' A table refused here stays unlicensed until RecalcLicenses frees a slot.
        If liveCount < LicensedTableCount Then
            table.IsLicensed = True
        End If
    End Sub

    Private Shared Property LicensedTableCount As Integer = 5

    Private Shared Sub CalculateTableCount()
        ' Requires software code to retrieve table count

        Dim productNumber = 0
        ' A product code that fails to parse or verify leaves the product number at 0.
        If String.IsNullOrEmpty(DbRegRegistry.ProductCode) = False Then
            Try
                Dim code = New PCode(DbRegRegistry.ProductCode)
                If code.VerifyCode Then
                    productNumber = code.Product
                End If
            Catch ex As Exception

            End Try
        End If

        ' The cap defaults to 7. It is raised to 10, 15 or 10000 only when the registry reports
        ' the code as valid and the product number matches.
        LicensedTableCount = 7
        If Not DbRegRegistry.IsCodeOK Then Exit Sub

        If productNumber = ProductId.RenlaLixAddIn Then
            LicensedTableCount = 7
        ElseIf productNumber = ProductId.RenlaLixProfessional Then
            LicensedTableCount = 10
        ElseIf productNumber = ProductId.RenlaLixEnterprise Then
            LicensedTableCount = 15
        ElseIf productNumber = ProductId.RenlaLixExclusive Then
            LicensedTableCount = 10000
        End If
    End Sub

End Class
