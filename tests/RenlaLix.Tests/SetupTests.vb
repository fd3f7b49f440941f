''' <summary>
''' Runs the installer against the machine registry and a temporary all-users profile, checking that
''' Install followed by Commit registers the COM server under the ProgID and CLSID keys, writes
''' RegisterDLL.cmd and the Start Menu shortcuts, and that Uninstall removes the keys and shortcuts
''' again. ALLUSERSPROFILE is redirected for the test and restored in Finally, so shortcuts land
''' under the temporary folder; the same state Hashtable passes through all three installer calls.
''' </summary>
Public Class SetupTests
    Private Const Clsid As String = "{1C6732AF-8052-4948-A49E-F49DEF2F64B1}"

    <Fact>
    Public Sub CommitRegistersAndCreatesShortcutsAndUninstallRemovesThem()
        Dim profile = Path.Combine(Path.GetTempPath(), "renlalix-" & Guid.NewGuid().ToString("N"))
        Dim shortcuts = Path.Combine(profile, "Start Menu", "Programs", "Galtario", "RealTimeToExcel")
        Dim previousProfile = Environment.GetEnvironmentVariable("ALLUSERSPROFILE")
        Environment.SetEnvironmentVariable("ALLUSERSPROFILE", profile)
        Dim installer As New RegisterDLL
        installer.Context = New Configuration.Install.InstallContext(Nothing, {"/ProductName=RealTimeToExcel", "/ProductLanguage=1033"})
        Dim state As New Hashtable
        Try
            installer.Install(state)
            installer.Commit(state)
            Assert.Equal(Clsid, Registry.ClassesRoot.OpenSubKey("galtario.rtd\CLSID").GetValue(""))
            Using server = Registry.ClassesRoot.OpenSubKey("CLSID\" & Clsid & "\InprocServer32")
                Assert.Equal("RenlaLix.RtdServer", server.GetValue("Class"))
                Assert.Equal(GetType(RtdServer).Assembly.CodeBase, server.GetValue("CodeBase"))
            End Using
            Assert.True(File.Exists(Path.Combine(Rtd.BinDirectory, "RegisterDLL.cmd")))
            Assert.True(File.Exists(Path.Combine(shortcuts, "DataCache.lnk")))
            Assert.Contains("TargetPath=http://www.vendor-site.example", File.ReadAllLines(Path.Combine(shortcuts, "Homepage.lnk")))

            installer.Uninstall(state)
            Assert.Null(Registry.ClassesRoot.OpenSubKey("galtario.rtd"))
            Assert.Null(Registry.ClassesRoot.OpenSubKey("CLSID\" & Clsid))
            Assert.Empty(Directory.GetFiles(shortcuts))
        Finally
            Environment.SetEnvironmentVariable("ALLUSERSPROFILE", previousProfile)
            If Directory.Exists(profile) Then Directory.Delete(profile, True)
        End Try
    End Sub
End Class
