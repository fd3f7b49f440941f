' Works out which kind of database server a provider name and connection string point to, as a
' DbServerType value. GetServerType first settles the provider family, inferring OleDb or Odbc
' from keys in the connection string when no provider name is given. It then dispatches: OleDb
' strings are read from their Provider term, and ODBC strings from their Driver term, falling back
' to a DSN lookup that feeds the resolved driver name back into the ODBC parser. Any other
' provider is matched on its name alone. GetTerm is the shared helper that pulls one key's value
' out of a connection string.
Imports System.Globalization
#If Not NoDatabase Then
Imports System.Data.OleDb
Imports System.Data.Odbc
#End If

Public NotInheritable Class DbServerFinder
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the value that follows the first case-insensitive occurrence of name anywhere in s,
    ''' or an empty string. Example: for "Driver={SQL Server};Server=x" and "Driver=", the remainder
    ''' starts with "{", the closing brace is at index 11, and the result is "SQL Server".
    ''' </summary>
    <DebuggerStepThrough()> _
    Private Shared Function GetTerm(
        ByVal s As String,
        ByVal name As String) As String

        ' A missing string holds no name
        If String.IsNullOrEmpty(s) Then Return String.Empty
        ' Find name in includes case insensitive search
        Dim ix As Integer = s.IndexOf(name, StringComparison.OrdinalIgnoreCase)
        ' The key is absent, so there is no value to return.
        If ix < 0 Then Return String.Empty
        ' Trimming removes spaces between the "=" and the value, so the first-character delimiter
        ' checks below see the real opening character.
        s = s.Substring(ix + name.Length).Trim()
        If String.IsNullOrEmpty(s) Then Return String.Empty
        ' Remove delimeters
        If s.Substring(0, 1) = """" Then
            ' Quote, look for a closing quote
            If s.Length = 1 OrElse s.IndexOf(""""c, 1) < 0 Then
                ' An opening quote with no closing quote yields an empty string rather than a
                ' partial value.
                Return String.Empty
            End If
            s = s.Substring(1, s.IndexOf(""""c, 1) - 1).Trim()
        ElseIf s.Substring(0, 1) = "{" Then
            ' Curly brace, look for a closing one
            If s.Length = 1 OrElse s.IndexOf("}"c, 1) < 0 Then
                Return String.Empty
            End If
            s = s.Substring(1, s.IndexOf("}"c, 1) - 1).Trim()
        Else
            ' No delimeters, find next semicolon
            If s.IndexOf(";"c) >= 0 Then
                ' An undelimited value runs up to the next semicolon, or to the end of the string
                ' if there is none; for "DSN=a;UID=b" the result is "a".
                s = s.Substring(0, s.IndexOf(";"c)).Trim()
            End If
        End If

        ' A trailing quote left on an undelimited value is dropped.
        If s.EndsWith("""", StringComparison.Ordinal) Then
            s = s.Substring(0, s.Length - 1).Trim()
        End If

        Return s

    End Function

#If Not NoDatabase Then

    Private Shared Sub ParseOleDbString(
    ByVal connectionString As String,
    ByRef serverType As DbServerType)

        ' The OleDb provider name is matched by prefix, case-insensitively, so versioned names
        ' such as "SQLNCLI11" still match.
        Dim s As String = GetTerm(connectionString, "Provider=")
        If String.IsNullOrEmpty(s) Then
            serverType = DbServerType.Unknown
        ElseIf s.StartsWith("SQLOLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
        ElseIf s.StartsWith("SQLNCLI", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
        ElseIf s.StartsWith("ORAOLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.Oracle
        ElseIf s.StartsWith("MSDAORA", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.Oracle
        ElseIf s.StartsWith("IBMDADB2", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.DB2
        ElseIf s.StartsWith("DB2OLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.DB2
        ElseIf s.StartsWith("MICROSOFT.SQLSERVER.CE.OLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServerCE
        Else
            serverType = DbServerType.Unknown
        End If
    End Sub

    Private Shared Sub ParseOdbcString(
        ByVal connectionString As String,
        ByRef serverType As DbServerType)

        ' The ODBC driver name is also matched by prefix; with no Driver term, the server type
        ' comes from the DSN instead.
        Dim s As String = GetTerm(connectionString, "Driver=")
        If String.IsNullOrEmpty(s) Then
            ParseDsnString(connectionString, serverType)

        ElseIf s.StartsWith("SQL SERVER", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
        ElseIf s.StartsWith("MICROSOFT ODBC FOR ORACLE", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.Oracle
        ElseIf s.StartsWith("IBM DB2 ODBC DRIVER", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.DB2
        ElseIf s.StartsWith("MySQL ODBC", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.MySql
        Else
            ' For an unrecognised driver name, the name is resolved to its driver file. Only a
            ' file containing SQORA32.DLL maps to a known type.
            Dim driverFile As String = OdbcTools.OdbcDriverFile(s)
            If String.IsNullOrEmpty(driverFile) Then
                serverType = DbServerType.Unknown
            ElseIf driverFile.ToUpper(CultureInfo.InvariantCulture).Contains("SQORA32.DLL") Then
                serverType = DbServerType.Oracle
            Else
                serverType = DbServerType.Unknown
            End If
        End If
    End Sub

    Private Shared Sub ParseDsnString(
        ByVal connectionString As String,
        ByRef serverType As DbServerType)

        ' The DSN's configured driver is wrapped as "Driver=name" and parsed again. A non-empty
        ' driver name therefore takes the driver branch of ParseOdbcString.
        Dim s As String = GetTerm(connectionString, "DSN=")
        Dim driverName As String = OdbcTools.DsnDriver(s)
        If String.IsNullOrEmpty(driverName) Then
            serverType = DbServerType.Unknown
        Else
            ParseOdbcString("Driver=" & driverName, serverType)
        End If
    End Sub

#End If

    Private Shared Sub ParseNetString(
        ByVal providerName As String,
        ByRef serverType As DbServerType)

        ' Matches are substring tests, checked in this order, so the first listed namespace found
        ' in the provider name wins.
        If providerName.IndexOf("System.Data.SqlClient", StringComparison.OrdinalIgnoreCase) >= 0 Then
            serverType = DbServerType.SqlServer
        ElseIf providerName.IndexOf("System.Data.SqlServerCe", StringComparison.OrdinalIgnoreCase) >= 0 Then
            serverType = DbServerType.SqlServerCE
        ElseIf providerName.IndexOf("MySql.Data.MySqlClient", StringComparison.OrdinalIgnoreCase) >= 0 Then
            serverType = DbServerType.MySql
        ElseIf providerName.IndexOf("Oracle.DataAccess.Client", StringComparison.OrdinalIgnoreCase) >= 0 Then
            serverType = DbServerType.Oracle
        ElseIf providerName.IndexOf("IBM.Data.DB2", StringComparison.OrdinalIgnoreCase) >= 0 Then
            serverType = DbServerType.DB2
        ElseIf providerName.IndexOf("NuoDb.Data.Client", StringComparison.OrdinalIgnoreCase) >= 0 Then
            serverType = DbServerType.NuoDB
        Else
            serverType = DbServerType.Unknown
        End If
    End Sub

    Friend Shared Function GetServerType(
        ByVal providerName As String,
        ByVal connectionString As String) As DbServerType

        ' Check that at least one parameter is provided
        If String.IsNullOrEmpty(providerName) AndAlso String.IsNullOrEmpty(connectionString) Then
            ' NotInitialized means there was nothing to inspect, which is kept apart from Unknown,
            ' meaning an unrecognised provider.
            Return DbServerType.NotInitialized
        End If

        ' Attempt to resolve the provider type
        If String.IsNullOrEmpty(providerName) Then
            ' "Provider=" is tested first, so a string holding both Provider and Driver keys is
            ' treated as OleDb.
            If connectionString.IndexOf("Provider=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                providerName = "System.Data.OleDb"
            ElseIf connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                providerName = "System.Data.Odbc"
            ElseIf connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                providerName = "System.Data.Odbc"
            Else
                ' A connection string with none of these keys cannot be classified, so no parsing
                ' is attempted.
                Return DbServerType.NotInitialized
            End If
        End If

        ' Attempt to resolve the server type
        Dim serverType As DbServerType = DbServerType.NotInitialized

        If providerName.IndexOf("System.Data.OleDb", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ParseOleDbString(connectionString, serverType)

        ElseIf providerName.IndexOf("System.Data.Odbc", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ParseOdbcString(connectionString, serverType)

        Else
            ' Managed providers are identified by provider name only, and the connection string is
            ' not read.
            ParseNetString(providerName, serverType)
        End If

        Return serverType

    End Function
End Class
