' Pairs one row with one column as a value source for an Excel topic. The topic remembers the row
' timestamp and the last raw value it reported, so HasNewData signals only real changes, while
' GetData returns the current value unconditionally; both pass values through ProtectExcelValue.
Imports System.Runtime.InteropServices

Friend Class RtdTopic
    Implements IRtdTopic

    Friend Sub New(ByVal row As RtdRow, ByVal column As RtdColumn)
        Me.Row = row
        Me.Column = column
    End Sub

    Friend Property Row As RtdRow Implements IRtdTopic.Row
    Friend Property Column As RtdColumn Implements IRtdTopic.Column
    Private LastUpdate As DateTime
    Private LastValue As Object

    ''' <summary>
    ''' Does nothing until the row timestamp moves past the one last seen. The ByRef value is
    ''' overwritten even when False is returned. Error values and values with the same ToString
    ''' text, such as Integer 5 and Double 5.0, count as unchanged, and a change to Nothing reports
    ''' True with value Nothing.
    ''' </summary>
    Friend Function HasNewData(ByRef value As Object) As Boolean Implements IRtdTopic.HasNewData
        If LastUpdate >= Row.LastUpdate Then Return False

        LastUpdate = Row.LastUpdate

        value = Row.GetData(Column.Name)
        If TypeOf value Is ErrorWrapper Then Return False
        If LastValue Is Nothing AndAlso value Is Nothing Then Return False
        If LastValue Is Nothing Then
            LastValue = value
            value = ProtectExcelValue(value)
            Return True
        End If
        If value Is Nothing Then
            LastValue = value
            Return True
        End If
        If LastValue.ToString = value.ToString Then Return False

        LastValue = value
        value = ProtectExcelValue(value)
        Return True
    End Function

    ''' <summary>
    ''' Resets the baseline so the next HasNewData compares against what was returned here; an error
    ''' value is returned but is not kept as LastValue.
    ''' </summary>
    Friend Function GetData() As Object Implements IRtdTopic.GetData
        LastUpdate = Row.LastUpdate
        Dim value = Row.GetData(Column.Name)
        If TypeOf value IsNot ErrorWrapper Then
            LastValue = value
        End If

        Return ProtectExcelValue(value)
    End Function

    ''' <summary>
    ''' A TimeSpan becomes a Date on the default day, so 01:30:00 becomes 01:30 on 1 January of year
    ''' 1. A byte array becomes hex text, so {1, 171} gives "0x01AB".
    ''' </summary>
    Private Shared Function ProtectExcelValue(ByVal value As Object) As Object
        If value Is Nothing Then Return value

        'Excel trims 00:00:00 on TimeSpan values
        If TypeOf value Is TimeSpan Then Return New Date().Add(CType(value, TimeSpan))

        'Excel illegal characters error on converting some byte arrays
        Dim byteArray() As Byte = TryCast(value, Byte())
        If byteArray IsNot Nothing Then Return "0x" & BitConverter.ToString(byteArray).Replace("-", "")

        Return value
    End Function

End Class
