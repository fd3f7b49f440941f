''' <summary>
''' The queries of one server type.
''' </summary>
Friend Interface IDbServerQueries
    ''' <summary>
    ''' The metadata query whose columns DbDataManager.LoadDatabase reads.
    ''' </summary>
    Function GetFields() As String
End Interface
