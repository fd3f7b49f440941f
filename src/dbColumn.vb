' Holds one column of a dbTable: its name, ordinal position, database-specific type name and the
' System.Data.DbType derived from that name.
Imports System.Data

<System.Diagnostics.DebuggerDisplay("{Name} {OrdinalPosition} {DataType}")> _
Class dbColumn
	Friend Sub New(table As dbTable, name As String)
		Me.Table = table
		Me.Name = name
	End Sub

	Private _Table As dbTable
	Friend Property Table() As dbTable
		Get
			Return Me._Table
		End Get
		Set(ByVal value As dbTable)
			Me._Table = value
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

	Private _OrdinalPosition As Integer
	Friend Property OrdinalPosition() As Integer
		Get
			Return Me._OrdinalPosition
		End Get
		Set(ByVal value As Integer)
			Me._OrdinalPosition = value
		End Set
	End Property

	Private _DataType As String
	Friend Property DataType() As String
		Get
			Return Me._DataType
		End Get
		Set(ByVal value As String)
			Me._DataType = value
			' Setting DataType also recomputes DbType through the server TypeHelper, so Table, its
			' Database and ServerInfo must already be set; the constructor sets Table first.
			Me.DbType = Me.Table.Database.ServerInfo.TypeHelper.GetDbType(value)
		End Set
	End Property

	''' <summary>
	''' Stays DbType.Object until DataType is assigned.
	''' </summary>
	Private _DbType As DbType = DbType.Object
	Friend Property DbType() As DbType
		Get
			Return Me._DbType
		End Get
		Set(ByVal value As DbType)
			Me._DbType = value
		End Set
	End Property

End Class
