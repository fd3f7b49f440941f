' Acts as a setup installer class for the .NET installer framework. Commit first runs the base
' step, then passes /codebase to the regasm helper and calls CreateRegasmCmd, then adds Start Menu
' shortcuts. Uninstall runs the regasm helper with /unregister and removes those shortcuts before
' calling the base step. Install and Rollback only call the base class. Helper output and shortcut
' failures are written to the install log through LogMessage and are not raised, so setup carries
' on. CreateShortcuts and DeleteShortcuts must derive the same folder from the ProductName
' parameter, or uninstall leaves the shortcuts behind.
Imports System.IO
Imports RenlaLix.Galtario.Helpers

<System.ComponentModel.RunInstaller(True)> _
Public Class RegisterDLL
    Inherits System.Configuration.Install.Installer

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Logging is best effort. Context is Nothing when the installer runs without an install
    ''' context, and any exception from the log call is swallowed so that it cannot abort an install
    ''' step.
    ''' </summary>
    Friend Sub LogMessage(ByVal message As String)
        Try
            If Me.Context IsNot Nothing Then
                Me.Context.LogMessage(message)
            End If
        Catch ex As Exception
            'Can't log
        End Try
    End Sub

    <System.Security.Permissions.SecurityPermission( _
       System.Security.Permissions.SecurityAction.Demand)> _
    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)
    End Sub 'Install

    ''' <summary>
    ''' ProductName and ProductLanguage are read from the install context parameters only after the
    ''' base Commit and the regasm steps have finished.
    ''' </summary>
    <System.Security.Permissions.SecurityPermission( _
       System.Security.Permissions.SecurityAction.Demand)> _
    Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
        MyBase.Commit(savedState)
        Dim outputText As String = Nothing

        InstallerHelper.ExecuteRegasmCommand("/codebase", outputText)
        If Not String.IsNullOrEmpty(outputText) Then LogMessage(outputText)
        ' Cleared so that, if CreateRegasmCmd leaves the value untouched, the regasm output above
        ' is not logged a second time.
        outputText = Nothing
        InstallerHelper.CreateRegasmCmd(outputText)
        If Not String.IsNullOrEmpty(outputText) Then LogMessage(outputText)

        ' A parameter that was not supplied reads as Nothing. It then concatenates as empty text,
        ' and CreateShortcuts builds the folder \Galtario\\RealTimeToExcel.
        Dim productName As String = Context.Parameters("ProductName")
        Dim productLanguage As String = Context.Parameters("ProductLanguage")
        CreateShortcuts(productName, productLanguage)
    End Sub 'Commit

    <System.Security.Permissions.SecurityPermission( _
       System.Security.Permissions.SecurityAction.Demand)> _
    Public Overrides Sub Rollback(ByVal savedState As System.Collections.IDictionary)
        MyBase.Rollback(savedState)
    End Sub 'Rollback

    <System.Security.Permissions.SecurityPermission( _
       System.Security.Permissions.SecurityAction.Demand)> _
    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        Dim outputText As String = Nothing
        ' Unregistration and shortcut removal run before the base Uninstall, which is the reverse
        ' of Commit, where the base call comes first.
        InstallerHelper.ExecuteRegasmCommand("/unregister", outputText)
        If Not String.IsNullOrEmpty(outputText) Then LogMessage(outputText)
        Dim productName As String = Context.Parameters("ProductName")
        DeleteShortcuts(productName)
        MyBase.Uninstall(savedState)
    End Sub 'Uninstall

    ''' <summary>
    ''' For "RealTimeToExcel" the folder is \Galtario\RealTimeToExcel. For "Suite" it is
    ''' \Galtario\Suite\RealTimeToExcel. DeleteShortcuts must build the same path.
    ''' </summary>
    Friend Sub CreateShortcuts(ByVal productName As String, ByVal productLanguage As String)

        ' The name comparison ignores case, so "realtimetoexcel" also gets no extra
        ' \RealTimeToExcel suffix.
        Dim shortcutFolder As String = "\Galtario\" & productName & If(String.Equals(productName, "RealTimeToExcel", StringComparison.OrdinalIgnoreCase), "", "\RealTimeToExcel")
        ' Shortcuts go in the all-users Start Menu. If ALLUSERSPROFILE is unset, the Nothing
        ' concatenates as empty and the path starts at \Start Menu on the current drive.
        Dim targetPath As String = Environment.GetEnvironmentVariable("ALLUSERSPROFILE") & "\Start Menu\Programs" & shortcutFolder
        ' This per-user cache folder has the same relative path as the default DataCacheDirectory
        ' that RtdConfiguration builds when its config gives none.
        Dim startPath As String = InstallerHelper.GetLocalAppDataVariable() & "\Galtario\RealTimeToExcel\DataCache"
        Dim shortcutMessage As String = Nothing
        ' A False result only logs the helper's message. The second shortcut is still attempted
        ' and Commit does not fail.
        If Not InstallerHelper.CreateShortcut(targetPath & "\DataCache.lnk", startPath, startPath, Nothing, shortcutMessage) Then
            LogMessage(shortcutMessage)
        End If

        ' Exactly "1049" selects the alternate home page. Any other value, including Nothing,
        ' selects the default one.
        Dim homePageUrl As String = If(productLanguage = "1049", "http://ru.vendor-site.example", "http://www.vendor-site.example")
        If Not InstallerHelper.CreateShortcut(targetPath & "\Homepage.lnk", homePageUrl, Nothing, Nothing, shortcutMessage) Then
            LogMessage(shortcutMessage)
        End If
    End Sub

    Friend Sub DeleteShortcuts(ByVal productName As String)
        ' No language parameter is needed here, because the shortcut file names do not depend on
        ' it.
        Dim shortcutFolder As String = "\Galtario\" & productName & If(String.Equals(productName, "RealTimeToExcel", StringComparison.OrdinalIgnoreCase), "", "\RealTimeToExcel")
        Dim shortcutPath As String = Environment.GetEnvironmentVariable("ALLUSERSPROFILE") & "\Start Menu\Programs" & shortcutFolder
        For Each shortcutName As String In New String() {"\DataCache.lnk", "\Homepage.lnk"}
            Dim fullPath As String = shortcutName
            Dim errorMessage As String = Nothing
            Try
                fullPath = shortcutPath & shortcutName
                If (File.Exists(fullPath)) Then
                    File.Delete(fullPath)
                End If
                ' Skips the log call below, so LogMessage is reached only after one of the four
                ' caught exception types. Any other exception propagates out of Uninstall before
                ' the base Uninstall runs.
                Continue For
            Catch ex As System.IO.IOException
                errorMessage = ex.Message
            Catch ex As System.UnauthorizedAccessException
                errorMessage = ex.Message
            Catch ex As System.ArgumentException
                errorMessage = ex.Message
            Catch ex As System.NotSupportedException
                errorMessage = ex.Message
            End Try
            LogMessage(errorMessage)
        Next
    End Sub

End Class
