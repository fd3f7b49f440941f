''' <summary>
''' Runs with a command that has its connection and transaction, and sets its text itself.
''' </summary>
Friend Delegate Sub DbCommandProcessor(Of T)(ByVal command As DbCommand, ByRef context As T)

''' <summary>
''' Reads the rows of an executed command.
''' </summary>
Friend Delegate Sub DbDataReaderProcessor(Of T)(ByVal reader As IDataReader, ByRef context As T)
