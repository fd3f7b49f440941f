''' <summary>
''' Reads time zone settings.
''' </summary>
Friend NotInheritable Class TimeZoneHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Finds the zone whose id is text. Empty or unknown text gives False and leaves zone as it was.
    ''' </summary>
    Friend Shared Function ParseToTimeZoneInfo(ByVal text As String, ByRef zone As TimeZoneInfo) As Boolean
        If String.IsNullOrEmpty(text) Then Return False
        Try
            zone = TimeZoneInfo.FindSystemTimeZoneById(text.Trim())
            Return True
        Catch ex As TimeZoneNotFoundException
        Catch ex As InvalidTimeZoneException
        End Try
        Return False
    End Function
End Class
