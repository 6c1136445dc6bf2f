<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class DorriNixTests

    ''' <summary>
    ''' Mono keeps "KEY\" and "KEY" apart within a process, so the values are set and read through
    ''' the same "SOFTWARE\Peldavan\...\" keys that DorriNix opens.
    ''' </summary>
    <Fact>
    Public Sub UninstallClearsTheValuesAndStopsTheProductsProcesses()
        ' Both keys are created rather than opened, so the test also runs on a registry that has
        ' never held them; the user key sits under the root key and is named by the current user
        ' name.
        Dim userKey As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\Peldavan\" & Environment.UserName & "\")
        Dim rootKey As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\Peldavan\")
        ' DID is written along with the four others but is expected to survive, which shows that
        ' Uninstall removes only the named values.
        For Each name As String In {"E1", "P1", "PV", "PVPATH", "DID"}
            userKey.SetValue(name, "x")
        Next
        rootKey.SetValue("Update", "x")
        rootKey.SetValue("Version", "x")
        ' This process is left running through Uninstall; the test later gives it up to 5000 ms to
        ' have exited.
        Dim running As Process = StartNamedProcess("FileWeb")

        ' The handles are closed before the run and reopened after it, so the assertions read what
        ' Uninstall left.
        userKey.Close()
        rootKey.Close()
        RunMain("DorriNix.exe", "DorriNix.Uninstall")

        userKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\" & Environment.UserName & "\")
        rootKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\")
        Assert.Empty(userKey.GetValueNames().Intersect({"E1", "P1", "PV", "PVPATH"}))
        Assert.Equal("x", userKey.GetValue("DID"))
        Assert.Null(rootKey.GetValue("Update"))
        Assert.Null(rootKey.GetValue("Version"))
        ' WaitForExit(5000) returns False if the process is still running after 5 s, which fails
        ' the test.
        Assert.True(running.WaitForExit(5000))
    End Sub

    <Fact>
    Public Sub DebugLogIsWrittenOnlyWhenDebugIsOne()
        Dim sLog As String = Path.Combine(Documents, "Peldavan", "DorriNixError.txt")
        Try
            SetDebug(False)
            ' File.Delete does nothing when the file is absent, so the first run always starts
            ' without a log.
            File.Delete(sLog)
            RunMain("DorriNix.exe", "DorriNix.Uninstall")
            Assert.False(File.Exists(sLog))

            SetDebug(True)
            RunMain("DorriNix.exe", "DorriNix.Uninstall")
            ' Only the second run, with Debug on, may create the log, and its text must include
            ' "Build: ".
            Assert.Contains("Build: ", File.ReadAllText(sLog))
        Finally
            ' Debug is set back off even when an assertion fails, so that later tests don't write
            ' the log.
            SetDebug(False)
        End Try
    End Sub
End Class
