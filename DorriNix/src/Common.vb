' Holds shared settings and an optional debug log for the uninstaller. GetErrorLogPath reads the
' Debug value under pubRegKey. When it equals "1", it points gblErrorLogPath at a file in a
' Peldavan folder under My Documents and sets gblIsDebugOn; until then every log call returns at
' once. Each WriteLog call opens the file, writes one line and closes it again, with OpenFile and
' CloseFile sharing the module-level fileStream and streamWriter. SetDebugRegistry and
' RemoveDebugRegistry write and delete the same Debug value that GetErrorLogPath reads.
Imports System.IO
Imports Microsoft.Win32

Module Common

    Public gblErrorLogPath As String = ""
    Public gblPeldavanAppPath As String = ""
    Public Const gblFileUninstall As String = "DorriNix.exe"
    ''' <summary>
    ''' This is a full path that starts with the hive name, the form My.Computer.Registry.GetValue
    ''' and SetValue take, while the RegistryKey calls below use the relative path under
    ''' Registry.CurrentUser.
    ''' </summary>
    Public pubRegKey As String = "HKEY_CURRENT_USER\SOFTWARE\Peldavan\"
    Public gblIsDebugOn As Boolean = False

    Public Sub GetErrorLogPath()
        Try

            Dim sDebugValue As String = ""
            ' A missing key or value makes GetValue return Nothing, so the check below fails and
            ' logging stays off.
            sDebugValue = My.Computer.Registry.GetValue(pubRegKey, "Debug", Nothing)

            If sDebugValue = "1" Then
                Dim sUserFolder As String
                sUserFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

                'COMMON APP SETTINGS FOLDER
                sUserFolder = sUserFolder & "\Peldavan"
                ' A failure to create the folder is ignored and the log path is still set; later
                ' write failures are then swallowed inside WriteLog.
                Try
                    If Not System.IO.Directory.Exists(sUserFolder) Then
                        System.IO.Directory.CreateDirectory(sUserFolder)
                    End If


                Catch ex As Exception

                End Try

                gblErrorLogPath = sUserFolder & "\DorriNixError.txt"
                gblIsDebugOn = True
            End If

        Catch ex As Exception

        End Try
    End Sub


    Public Sub SetDebugRegistry()
        Dim regKey As RegistryKey
        ' Passing True asks for write access; OpenSubKey returns Nothing when the key does not
        ' exist, which the branch below handles by creating it.
        regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)

        Try
            If regKey Is Nothing Then
                Using softwareKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\", True)
                    regKey = softwareKey.CreateSubKey("Peldavan")
                End Using
            End If

            ' Writing through the full path means the next GetErrorLogPath call sees Debug and
            ' turns logging on.
            My.Computer.Registry.SetValue(pubRegKey, "Debug", 1)


        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        regKey.Close()

    End Sub

    Public Sub RemoveDebugRegistry()
        Dim regKey As RegistryKey
        regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)

        Try
            If Not regKey Is Nothing Then
                ' DeleteValue with only a name throws when Debug is absent, and that exception is
                ' logged by the Catch below.
                regKey.DeleteValue("Debug")
            End If

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        If Not regKey Is Nothing Then
            regKey.Close()
        End If

    End Sub


#Region "Debug Log Functions"
    Private filePath As String
    Private fileStream As FileStream
    Private streamWriter As StreamWriter

    Public Sub OpenFile()
        If Not gblIsDebugOn Then
            Exit Sub
        End If

        Try
            If File.Exists(gblErrorLogPath) Then
                ' Append keeps lines from earlier runs, and Create starts a new file when none
                ' exists yet.
                fileStream = New FileStream(gblErrorLogPath, FileMode.Append, FileAccess.Write)
            Else
                fileStream = New FileStream(gblErrorLogPath, FileMode.Create, FileAccess.Write)
            End If

            streamWriter = New StreamWriter(fileStream)
        Catch ex As Exception

        End Try

    End Sub

    Public Sub WriteLog(ByVal strComments As String)
        If Not gblIsDebugOn Then
            Exit Sub
        End If

        Try
            OpenFile()
            ' The file is opened and closed around every line, and Finally closes it even when the
            ' write throws.
            streamWriter.WriteLine(strComments)
        Catch ex As Exception

        Finally
            CloseFile()
        End Try

    End Sub

    Public Sub CloseFile()
        If Not gblIsDebugOn Then
            Exit Sub
        End If

        Try

            ' Closing the StreamWriter flushes it and closes the stream under it, so the second
            ' Close has nothing left to do.
            streamWriter.Close()
            fileStream.Close()
        Catch ex As Exception

        End Try

    End Sub

#End Region


End Module
