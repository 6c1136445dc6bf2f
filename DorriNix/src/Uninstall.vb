' Runs as the uninstaller's entry point. It sets up optional debug logging, records the installed
' build, stops a fixed set of related processes by name and then deletes stored values from the
' current user's registry. GetErrorLogPath must run before any WriteLog call, because logging
' stays off until it sets gblIsDebugOn. Each step catches and logs its own exceptions, so one
' failure does not stop the later steps. Values under the per-user subkey are found through
' sProfile, which Main fills from GetProfile before clearing the registry.
Imports System.Security.Permissions
Imports Microsoft.Win32

Module Uninstall

    ''' <summary>
    ''' Holds the Windows user name and stays "" until Main assigns it.
    ''' </summary>
    Private sProfile As String = ""

    ' The main entry point for the application
    <STAThread()> _
    Public Sub Main()

        GetErrorLogPath()
        ' The returned version is discarded; the call is made only for the Build line it writes to
        ' the log.
        GetBuild()

        ' These are process names as GetProcessesByName expects them, with no ".exe" extension.
        Dim sFileStartProcess As String = "FileStart"
        Dim sFileWebProcess As String = "FileWeb"
        Dim sLoginProcess As String = "GalneBex"
        Dim sAcctCheckProcess As String = "MiroRa"
        Dim sUpdateProcess As String = "PeldavanUpdater"
        Dim sPingProcess As String = "FilePing"

        '----------SHUT DOWN ALL RUNNING PROCESSES ------
        Try
            ' ShutdownProcess catches its own exceptions, so a failure for one name does not skip
            ' the names after it.
            ShutdownProcess(sFileStartProcess)
            ShutdownProcess(sFileWebProcess)
            ShutdownProcess(sLoginProcess)
            ShutdownProcess(sAcctCheckProcess)
            ShutdownProcess(sUpdateProcess)
            ShutdownProcess(sPingProcess)

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        ' ClearRegistryKeys builds its subkey path from sProfile, so sProfile must be set first.
        ' For example, user "jo" gives SOFTWARE\Peldavan\jo\.
        sProfile = GetProfile()
        ClearRegistryKeys()
    End Sub


    Private Function GetProfile() As String
        Try
            ' If the user name cannot be read, the function returns "". ClearRegistryKeys then
            ' opens SOFTWARE\Peldavan\\.
            Return Environment.UserName
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' This reads ProductVersion from DorriNix.exe under roaming AppData\Peldavan\Peldavan. If the
    ''' file is missing, the error is logged and the Build line is written with an empty version.
    ''' </summary>
    Private Function GetBuild() As String
        Dim sValue As String = ""

        Try
            Dim sPath As String = ""

            sPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            ' For example, if ApplicationData is C:\Users\jo\AppData\Roaming, this gives
            ' C:\Users\jo\AppData\Roaming\Peldavan\Peldavan\DorriNix.exe.
            sPath = sPath & "\Peldavan\Peldavan\DorriNix.exe"

            Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(sPath)
            ' ProductVersion is Nothing when the file has no version resource, and it then joins
            ' the Build line as an empty string.
            sValue = fvi.ProductVersion
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        ' This line is written whether or not the version lookup succeeded.
        WriteLog("Build: " & DateTime.Now.ToString & "- " & sValue)

        Return sValue

    End Function

    ''' <summary>
    ''' Deletes six values, each in its own open, delete and close block, so a missing key or value
    ''' affects only that block. E1, P1, PV and PVPATH come from the user-name subkey.
    ''' </summary>
    Private Sub ClearRegistryKeys()

        Dim regKey As RegistryKey

        Try
            ' The key is reopened for each value rather than shared across blocks, and a missing
            ' key returns Nothing, which skips the delete.
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\" & sProfile & "\", True)

            Try
                If Not regKey Is Nothing Then
                    ' DeleteValue throws when E1 is absent; the inner Catch logs it, and execution
                    ' still reaches Close below.
                    regKey.DeleteValue("E1")
                End If
            Catch ex As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try

            regKey.Close()
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Try
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\" & sProfile & "\", True)

            Try
                If Not regKey Is Nothing Then
                    ' Same handling as E1: a missing P1 value is logged and the key is still
                    ' closed.
                    regKey.DeleteValue("P1")
                End If
            Catch ex As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try

            regKey.Close()

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Try
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\" & sProfile & "\", True)

            Try
                If Not regKey Is Nothing Then
                    regKey.DeleteValue("PV")
                End If
            Catch ex As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try

            regKey.Close()

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Try
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\" & sProfile & "\", True)

            Try
                If Not regKey Is Nothing Then
                    ' PVPATH is the last value taken from the user-name subkey.
                    regKey.DeleteValue("PVPATH")
                End If
            Catch ex As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try

            regKey.Close()

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try


        ' Update and Version sit directly under SOFTWARE\Peldavan, not under the user-name subkey
        ' used above.
        Try
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)

            Try
                If Not regKey Is Nothing Then
                    ' The subkey opened here is the shared SOFTWARE\Peldavan key that
                    ' SetDebugRegistry also writes to.
                    regKey.DeleteValue("Update")
                End If
            Catch ex As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try

            regKey.Close()

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Try
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)

            Try
                If Not regKey Is Nothing Then
                    ' Same handling as Update: a missing Version value is logged and the key is
                    ' still closed.
                    regKey.DeleteValue("Version")
                End If
            Catch ex As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try

            regKey.Close()

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Sub

    
    Private Sub ShutdownProcess(ByVal sProcessName As String)
        Try
            ' GetProcessesByName returns an empty array when nothing by that name is running, so
            ' the loop then does nothing.
            Dim procList() As Process = Process.GetProcessesByName(sProcessName)
            ' Every process with a matching name is killed.
            For Each procDone As Process In procList
                ' Kill does not wait for the process to exit, so Main moves on to the next name at
                ' once.
                procDone.Kill()
            Next
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

   
End Module
