Namespace Galtario.Helpers

    ''' <summary>
    ''' Setup helpers: COM registration of this assembly with RegAsm, and shortcuts.
    ''' </summary>
    Friend NotInheritable Class InstallerHelper
        Private Sub New()
        End Sub

        Private Shared Function RegasmPath() As String
            Return Path.Combine(RuntimeEnvironment.GetRuntimeDirectory(), "RegAsm.exe")
        End Function

        Private Shared Function AssemblyPath() As String
            Return New Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath
        End Function

        ''' <summary>
        ''' Runs the runtime's RegAsm on this assembly with option, for example "/codebase" or
        ''' "/unregister". outputText gets what RegAsm printed, or why it could not run.
        ''' </summary>
        Friend Shared Sub ExecuteRegasmCommand(ByVal [option] As String, ByRef outputText As String)
            Dim startInfo As New ProcessStartInfo(RegasmPath(), String.Format("""{0}"" {1}", AssemblyPath(), [option]))
            startInfo.UseShellExecute = False
            startInfo.CreateNoWindow = True
            startInfo.RedirectStandardOutput = True
            startInfo.RedirectStandardError = True
            Try
                Using regasm As Process = Process.Start(startInfo)
                    outputText = regasm.StandardOutput.ReadToEnd() & regasm.StandardError.ReadToEnd()
                    regasm.WaitForExit()
                End Using
            Catch ex As Exception
                outputText = String.Format("{0} {1}: {2}", startInfo.FileName, startInfo.Arguments, ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Writes RegisterDLL.cmd beside this assembly, which registers it by hand. outputText tells
        ''' where it was written, or why it was not.
        ''' </summary>
        Friend Shared Sub CreateRegasmCmd(ByRef outputText As String)
            Dim cmdFileName As String = Path.Combine(Path.GetDirectoryName(AssemblyPath()), "RegisterDLL.cmd")
            Try
                File.WriteAllText(cmdFileName, String.Format("""{0}"" ""{1}"" /codebase{2}", RegasmPath(), AssemblyPath(), vbCrLf))
                outputText = "Written " & cmdFileName
            Catch ex As Exception
                outputText = String.Format("{0}: {1}", cmdFileName, ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Creates the shortcut file shortcutPath, and its folder, through the Windows shell.
        ''' workingDirectory and arguments are left out when Nothing. On failure message tells why.
        ''' </summary>
        Friend Shared Function CreateShortcut(ByVal shortcutPath As String, ByVal targetPath As String, ByVal workingDirectory As String, ByVal arguments As String, ByRef message As String) As Boolean
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(shortcutPath))
                Dim shell As Object = CreateObject("WScript.Shell")
                Dim shortcut As Object = shell.CreateShortcut(shortcutPath)
                shortcut.TargetPath = targetPath
                If workingDirectory IsNot Nothing Then shortcut.WorkingDirectory = workingDirectory
                If arguments IsNot Nothing Then shortcut.Arguments = arguments
                shortcut.Save()
                Return True
            Catch ex As Exception
                message = String.Format("{0}: {1}", shortcutPath, ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The folder of %LOCALAPPDATA%, under which RtdConfiguration keeps its data cache.
        ''' </summary>
        Friend Shared Function GetLocalAppDataVariable() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        End Function
    End Class

End Namespace
