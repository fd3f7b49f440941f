''' <summary>
''' Describes one index of a dbTable by name, with its ordered list of dbColumn and a WhereSql
''' string. Columns starts as an empty list and WhereSql starts as Nothing. Setting Columns replaces
''' the whole list, and the debugger shows only the index name.
''' </summary>
<System.Diagnostics.DebuggerDisplay("{Name}")> _
Class dbIndex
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

	Private _Columns As List(Of dbColumn) = New List(Of dbColumn)
	Friend Property Columns() As List(Of dbColumn)
		Get
			Return Me._Columns
		End Get
		Set(ByVal value As List(Of dbColumn))
			Me._Columns = value
		End Set
	End Property

	Private _WhereSql As String
	Friend Property WhereSql() As String
		Get
			Return Me._WhereSql
		End Get
		Set(ByVal value As String)
			Me._WhereSql = value
		End Set
	End Property

End Class
