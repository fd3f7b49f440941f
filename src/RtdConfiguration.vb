Imports System.Configuration
Imports System.Reflection
Imports System.IO

Friend NotInheritable Class RtdConfiguration
    ''' <summary>
    ''' Only shared members are used, and the private constructor keeps the class from being
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Property AppCultureInfo As Globalization.CultureInfo
    Friend Shared Property SkipDownload As Boolean = False
    Friend Shared Property TraceDownload As Boolean = False
    ''' <summary>
    ''' This value remains when RefreshTimerInterval is absent from the config, because
    ''' LoadConfiguration passes the current value to GetInteger as the fallback.
    ''' </summary>
    Friend Shared Property RefreshTimerInterval As Integer = 2000
    Friend Shared Property DataCacheDirectory As String
    Friend Shared Property DataProviderDirectory As String
    Friend Shared Property LogFileName As String
    Friend Shared Property YahooConsumerKey As String
    Friend Shared Property YahooConsumerSecret As String
    Friend Shared Property TimeZone As TimeZoneInfo

    Friend Shared Sub LoadConfiguration()
        ' CodeBase is a file URI and LocalPath turns it into a file system path. For example, an
        ' assembly at C:\App\Rtd.dll yields C:\App\Rtd.dll.config.
        Dim appFullName As New Uri(Assembly.GetExecutingAssembly().CodeBase)
        LoadConfiguration(appFullName.LocalPath & ".config")
    End Sub

    Friend Shared Sub LoadConfiguration(ByVal fileName As String)
        Dim appPath As String = Path.GetDirectoryName(fileName)
        ' Set before the configuration is opened, so providers are still looked up next to the
        ' assembly when the config file is missing or invalid.
        DataProviderDirectory = Path.Combine(appPath, "DataProviders")
        ' Created first because both a relative log file name and the default data cache are
        ' placed inside this folder.
        Dim LocalPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Galtario\RealTimeToExcel")
        CreateDirectoryIfNotExist(LocalPath)
        Try
            Dim exeConfigurationFileMap As New ExeConfigurationFileMap()
            exeConfigurationFileMap.ExeConfigFilename = fileName
            Dim config As Configuration = ConfigurationManager.OpenMappedExeConfiguration(exeConfigurationFileMap, ConfigurationUserLevel.None)
            Dim settings As KeyValueConfigurationCollection = config.AppSettings.Settings
            Dim appCulture As String = ConfigurationHelper.GetString(settings, "appCulture", Nothing)
            ' An empty or unknown culture name falls back to the current culture, so
            ' LocalizationManager.Load below is always given a culture.
            If String.IsNullOrEmpty(appCulture) Then
                AppCultureInfo = Globalization.CultureInfo.CurrentCulture
            Else
                Try
                    AppCultureInfo = Globalization.CultureInfo.GetCultureInfo(appCulture)
                Catch ex As Globalization.CultureNotFoundException
                    AppCultureInfo = Globalization.CultureInfo.CurrentCulture
                End Try
            End If
            LocalizationManager.Load("RealTimeToExcel", AppCultureInfo)
            RefreshTimerInterval = ConfigurationHelper.GetInteger(settings, "RefreshTimerInterval", RefreshTimerInterval)
            DataCacheDirectory = ConfigurationHelper.GetString(settings, "DataCacheDirectory", Nothing)
            YahooConsumerKey = ConfigurationHelper.GetString(settings, "YahooConsumerKey", Nothing)
            YahooConsumerSecret = ConfigurationHelper.GetString(settings, "YahooConsumerSecret", Nothing)
            SkipDownload = ConfigurationHelper.GetBoolean(settings, "SkipDownload", False)
            ' The helper's Boolean result picks between the TimeZone it was handed, which it may
            ' fill in by reference, and the local time zone. A missing setting is passed as empty
            ' text.
            TimeZone = If(TimeZoneHelper.ParseToTimeZoneInfo(ConfigurationHelper.GetString(settings, "TimeZone", ""), TimeZone),
                          TimeZone, TimeZoneInfo.Local)
            TraceDownload = ConfigurationHelper.GetBoolean(settings, "TraceDownload", False)
            If TraceDownload Then
                ' A relative name is placed under the local Galtario\RealTimeToExcel folder.
                LogFileName = ConfigurationHelper.GetString(settings, "LogFilename", Nothing)
                If String.IsNullOrEmpty(LogFileName) = False Then
                    ' Path.Combine returns a rooted LogFilename unchanged, so an absolute path is
                    ' used as given.
                    LogFileName = Path.Combine(LocalPath, LogFileName)
                    Dim logInitError As String = Nothing
                    ' Each load deletes the previous log so that tracing starts a fresh file. A
                    ' failure is held in logInitError instead of being reported, since no file
                    ' listener exists yet.
                    If File.Exists(LogFileName) Then
                        Try
                            File.Delete(LogFileName)
                        Catch ex As System.IO.IOException
                            logInitError = ex.Message
                        Catch ex As System.UnauthorizedAccessException
                            logInitError = ex.Message
                        Catch ex As System.ArgumentException
                            logInitError = ex.Message
                        Catch ex As System.NotSupportedException
                            logInitError = ex.Message
                        End Try
                    End If
                    Try
                        ' The file listener is added only when the collection is empty or starts
                        ' with the default listener. If some other listener sits first, no log
                        ' file is opened.
                        If Trace.Listeners.Count = 0 OrElse TypeOf (Trace.Listeners(0)) Is DefaultTraceListener Then
                            Dim dailyListener As New TextWriterTraceListener(LogFileName)
                            Trace.Listeners.Add(dailyListener)
                        End If
                    Catch ex As ArgumentNullException
                    End Try
                    ' Written after the listener is added so that the deletion failure reaches the
                    ' log.
                    If String.IsNullOrEmpty(logInitError) = False AndAlso TraceDownload Then
                        RtdTrace.WriteLine(logInitError)
                    End If
                End If
            End If
        Catch ex As System.Configuration.ConfigurationErrorsException
        End Try
        ' Placed after the Try, so the default applies both when the setting is missing and when
        ' the config file could not be read.
        If String.IsNullOrEmpty(DataCacheDirectory) Then
            DataCacheDirectory = Path.Combine(LocalPath, "DataCache")
        End If
        CreateDirectoryIfNotExist(DataCacheDirectory)
    End Sub

    ''' <summary>
    ''' Creation failures are ignored. Callers carry on, and the folder may then be missing for
    ''' later file operations.
    ''' </summary>
    Friend Shared Sub CreateDirectoryIfNotExist(ByVal path As String)
        If System.IO.Directory.Exists(path) = False Then
            Try
                Directory.CreateDirectory(path)
            Catch ex As System.IO.IOException
            Catch ex As System.UnauthorizedAccessException
            Catch ex As System.ArgumentException
            Catch ex As System.NotSupportedException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' For a table named Quotes, a Quotes.dll in DataProviderDirectory is loaded as its provider
    ''' and its settings come from Quotes.dll.config. Without the DLL, the settings come from
    ''' Quotes.config.
    ''' </summary>
    Friend Shared Sub LoadTableConfiguration(ByVal table As RtdTable)
        Dim dataProviderBase As String = Path.Combine(DataProviderDirectory, table.TableName & ".dll")
        If (File.Exists(dataProviderBase)) Then
            table.DataProvider = LoadAssembly(Of IDataProvider)(dataProviderBase)
        Else
            dataProviderBase = Path.Combine(DataProviderDirectory, table.TableName)
        End If
        Dim configFileName As String = dataProviderBase & ".config"
        ' Without a config file the table keeps its current values, and a loaded provider never
        ' gets its Initialize call.
        If (File.Exists(configFileName) = False) Then Return
        ' A table with no provider gets a 5-second refresh before the settings are read, so that
        ' value becomes the fallback for RefreshInterval.
        If table.DataProvider Is Nothing Then
            table.RefreshInterval = New TimeSpan(0, 0, 5)
        End If
        Try
            Dim exeConfigurationFileMap As New ExeConfigurationFileMap()
            exeConfigurationFileMap.ExeConfigFilename = configFileName
            Dim config As Configuration = ConfigurationManager.OpenMappedExeConfiguration(exeConfigurationFileMap, ConfigurationUserLevel.None)
            Dim settings As KeyValueConfigurationCollection = config.AppSettings.Settings
            ' Each setting falls back to the table's current value, so only keys present in the
            ' file change the table.
            table.NextRequestDelay = ConfigurationHelper.GetInteger(settings, "NextRequestDelay", table.NextRequestDelay)
            table.RefreshInterval = ConfigurationHelper.GetTimeSpan(settings, "RefreshInterval", table.RefreshInterval)
            table.DataStartTime = ConfigurationHelper.GetTimeSpan(settings, "DataStartTime", table.DataStartTime)
            table.DataEndTime = ConfigurationHelper.GetTimeSpan(settings, "DataEndTime", table.DataEndTime)
            table.LoadEndTime = ConfigurationHelper.GetTimeSpan(settings, "LoadEndTime", table.LoadEndTime)
            table.LoadOnSaturday = ConfigurationHelper.GetInteger(settings, "LoadOnSaturday", table.LoadOnSaturday)
            table.LoadOnSunday = ConfigurationHelper.GetInteger(settings, "LoadOnSunday", table.LoadOnSunday)
            Dim authProviderName As String = ConfigurationHelper.GetString(settings, "AuthProvider", Nothing)
            ' Only the value Yahoo, in any letter case, sets an auth provider. Any other value
            ' leaves AuthProvider as it was.
            If String.Equals(authProviderName, "Yahoo", StringComparison.OrdinalIgnoreCase) Then
                table.AuthProvider = RtdTable.AuthProviders.Yahoo
            End If
            ' A table with a provider returns here, so DefaultSchema and connection strings apply
            ' only to tables without one. Only IDataProvider2 providers receive the cache
            ' directory and DataSource, in a dictionary whose keys ignore case.
            If table.DataProvider IsNot Nothing Then
                If TypeOf table.DataProvider Is IDataProvider2 Then
                    Dim dataProviderParameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    dataProviderParameters.Add("DataCacheDirectory", DataCacheDirectory)
                    dataProviderParameters.Add("DataSource", ConfigurationHelper.GetString(settings, "DataSource", Nothing))
                    CType(table.DataProvider, IDataProvider2).Initialize(dataProviderParameters)
                End If
                Return
            End If
            table.DefaultSchema = ConfigurationHelper.GetString(settings, "DefaultSchema", Nothing)
            Dim connectionStrings As System.Configuration.ConnectionStringsSection = config.ConnectionStrings
            For Each connSetting As System.Configuration.ConnectionStringSettings In connectionStrings.ConnectionStrings
                ' Takes only the first entry that the provider's own file holds, not one inherited
                ' from machine.config. Any later entries are ignored.
                If connSetting.ElementInformation.IsPresent Then
                    table.ProviderName = connSetting.ProviderName
                    table.ConnectionString = connSetting.ConnectionString
                    Exit For
                End If
            Next
        Catch ex As System.Configuration.ConfigurationErrorsException
            ' Settings assigned before the configuration error stay on the table.
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Returns an instance of the first exported type that implements an interface with T's full
    ''' name, created through its parameterless constructor. No match, a load failure, a missing
    ''' constructor or an exception inside the constructor each yields Nothing.
    ''' </summary>
    Private Shared Function LoadAssembly(Of T)(ByVal filename As String) As T
        If Not File.Exists(filename) Then Return Nothing
        Try
            Dim typeName As String = GetType(T).FullName
            For Each exportedType As System.Type In System.Reflection.Assembly.LoadFrom(filename).GetExportedTypes()
                ' Matching is by interface name, so a type qualifies when it implements any
                ' interface whose full name equals T's.
                If Not exportedType.GetInterface(typeName) Is Nothing Then
                    Return CType(Activator.CreateInstance(exportedType), T)
                End If
            Next
            Return Nothing
        Catch ex As System.IO.FileNotFoundException
        Catch ex As System.IO.FileLoadException
        Catch ex As System.BadImageFormatException
        Catch ex As System.Security.SecurityException
        Catch ex As System.Reflection.TargetInvocationException
        Catch ex As System.MissingMethodException
        End Try
        Return Nothing
    End Function
End Class
