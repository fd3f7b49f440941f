''' <summary>
''' One connected cell: a column of a row, read when Excel connects and on every refresh.
''' </summary>
Friend Interface IRtdTopic
    ''' <summary>
    ''' True, with the value to show, when the row has changed in a way this topic reports.
    ''' </summary>
    Function HasNewData(ByRef value As Object) As Boolean
    Function GetData() As Object
    ReadOnly Property Row As RtdRow
    ReadOnly Property Column As RtdColumn
End Interface
