' Stand-in for the Windows shell's scripting object WScript.Shell, which Mono does not have: the
' shortcut members that RenlaLix's setup calls. CreateObject("WScript.Shell") finds it by its
' ProgId when this assembly lies beside RenlaLix.dll. Save writes the shortcut as a text file of
' "name=value" lines.

<ProgId("WScript.Shell"), ComVisible(True)>
Public Class Shell
    Public Function CreateShortcut(ByVal path As String) As Shortcut
        Return New Shortcut(path)
    End Function
End Class

Public Class Shortcut
    Private ReadOnly FullName As String

    Friend Sub New(ByVal fullName As String)
        Me.FullName = fullName
    End Sub

    Public Property TargetPath As String
    Public Property WorkingDirectory As String
    Public Property Arguments As String

    Public Sub Save()
        File.WriteAllLines(FullName, {"TargetPath=" & TargetPath, "WorkingDirectory=" & WorkingDirectory, "Arguments=" & Arguments})
    End Sub
End Class
