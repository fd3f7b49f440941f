' Reads typed settings from .NET configuration files and falls back to a caller-supplied default
' when a key is absent or its text will not convert. There are two sources: the config file beside
' the executing assembly, which the Assembly* methods open as a mapped exe configuration, and the
' running executable's own configuration, which the overloads without a Configuration argument
' open. Typed readers first fetch the raw string with a Nothing default, so a missing key reaches
' ParseInteger or ParseBoolean as Nothing. Nothing is cached, so each of those calls reopens its
' file.
Imports System.Globalization
Imports System.Configuration
Imports System.IO
Imports System.Reflection

Friend NotInheritable Class ConfigurationHelper

    Private Sub New()
        ' no instances of this class should be created
    End Sub
    ''' <summary>
    ''' CodeBase is a URI, so LocalPath turns it into a file-system path before ".config" is
    ''' appended. For example, C:\app\Lib.dll becomes C:\app\Lib.dll.config.
    ''' </summary>
    Friend Shared Function GetAssemblyConfiguration() As Configuration
        Dim executingAssemblyFilePath As Uri = New Uri(Assembly.GetExecutingAssembly().CodeBase)
        Dim fileMap As New ExeConfigurationFileMap()
        fileMap.ExeConfigFilename = executingAssemblyFilePath.LocalPath + ".config"
        Dim config As Configuration = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None)
        Return config
    End Function
    Friend Shared Function GetAssemblySettingsString(name As String, defaultValue As String) As String
        Dim config As Configuration = GetAssemblyConfiguration()
        Return GetAppSettingsString(config, name, defaultValue)
    End Function
    Friend Shared Function GetAssemblySettingsInteger(name As String, defaultValue As Integer) As Integer
        ' Passing Nothing here lets ParseInteger recognise a missing key and return the Integer
        ' default.
        Dim s As String = GetAssemblySettingsString(name, Nothing)
        Return ParseInteger(s, defaultValue)
    End Function
    Friend Shared Function GetAssemblySettingsBoolean(name As String, defaultValue As Boolean) As Boolean
        Dim s As String = GetAssemblySettingsString(name, Nothing)
        Return ParseBoolean(s, defaultValue)
    End Function

    ''' <summary>
    ''' Text such as "12.5" or "abc" fails TryParse and gives defaultValue rather than throwing.
    ''' </summary>
    Private Shared Function ParseInteger(s As String, defaultValue As Integer) As Integer
        If s Is Nothing Then Return defaultValue
        Dim value As Integer
        If Integer.TryParse(s, value) Then
            Return value
        Else
            Return defaultValue
        End If
    End Function
    ''' <summary>
    ''' "True" or "False" in any letter case is tried first. Failing that, integer text counts: "3"
    ''' gives True, while "0" and "-1" give False. Any other text gives defaultValue.
    ''' </summary>
    Friend Shared Function ParseBoolean(s As String, defaultValue As Boolean) As Boolean
        If s Is Nothing Then Return defaultValue
        Dim value As Boolean
        If Boolean.TryParse(s, value) Then
            Return value
        Else
            Dim intValue As Integer
            If Integer.TryParse(s, intValue) Then
                Return intValue > 0
            Else
                Return defaultValue
            End If
        End If
    End Function
    Friend Shared Function GetAppSettingsString(config As Configuration, name As String, defaultValue As String) As String
        Dim settings As AppSettingsSection = config.AppSettings
        Dim element As KeyValueConfigurationElement = settings.Settings(name)
        ' A present key whose Value is Nothing is treated like a missing key.
        If element Is Nothing OrElse element.Value Is Nothing Then
            Return defaultValue
        Else
            Return element.Value
        End If
    End Function
    Friend Shared Function GetAppSettingsString(name As String, defaultValue As String) As String
        ' This opens the running executable's configuration, not this assembly's file, so a
        ' library reads its host's settings here.
        Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Return GetAppSettingsString(config, name, defaultValue)
    End Function
    Friend Shared Function GetAppSettingsInteger(config As Configuration, name As String, defaultValue As Integer) As Integer
        Dim s As String = GetAppSettingsString(config, name, Nothing)
        Return ParseInteger(s, defaultValue)
    End Function
    Friend Shared Function GetAppSettingsInteger(name As String, defaultValue As Integer) As Integer
        Dim s As String = GetAppSettingsString(name, Nothing)
        Return ParseInteger(s, defaultValue)
    End Function
    Friend Shared Function GetAppSettingsBoolean(config As Configuration, name As String, defaultValue As Boolean) As Boolean
        Dim s As String = GetAppSettingsString(config, name, Nothing)
        Return ParseBoolean(s, defaultValue)
    End Function
    Friend Shared Function GetAppSettingsBoolean(name As String, defaultValue As Boolean) As Boolean
        Dim s As String = GetAppSettingsString(name, Nothing)
        Return ParseBoolean(s, defaultValue)
    End Function
    ''' <summary>
    ''' Unlike GetAppSettingsString, this returns a present element's Nothing Value as Nothing
    ''' rather than as the default.
    ''' </summary>
    Friend Shared Function GetString(settings As KeyValueConfigurationCollection, name As String, defaultValue As String) As String
        Try
            Dim element As KeyValueConfigurationElement = settings(name)
            If element Is Nothing Then
                Return defaultValue
            Else
                Return element.Value
            End If
        Catch ex As FormatException
            Return defaultValue
        End Try
    End Function
    Friend Shared Function GetInteger(settings As KeyValueConfigurationCollection, name As String, defaultValue As Integer) As Integer
        Try
            Dim element As KeyValueConfigurationElement = settings(name)
            If element Is Nothing Then
                Return defaultValue
            Else
                ' Non-numeric text throws FormatException, which the Catch maps to the default. A
                ' Nothing Value converts to 0.
                Return Convert.ToInt32(element.Value, CultureInfo.InvariantCulture)
            End If
        Catch ex As FormatException
            Return defaultValue
        End Try
    End Function
    Friend Shared Function GetBoolean(settings As KeyValueConfigurationCollection, name As String, defaultValue As Boolean) As Boolean
        Try
            Dim element As KeyValueConfigurationElement = settings(name)
            If element Is Nothing Then
                Return defaultValue
            Else
                ' Convert.ToBoolean accepts only "True" or "False", so "1" throws FormatException
                ' and yields the default, unlike ParseBoolean.
                Return Convert.ToBoolean(element.Value, CultureInfo.InvariantCulture)
            End If
        Catch ex As FormatException
            Return defaultValue
        End Try
    End Function
    Friend Shared Function GetTimeSpan(settings As KeyValueConfigurationCollection, name As String, defaultValue As TimeSpan) As TimeSpan
        Dim element As KeyValueConfigurationElement = Nothing
        Try
            element = settings(name)
            If element Is Nothing OrElse element.Value Is Nothing Then
                Return defaultValue
            Else
                Dim ts As TimeSpan
                ' A TimeSpan form is tried first, so "01:30:00" gives 90 minutes. Otherwise a
                ' date/time such as "2:30 PM" is parsed and only its time of day, 14:30, is kept.
                If TimeSpan.TryParse(element.Value, CultureInfo.InvariantCulture, ts) Then
                    Return ts
                End If
                Dim dt As Date
                If Date.TryParse(element.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                    Return dt.TimeOfDay
                End If
                Return defaultValue
            End If
        Catch ex As FormatException
            Return defaultValue
        End Try
    End Function
    ''' <summary>
    ''' The "appCulture" key comes from the executable's configuration. An empty value or an unknown
    ''' culture name falls back to the current culture.
    ''' </summary>
    Friend Shared Function GetAppCulture() As CultureInfo
        Const appCultureAppSettings As String = "appCulture"
        Dim appCulture As String = GetAppSettingsString(appCultureAppSettings, Nothing)
        If String.IsNullOrEmpty(appCulture) Then
            Return CultureInfo.CurrentCulture
        Else
            Try
                Return CultureInfo.GetCultureInfo(appCulture)
            Catch ex As CultureNotFoundException
                Return CultureInfo.CurrentCulture
            End Try
        End If
    End Function
    Friend Shared Function GetLocalConfigurationFileName() As String
        ' This is based on the process's current directory rather than the assembly's folder.
        Return Path.Combine(Environment.CurrentDirectory, Path.GetFileName(Assembly.GetExecutingAssembly.Location) + ".config")
    End Function
    Friend Shared Function GetConfigurationFileName() As String
        Return Assembly.GetExecutingAssembly.Location + ".config"
    End Function
    Friend Shared Function GetUserConfigurationFileName(ByVal appRoot As String) As String
        ' appRoot is concatenated without a separator, so it needs a trailing backslash. For
        ' example, "MyApp\" with Lib.dll gives <LocalApplicationData>\MyApp\Lib.dll.config.
        Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\" + appRoot + Path.GetFileName(Assembly.GetExecutingAssembly.Location) + ".config"
    End Function
End Class
