''' <summary>
''' This class contains routines for processing DataReader objects
''' </summary>
Friend NotInheritable Class DataReaderHelper

    Private Sub New()
        ' no instances of this class should be created
    End Sub
    ''' <summary>
    ''' Turns DBNull into Nothing so callers never see DBNull.Value.
    ''' </summary>
    Friend Shared Function GetObject(reader As IDataReader, ordinal As Integer) As Object
        If reader.IsDBNull(ordinal) Then
            Return Nothing
        Else
            Return reader.GetValue(ordinal)
        End If
    End Function
    ''' <summary>
    ''' Gets a string from a DataReader. Empty strings are not converted to null.
    ''' </summary>
    Friend Shared Function GetString(reader As IDataReader, ordinal As Integer) As String
        If reader.IsDBNull(ordinal) Then
            Return Nothing
        Else
            ' Any column type goes through ToString and Trim, so a blank value becomes an empty
            ' string.
            Return reader.GetValue(ordinal).ToString.Trim
        End If
    End Function
    Friend Shared Function GetInteger(reader As IDataReader, ordinal As Integer) As Integer
        If reader.IsDBNull(ordinal) Then
            ' Nothing in an Integer function is 0, so NULL and a stored 0 look the same.
            Return Nothing
        Else
            Return CType(reader.GetValue(ordinal), Integer)
        End If
    End Function
    Friend Shared Function GetBoolean(reader As IDataReader, ordinal As Integer) As Boolean
        If reader.IsDBNull(ordinal) Then
            Return Nothing
        End If

        Dim o As Object = reader.GetValue(ordinal)
        If TypeOf (o) Is String Then
            Dim s As String = CType(o, String)
            ' Empty strings are NOT converted to null
            Select Case s.ToUpperInvariant
                Case "TRUE", "YES", "1"
                    Return True
            End Select
        ElseIf TypeOf (o) Is Boolean Then
            Return CType(o, Boolean)
        ElseIf o.ToString = "1" Then
            Return True
        End If
        Return False
    End Function
End Class
