' Stand-in for the .NET Framework's assembly registration tool, RegAsm.exe, which Mono does not
' have. It registers the classes of an assembly that are marked ComVisible(True) in the registry
' (which Mono keeps in files), or with /unregister removes them, and prints what it did:
'   RegAsm.exe assembly.dll [/codebase] [/unregister]
' HKEY_CLASSES_ROOT\<ProgId>\CLSID names the class's Guid, and HKEY_CLASSES_ROOT\CLSID\{Guid}\
' InprocServer32 holds its Class, Assembly and, with /codebase, the CodeBase of the file.

Module Program
    Function Main(ByVal args As String()) As Integer
        Dim unregister = args.Contains("/unregister", StringComparer.OrdinalIgnoreCase)
        Dim codeBase = args.Contains("/codebase", StringComparer.OrdinalIgnoreCase)
        Dim fileName = args.Except({"/unregister", "/codebase"}, StringComparer.OrdinalIgnoreCase).FirstOrDefault()
        If fileName Is Nothing Then
            Console.WriteLine("RegAsm: no assembly given")
            Return 100
        End If
        Dim assembly As Assembly
        Try
            assembly = Assembly.LoadFrom(Path.GetFullPath(fileName))
        Catch ex As Exception
            Console.WriteLine("RegAsm: {0}: {1}", fileName, ex.Message)
            Return 100
        End Try
        For Each type In assembly.GetExportedTypes().Where(Function(t) t.GetCustomAttributes(Of ComVisibleAttribute)().Any(Function(a) a.Value))
            Dim progId = If(type.GetCustomAttribute(Of ProgIdAttribute)()?.Value, type.FullName)
            Dim clsid = type.GUID.ToString("B").ToUpperInvariant()
            If unregister Then
                Registry.ClassesRoot.DeleteSubKeyTree(progId, False)
                Registry.ClassesRoot.DeleteSubKeyTree("CLSID\" & clsid, False)
                Console.WriteLine("Unregistered {0} {1}", progId, clsid)
            Else
                Using key = Registry.ClassesRoot.CreateSubKey(progId)
                    key.SetValue("", type.FullName)
                    key.CreateSubKey("CLSID").SetValue("", clsid)
                End Using
                Using key = Registry.ClassesRoot.CreateSubKey("CLSID\" & clsid)
                    key.SetValue("", type.FullName)
                    key.CreateSubKey("ProgId").SetValue("", progId)
                    Dim server = key.CreateSubKey("InprocServer32")
                    server.SetValue("", "mscoree.dll")
                    server.SetValue("ThreadingModel", "Both")
                    server.SetValue("Class", type.FullName)
                    server.SetValue("Assembly", assembly.FullName)
                    server.SetValue("RuntimeVersion", assembly.ImageRuntimeVersion)
                    If codeBase Then server.SetValue("CodeBase", assembly.CodeBase)
                End Using
                Console.WriteLine("Registered {0} {1}", progId, clsid)
            End If
        Next
        Console.WriteLine(If(unregister, "Types un-registered successfully", "Types registered successfully"))
        Return 0
    End Function
End Module
