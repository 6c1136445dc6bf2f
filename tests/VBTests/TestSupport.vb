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

    ''' <summary>
    ''' Sets or removes HKCU\SOFTWARE\Peldavan\Debug; removal covers both "KEY" and "KEY\", which Mono
    ''' keeps apart within a process.
    ''' </summary>
    Public Sub SetDebug(ByVal bOn As Boolean)
        If bOn Then
            Registry.SetValue(RootKey, "Debug", 1)
        Else
            For Each sKey As String In {"SOFTWARE\Peldavan", "SOFTWARE\Peldavan\"}
                Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(sKey)
                    key.DeleteValue("Debug", False)
                End Using
            Next
        End If
    End Sub
    ''' <summary>
    ''' Writes a shell link (.lnk) whose LinkInfo holds sTarget as its local base path.
    ''' </summary>
    Public Sub MakeShortcut(ByVal sLink As String, ByVal sTarget As String)
        Dim pathBytes() As Byte = Text.Encoding.UTF8.GetBytes(sTarget & vbNullChar & vbNullChar)
        Using w As New BinaryWriter(File.Create(sLink))
            w.Write(&H4C)
            w.Write(New Guid("00021401-0000-0000-C000-000000000046").ToByteArray())
            w.Write(2) 'HasLinkInfo
            w.Write(New Byte(51) {})
            w.Write(&H1C + pathBytes.Length) : w.Write(&H1C) : w.Write(1) : w.Write(0)
            w.Write(&H1C) : w.Write(0) : w.Write(&H1C + pathBytes.Length - 1)
            w.Write(pathBytes)
        End Using
    End Sub

    Public Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "peldavan-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    Public Function NewFile(ByVal sFolder As String, ByVal sName As String, ByVal sText As String, Optional ByVal iAgeMinutes As Integer = 0) As String
        Dim sFile As String = Path.Combine(sFolder, sName)
        File.WriteAllText(sFile, sText)
        File.SetLastWriteTime(sFile, Date.Now.AddMinutes(-iAgeMinutes))
        Return sFile
    End Function
End Module
