''' <summary>
''' Describes one database: the constructor builds a dbConnect from the provider name and connection
''' string, finds the server type from the same two values through DbServerFinder, and keeps the
''' matching DbServer. dbColumn uses that DbServer to turn type names into DbType. TableByNames maps
''' names to dbTable without regard to case, and FindDatabaseTable returns Nothing instead of
''' throwing for an unknown name.
''' </summary>
Class dbDatabase
	Friend Sub New(providerName As String, connectionString As String, defaultSchema As String)
		Me.Connect = New dbConnect(providerName, connectionString)
		Dim serverType As DbServerType = DbServerFinder.GetServerType(providerName, connectionString)
		Me.ServerInfo = DbServer.GetServer(serverType)
		Me.DefaultSchema = defaultSchema
	End Sub

	Private _Connect As dbConnect
	Friend Property Connect() As dbConnect
		Get
			Return Me._Connect
		End Get
		Set(ByVal value As dbConnect)
			Me._Connect = value
		End Set
	End Property

	Private _ServerInfo As DbServer
	Friend Property ServerInfo() As DbServer
		Get
			Return Me._ServerInfo
		End Get
		Set(ByVal value As DbServer)
			Me._ServerInfo = value
		End Set
	End Property

	Private _DefaultSchema As String
	Friend Property DefaultSchema() As String
		Get
			Return Me._DefaultSchema
		End Get
		Set(ByVal value As String)
			Me._DefaultSchema = value
		End Set
	End Property

	Private _TableByNames As Dictionary(Of String, dbTable) = New Dictionary(Of String, dbTable)(StringComparer.OrdinalIgnoreCase)
	Public Property TableByNames() As Dictionary(Of String, dbTable)
		Get
			Return Me._TableByNames
		End Get
		Set(ByVal value As Dictionary(Of String, dbTable))
			Me._TableByNames = value
		End Set
	End Property

	Friend Function FindDatabaseTable(name As String) As dbTable
		Dim table As dbTable = Nothing
		If Me.TableByNames.TryGetValue(name, table) Then
			Return table
		Else
			Return Nothing
		End If
	End Function

End Class
