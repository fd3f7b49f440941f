' Stand-in for the .NET Framework's InstallUtil.exe, which the setup runs on RenlaLix.dll. Mono's
' installutil takes no /name=value parameters, gives its installers no Context and does not call
' Uninstall, so RenlaLix's installer class cannot run through it. This one creates each class of
' the assembly marked RunInstaller(True), with the parameters in its Context, and calls Install
' then Commit, or Uninstall with /u:
'   InstallUtil.exe [/u] [/name=value ...] assembly.dll

Module Program
    Function Main(ByVal args As String()) As Integer
        Dim fileName = args.LastOrDefault()
        If fileName Is Nothing Then
            Console.WriteLine("InstallUtil: no assembly given")
            Return 1
        End If
        Dim parameters = args.Take(args.Length - 1).ToArray()
        Dim uninstall = parameters.Contains("/u", StringComparer.OrdinalIgnoreCase)
        For Each type In Assembly.LoadFrom(Path.GetFullPath(fileName)).GetExportedTypes()
            Dim runInstaller = type.GetCustomAttribute(Of RunInstallerAttribute)()
            If runInstaller Is Nothing OrElse Not runInstaller.RunInstaller Then Continue For
            Dim installer = CType(Activator.CreateInstance(type), Installer)
            installer.Context = New InstallContext(Nothing, parameters)
            Dim state As New Hashtable
            If uninstall Then
                installer.Uninstall(state)
            Else
                installer.Install(state)
                installer.Commit(state)
            End If
            Console.WriteLine("{0} {1}", type.FullName, If(uninstall, "uninstalled", "installed and committed"))
        Next
        Return 0
    End Function
End Module
