''' <summary>
''' Returns the NuoDB GetFields text held in project resources, implementing IDbServerQueries.
''' </summary>
Class DbServerQueriesNuoDB
	Implements IDbServerQueries

	Function GetFields() As String Implements IDbServerQueries.GetFields
		Return My.Resources.NuoDbGetFields
	End Function
End Class
