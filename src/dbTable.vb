''' <summary>
''' Holds one table of a dbDatabase: its name, its columns and its indexes. Columns keeps the
''' columns in order, while ColumnByNames and IndexByNames look up columns and indexes by name
''' without regard to case. Columns and ColumnByNames are separate collections, and nothing here
''' keeps them in step, so code that adds a column has to add it to both. All collections start
''' empty, and their setters replace them whole. UserColumnsAdded is a plain flag that only other
''' code reads or sets.
''' </summary>
<System.Diagnostics.DebuggerDisplay("{Name}")> _
Class dbTable
	Friend Sub New(database As dbDatabase, name As String)
		Me.Database = database
		Me.Name = name
	End Sub

	Private _Database As dbDatabase
	Friend Property Database() As dbDatabase
		Get
			Return Me._Database
		End Get
		Set(ByVal value As dbDatabase)
			Me._Database = value
		End Set
	End Property

	Private _Name As String
	Friend Property Name() As String
		Get
			Return Me._Name
		End Get
		Set(ByVal value As String)
			Me._Name = value
		End Set
	End Property

	Private _IndexByNames As Dictionary(Of String, dbIndex) = New Dictionary(Of String, dbIndex)(StringComparer.OrdinalIgnoreCase)
	Friend Property IndexByNames() As Dictionary(Of String, dbIndex)
		Get
			Return Me._IndexByNames
		End Get
		Set(ByVal value As Dictionary(Of String, dbIndex))
			Me._IndexByNames = value
		End Set
	End Property

	Private _Columns As List(Of dbColumn) = New List(Of dbColumn)
	Friend Property Columns() As List(Of dbColumn)
		Get
			Return Me._Columns
		End Get
		Set(ByVal value As List(Of dbColumn))
			Me._Columns = value
		End Set
	End Property

	Private _ColumnByNames As Dictionary(Of String, dbColumn) = New Dictionary(Of String, dbColumn)(StringComparer.OrdinalIgnoreCase)
	Friend Property ColumnByNames() As Dictionary(Of String, dbColumn)
		Get
			Return Me._ColumnByNames
		End Get
		Set(ByVal value As Dictionary(Of String, dbColumn))
			Me._ColumnByNames = value
		End Set
	End Property

	Private _UserColumnsAdded As Boolean
	Friend Property UserColumnsAdded() As Boolean
		Get
			Return Me._UserColumnsAdded
		End Get
		Set(ByVal value As Boolean)
			Me._UserColumnsAdded = value
		End Set
	End Property

End Class
