''' <summary>
''' Reports the direction of change instead of the value. On each advance of the row timestamp,
''' Compare weighs the new value against the previous one and gives 1, -1 or 0, and HasNewData
''' returns True only when this tick differs from the last one reported. Compare handles only
''' Double, Single, Int64, Int32, Int16 and Byte values of the same type; Nothing, mixed types or
''' any other type give 0. GetData resets the baseline and returns tick 0. For example, values 10
''' then 12 give 1 (True), then 15 gives 1 again (False), then 15 gives 0 (True).
''' </summary>
Friend Class RtdTopicTick
    Implements IRtdTopic

    Friend Sub New(ByVal row As RtdRow, ByVal column As RtdColumn)
        Me.Row = row
        Me.Column = column
    End Sub

    Friend Property Row As RtdRow Implements IRtdTopic.Row
    Friend Property Column As RtdColumn Implements IRtdTopic.Column
    Private LastUpdate As DateTime
    Private LastValue As Object
    Private LastTick As Integer

    Friend Function HasNewData(ByRef value As Object) As Boolean Implements IRtdTopic.HasNewData
        If LastUpdate >= Row.LastUpdate Then Return False

        LastUpdate = Row.LastUpdate

        Dim dataValue = Row.GetData(Column.Name)
        value = Compare(dataValue, LastValue)
        LastValue = dataValue
        If CInt(value) = LastTick Then Return False

        LastTick = CInt(value)
        Return True
    End Function

    Friend Shared Function Compare(x As Object, y As Object) As Integer
        If x Is Nothing OrElse y Is Nothing Then Return 0
        If Not x.GetType.Equals(y.GetType) Then Return 0
        Select Case x.GetType.ToString
            Case "System.Double"
                Dim dx As Double = x
                Dim dy As Double = y
                If dx < dy Then Return -1
                If dx > dy Then Return 1
                Return 0
            Case "System.Single"
                Dim dx As Single = x
                Dim dy As Single = y
                If dx < dy Then Return -1
                If dx > dy Then Return 1
                Return 0
            Case "System.Int64"
                Dim dx As Int64 = x
                Dim dy As Int64 = y
                If dx < dy Then Return -1
                If dx > dy Then Return 1
                Return 0
            Case "System.Int32"
                Dim dx As Int32 = x
                Dim dy As Int32 = y
                If dx < dy Then Return -1
                If dx > dy Then Return 1
                Return 0
            Case "System.Int16"
                Dim dx As Int16 = x
                Dim dy As Int16 = y
                If dx < dy Then Return -1
                If dx > dy Then Return 1
                Return 0
            Case "System.Byte"
                Dim dx As Byte = x
                Dim dy As Byte = y
                If dx < dy Then Return -1
                If dx > dy Then Return 1
                Return 0
        End Select
        Return 0
    End Function

    Friend Function GetData() As Object Implements IRtdTopic.GetData
        LastUpdate = Row.LastUpdate

        LastValue = Row.GetData(Column.Name)
        LastTick = 0

        Return LastTick
    End Function

End Class
