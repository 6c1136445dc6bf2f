''' <summary>
''' Starts the product's programs and stands in for other programs with native processes of their
''' names (see PROJECT.md, Process names).
''' </summary>
Public Module TestSupport
    Public ReadOnly RootKey As String = "HKEY_CURRENT_USER\SOFTWARE\Peldavan"
    Public ReadOnly UserKey As String = RootKey & "\" & Environment.UserName
    Public ReadOnly Documents As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

    ''' <summary>
    ''' Runs a program's Main in this process. Mono keeps each registry key a process has read, so a
    ''' program run in its own process would not see values set here, nor this process its changes.
    ''' </summary>
    Public Sub RunMain(ByVal exe As String, ByVal sModule As String)
        Dim asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe))
        asm.GetType(sModule).GetMethod("Main").Invoke(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' A copy of /bin/sleep under the given name, which Process.GetProcessesByName finds.
    ''' </summary>
    Public Function StartNamedProcess(ByVal name As String) As Process
        Dim dir As String = Path.Combine(Path.GetTempPath(), "standins")
        Directory.CreateDirectory(dir)
        Dim exe As String = Path.Combine(dir, name)
        If Not File.Exists(exe) Then File.Copy("/bin/sleep", exe)
        Return Process.Start(exe, "120")
    End Function

    Public Sub SetDebug(ByVal bOn As Boolean)
        If bOn Then
            Registry.SetValue(RootKey, "Debug", 1)
        Else
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\Peldavan")
                key.DeleteValue("Debug", False)
            End Using
        End If
    End Sub
End Module
