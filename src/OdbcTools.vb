' Reads connection settings for a named ODBC data source from the Windows registry, and some
' lookups fall back to a db2cli.ini file in the user profile. The Dsn lookups strip an optional
' "DSN=" prefix, then try candidate value names in order. The current-user ODBC.INI key is read
' before the local-machine one, and ini reads go through GetPrivateProfileString. All functions
' are Shared, and the empty private constructor keeps the class from being instantiated.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Win32

''' <summary>ODBC support functions.  Particularly for getting ODBC
''' driver information.</summary>
Friend NotInheritable Class OdbcTools
    ' ------------------------------------------------------------------------ '
    ' Constant definitions
    Private Const MAX_ENTRY As Int32 = 32768           ' Max value for api calls

    ' ------------------------------------------------------------------------ '
    ' Constructors
    Private Sub New()
    End Sub

    ' ------------------------------------------------------------------------ '
    ' Functions
    Friend Shared Function DsnServer(dsnName As String) As String
        ' DBAlias appears in this list and in the one in DsnDatabase, so a DSN that sets only
        ' DBAlias reports the same value for server and database.
        Return DsnProperty(dsnName, "Server", "DBAlias", "DBQ", "ServerName", "Hostname") 'MySql DBAlias
    End Function

    Friend Shared Function DsnDatabase(dsnName As String) As String
        Return DsnProperty(dsnName, "Database", "DBAlias", "Initial Catalog")   'MySql DBAlias
    End Function

    Friend Shared Function DsnIntegratedSecurity(dsnName As String) As Boolean
        Dim securityString As String
        For Each key In New String() {"Trusted_Connection", "Integrated Security"}
            securityString = DsnRegistryProperty(dsnName, key)

            If (securityString IsNot Nothing AndAlso securityString.Length > 0) Then
                ' The first key with a non-empty value decides: YES, True or T in any case give
                ' True, and any other value gives False without checking the remaining key.
                ' Nothing is read from db2cli.ini here.
                If (String.Equals(securityString, "YES", StringComparison.OrdinalIgnoreCase) Or _
                    String.Equals(securityString, "True", StringComparison.OrdinalIgnoreCase) Or _
                    String.Equals(securityString, "T", StringComparison.OrdinalIgnoreCase)) Then
                    Return True
                Else
                    Return False
                End If
            End If
        Next
        Return False
    End Function

    Friend Shared Function DsnUserName(dsnName As String) As String
        Return DsnProperty(dsnName, "UID", "User ID", "UserID", "UserName", "LastUser")
    End Function

    Friend Shared Function DsnPassword(dsnName As String) As String
        Dim passwd As String
        ' Registry values come first. Only when neither is set is db2cli.ini read for PWD, which
        ' gives Nothing if the file is absent and an empty string if the key is absent.
        For Each key In New String() {"PWD", "Password"}
            passwd = DsnRegistryProperty(dsnName, key)

            If (passwd IsNot Nothing AndAlso passwd.Length > 0) Then
                Return passwd
            End If
        Next

        Return DsnDB2Property(dsnName, "PWD")
    End Function

    ''' <summary>
    ''' Every name is tried against the registry before any ini lookup, so a registry hit for a
    ''' later name beats an ini hit for an earlier one. Empty values count as not found.
    ''' </summary>
    Friend Shared Function DsnProperty(dsnName As String, ParamArray propertyNames() As String) As String
        If (dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase)) Then
            dsnName = dsnName.Substring(4)
        End If

        Dim [property] As String
        For Each key In propertyNames
            [property] = DsnRegistryProperty(dsnName, key)

            If ([property] IsNot Nothing AndAlso [property].Length > 0) Then
                Return [property]
            End If
        Next

        ' If not found, check db2cli.ini (if file exists)
        Dim iniFilePath As String = DB2IniFile()
        If (String.IsNullOrEmpty(iniFilePath)) Then
            Return Nothing
        End If

        For Each key In propertyNames
            ' The DSN name serves as the ini section and the property name as the key.
            [property] = IniReadString(iniFilePath, dsnName, key, Nothing)
            If (Not String.IsNullOrEmpty([property])) Then
                Return [property]
            End If
        Next

        ' Return null(Nothing) if not found anywhere
        Return Nothing
    End Function

    Friend Shared Function DsnRegistryProperty(dsnName As String, propertyName As String) As String
        Dim propertyValue As String
        If (dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase)) Then
            dsnName = dsnName.Substring(4)
        End If

        ' A user-level DSN wins over a machine-level one with the same name; HKEY_LOCAL_MACHINE is
        ' read only when the user value is missing or empty. Registry.GetValue yields Nothing when
        ' the key does not exist.
        propertyValue = CType(Registry.GetValue("HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\" & dsnName, propertyName, Nothing), String)
        If (String.IsNullOrEmpty(propertyValue)) Then
            propertyValue = CType(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" & dsnName, propertyName, Nothing), String)
        End If

        Return propertyValue
    End Function

    Friend Shared Function DsnDB2Property(dsnName As String, propertyName As String) As String
        If (dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase)) Then
            dsnName = dsnName.Substring(4)
        End If
        Dim iniFilePath As String = DB2IniFile()
        If (String.IsNullOrEmpty(iniFilePath)) Then
            Return Nothing
        End If

        Return IniReadString(iniFilePath, dsnName, propertyName, Nothing)
    End Function

    Friend Shared Function DB2IniFile() As String
        ' Only the user profile folder is searched; if the file is absent, every ini fallback is
        ' skipped.
        Dim iniFile As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\db2cli.ini"
        If (File.Exists(iniFile)) Then
            Return iniFile
        Else
            Return Nothing
        End If
    End Function

    Friend Shared Function DsnDriver(dsnName As String) As String
        ' Unlike the other functions, this one handles a Nothing or empty name by returning
        ' Nothing. Under ODBC Data Sources, the value named after the DSN holds its driver name.
        If (String.IsNullOrEmpty(dsnName)) Then
            Return Nothing
        End If
        If (dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase)) Then
            dsnName = dsnName.Substring(4)
        End If
        Dim driverName As String = CType(Registry.GetValue("HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\ODBC Data Sources", dsnName, Nothing), String)
        If (String.IsNullOrEmpty(driverName)) Then
            driverName = CType(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources", dsnName, Nothing), String)
        End If
        Return driverName
    End Function

    Friend Shared Function OdbcDriverFile(dsnName As String) As String
        If (dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase)) Then
            dsnName = dsnName.Substring(4)
        End If
        ' The name is used as a subkey of ODBCINST.INI, so this expects a driver name such as
        ' DsnDriver returns. The Wow6432Node path covers drivers registered in the 32-bit registry
        ' view.
        Dim driverFile As String = CType(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\" & dsnName, "Driver", Nothing), String)
        If (String.IsNullOrEmpty(driverFile)) Then
            driverFile = CType(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\ODBC\ODBCINST.INI\" & dsnName, "Driver", Nothing), String)
        End If
        Return driverFile
    End Function

    Private Shared Function IniReadString(fileName As String, section As String, key As String, defVal As String) As String
        Dim iniString As New StringBuilder(MAX_ENTRY)
        ' Buffer capacity and nSize are both MAX_ENTRY, so the API truncates longer values; it
        ' returns the count of characters copied.
        Dim size = NativeMethods.GetPrivateProfileString(section, key, defVal, iniString, MAX_ENTRY, fileName)
        ' A zero count, as when the key is missing and defVal is Nothing, gives String.Empty
        ' rather than Nothing.
        If (size = 0) Then
            Return String.Empty
        End If
        Return iniString.ToString()
    End Function

    '  Import Win API functions
    Private NotInheritable Class NativeMethods
        Private Sub New()
        End Sub

        ''' <summary>
        ''' CharSet.Unicode binds to the wide-character export, matching the .NET strings passed in.
        ''' </summary>
        <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileString", CharSet:=CharSet.Unicode)>
        Friend Shared Function GetPrivateProfileString(lpApplicationName As String, lpKeyName As String, lpDefault As String, lpReturnedString As StringBuilder, nSize As Integer, lpFileName As String) As Integer
        End Function
    End Class
End Class
