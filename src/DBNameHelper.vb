''' <summary>
''' This class contains routines for processing Database object names.
''' </summary>
Friend NotInheritable Class DbNameHelper

    Private Sub New()
        ' no instances of this class should be created
    End Sub
#Region "Parsing connection strings"


    ''' <summary>
    ''' Keys are tried in order and the first non-empty value wins. The result is Nothing when none
    ''' is present.
    ''' </summary>
    Friend Shared Function GetServer(connectionString As String) As String
        Dim s As String = Nothing
        For Each name As String In New String() {"Data Source=", "Server=", "Hostname="}
            s = GetTerm(connectionString, name)
            If Not String.IsNullOrEmpty(s) Then Return s
        Next
        Return Nothing
    End Function
    Friend Shared Function GetDatabase(connectionString As String) As String
        Dim s As String = Nothing
        For Each name As String In New String() {"Initial Catalog=", "AttachDBFilename=", "Database="}
            s = GetTerm(connectionString, name)
            If Not String.IsNullOrEmpty(s) Then Return s
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Extracts one term from a connection string. Checks for quoted and braced strings. Must be ruthlessly optimized.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Shared Function GetTerm(s As String, name As String) As String
        ' No terms start immediately after a semicolon, so we don't get false hits.
        Dim i As Integer = s.IndexOf(name, StringComparison.OrdinalIgnoreCase)
        ' Takes the first case-insensitive match anywhere in the string. An absent key gives an
        ' empty string, never Nothing.
        If i < 0 Then Return String.Empty
        s = s.Substring(i + name.Length).Trim
        If String.IsNullOrEmpty(s) Then Return String.Empty

        ' A quoted or braced value runs to the next closing mark, so Data Source="a;b" gives a;b.
        ' Any other value ends at the next semicolon or at the end of the string.
        Select Case s.Substring(0, 1)
            Case """"
                If s.Length = 1 OrElse s.IndexOf(""""c, 1) < 0 Then Return String.Empty
                s = s.Substring(1, s.IndexOf(""""c, 1) - 1).Trim
            Case "{"
                If s.Length = 1 OrElse s.IndexOf("}"c, 1) < 0 Then Return String.Empty
                s = s.Substring(1, s.IndexOf("}"c, 1) - 1).Trim
            Case Else
                If s.IndexOf(";"c) >= 0 Then
                    s = s.Substring(0, s.IndexOf(";"c)).Trim
                End If

        End Select

        ' remove extra quote
        If s.EndsWith("""", StringComparison.Ordinal) Then s = s.Substring(0, s.Length - 1).Trim
        Return s
    End Function

#End Region
#Region "Routines for parsing an 'Object' name"


    ''' <summary>
    ''' Splits at the first separator only. Schema keeps its delimiters: "[dbo].[T]" gives "[dbo]"
    ''' and "[T]", and "dbo." gives schema "dbo" and no name.
    ''' </summary>
    Friend Shared Sub SplitQueryObject(queryObject As String, ByRef schema As String, ByRef name As String)
        schema = Nothing
        name = Nothing
        If String.IsNullOrEmpty(queryObject) Then Return

        ' Figure out the separator. Look for quoted names first.
        ' This code doesn't feel completely robust, especially with strings like "[data.table]"
        Dim separator As String
        If queryObject.StartsWith("[", StringComparison.Ordinal) Then
            separator = "]."
        ElseIf queryObject.StartsWith("""", StringComparison.Ordinal) Then
            separator = """."
        ElseIf queryObject.StartsWith("`", StringComparison.Ordinal) Then
            separator = "`."
        Else
            If queryObject = "." Then Return
            separator = "."
        End If

        ' Searching from separator length minus one keeps the opening double quote at index 0 from
        ' being read as the closing one.
        Dim n As Integer = queryObject.IndexOf(separator, separator.Length - 1, StringComparison.Ordinal)
        If n < 0 Then
            name = queryObject
        ElseIf n = 0 Then
            ' ignore an extra schema name in the object name
            name = queryObject.Substring(separator.Length)
        ElseIf n + separator.Length = queryObject.Length Then
            schema = queryObject.Substring(0, n + separator.Length - 1)
        Else
            schema = queryObject.Substring(0, n + separator.Length - 1)
            name = queryObject.Substring(n + separator.Length)
        End If
    End Sub
    ''' <summary>
    ''' Drops the first and last characters when the first is a delimiter, without checking the
    ''' last. A single character is returned unchanged, so Substring never gets a negative length.
    ''' </summary>
    Friend Shared Function RemoveNameBrackets(name As String) As String
        If String.IsNullOrEmpty(name) Then Return name
        If name.Length = 1 Then Return name
        If name.StartsWith("[", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2)
        ElseIf name.StartsWith("""", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2)
        ElseIf name.StartsWith("`", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2)
        End If
        Return name
    End Function
    Public Shared Sub ParseQueryObject(queryObject As String, ByRef schema As String, ByRef name As String)
        schema = Nothing
        name = Nothing

        If String.IsNullOrEmpty(queryObject) Then Return
        Dim firstPart As String = Nothing
        Dim secondPart As String = Nothing
        Dim thirdPart As String = Nothing

        ' Split it into up to three pieces
        SplitQueryObject(queryObject, firstPart, secondPart)
        If firstPart Is Nothing OrElse secondPart Is Nothing Then
            ' There was only one part or it started with a '.' which we ignore
            schema = RemoveNameBrackets(firstPart)
            name = RemoveNameBrackets(secondPart)
        Else
            ' There were two or three parts
            SplitQueryObject(secondPart, secondPart, thirdPart)
            If String.IsNullOrEmpty(secondPart) Then
                schema = RemoveNameBrackets(firstPart)
            Else
                schema = RemoveNameBrackets(secondPart)
            End If
            ' This approach effectively discards extra parts (more than 3)
            name = RemoveNameBrackets(thirdPart)
        End If
    End Sub
    Public Shared Function GetObjectSchema(queryObject As String) As String
        If String.IsNullOrEmpty(queryObject) Then Return Nothing

        Dim schema As String = Nothing
        Dim name As String = Nothing
        ParseQueryObject(queryObject, schema, name)
        Return schema
    End Function

    Public Shared Function GetObjectName(queryObject As String) As String
        If String.IsNullOrEmpty(queryObject) Then Return Nothing

        Dim schema As String = Nothing
        Dim name As String = Nothing
        ParseQueryObject(queryObject, schema, name)
        Return name
    End Function

#End Region
End Class
