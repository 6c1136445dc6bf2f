Imports System.IO
Imports Microsoft.Win32

Public Module Common
    Private fileStream As FileStream
    Private streamWriter As StreamWriter
    Public gblErrorLogPath As String = ""
    Public gblIsDebugOn As Boolean = False
    ''' <summary>
    ''' The full registry path, trailing backslash included, that My.Computer.Registry reads and
    ''' writes; GetDeviceID appends Environment.UserName to it to form a per-user subkey.
    ''' </summary>
    Public pubRegKey As String = "HKEY_CURRENT_USER\SOFTWARE\Peldavan\"
    Public gblUser As New User

    ''' <summary>
    ''' PELDAVAN_SERVICE, when set, takes the place of the service host, e.g. http://127.0.0.1:8731.
    ''' </summary>
    Private ReadOnly gblServiceHost As String = If(Environment.GetEnvironmentVariable("PELDAVAN_SERVICE"), "https://sub.peldavan.com")
    ''' <summary>
    ''' These addresses are built once, when the module is first used, from gblServiceHost, so a
    ''' change to PELDAVAN_SERVICE takes effect only after a restart.
    ''' </summary>
    Public WSUserServiceURL As String = gblServiceHost & "/UserService.svc/user"
    Public WSUserServiceSettingsURL As String = gblServiceHost & "/UserService.svc/user/settings"
    Public WSUserCloudSettingURL As String = gblServiceHost & "/UserService.svc/user/cloudsetting"
    Public WSUserBillingURL As String = gblServiceHost & "/UserService.svc/user/billing"
    Public WSGetUserExtensionServiceURL As String = gblServiceHost & "/UserService.svc/user/extensions"
    Public WSAddUserExtensionServiceURL As String = gblServiceHost & "/UserService.svc/user/extensions"
    Public WSItemServiceURL As String = gblServiceHost & "/ItemService.svc"

    'FileStart's globals
    Public gblDeviceID As String = ""
    Public gblCloudActiveItemsFolder As String = ""
    Public gblCloudRelatedItemsFolder As String = ""
    Public gblTempFolder As String = ""
    Public gblMaxSize As Long = 0
    Public gblBoxEditPath As String = ""
    Public gblOutlookTempPath As String = ""
    Public gblCloudSettingList As New GetUserCloudSettingsResult
    Public gblUserBillingList As New GetUserBillingResult
    Public gblIsLookForClosedFilesTimer As Boolean = False

    ''' <summary>
    ''' Turns logging on when the registry value Debug is "1" and returns the log path, "" otherwise.
    ''' </summary>
    Public Function GetErrorLogPath() As String
        Try
            Dim IsDebugOn As String = ""
            ' A missing key or value gives Nothing, which does not equal "1". The DWORD 1 written
            ' by SetDebugRegistry comes back as an Integer and converts to "1", so it turns
            ' logging on.
            IsDebugOn = My.Computer.Registry.GetValue(pubRegKey, "Debug", Nothing)
            If IsDebugOn = "1" Then
                Dim ErrorDir As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                ErrorDir = ErrorDir & "\Peldavan"
                ' A failure to create the folder is ignored and the path is still set, so later
                ' log writes fail quietly inside OpenFile.
                Try
                    If Not IO.Directory.Exists(ErrorDir) Then
                        IO.Directory.CreateDirectory(ErrorDir)
                    End If
                Catch ex As Exception
                End Try
                gblErrorLogPath = ErrorDir & "\FileStartError.txt"
                ' Only this function sets the flag; RemoveDebugRegistry deletes the registry value
                ' but leaves the flag as it is.
                gblIsDebugOn = True
            End If
        Catch ex As Exception
        End Try
        ' Returns "" while debug is off, unless an earlier call has already set the path.
        Return gblErrorLogPath
    End Function

    Public Sub WriteBuildNum()
        Try
            Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(GetType(Common).Assembly.Location)
            ' Writes nothing unless debug is on, because WriteLog checks gblIsDebugOn first.
            WriteLog("FileSync Build: " & DateTime.Now.ToString & "- " & fvi.ProductVersion)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SetDebugRegistry()
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)
        Try
            If key Is Nothing Then
                Using softwareKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\", True)
                    ' Registry key names are case-insensitive, so this creates the same key that
                    ' the "SOFTWARE\Peldavan\" lookup opens.
                    key = softwareKey.CreateSubKey("Peldavan")
                End Using
            End If
            ' Passing an Integer stores a DWORD, which GetErrorLogPath reads back as "1".
            My.Computer.Registry.SetValue(pubRegKey, "Debug", 1)
        Catch ex As Exception
            ' The log line ends with the last eight characters of the stack trace.
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & (ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8)))
        End Try
        key.Close()
    End Sub

    Public Sub RemoveDebugRegistry()
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)
        Try
            If Not key Is Nothing Then
                ' DeleteValue throws when "Debug" does not exist; the exception is caught and
                ' logged.
                key.DeleteValue("Debug")
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & (ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8)))
        End Try
        If Not key Is Nothing Then
            key.Close()
        End If
    End Sub

    ''' <summary>
    ''' The device id is kept base64-encoded in the user's DID value; the first call makes one.
    ''' </summary>
    Public Function GetDeviceID() As String
        Try
            Dim DID As String = CType(My.Computer.Registry.GetValue(pubRegKey & Environment.UserName, "DID", Nothing), String)
            If DID IsNot Nothing Then
                ' A stored value that is not valid base64 gives "" from base64Decode, and no new
                ' id is made in that case.
                Return base64Decode(DID)
            End If
            DID = Guid.NewGuid().ToString()
            ' The new GUID is stored as base64 of its UTF-8 text, so the next call decodes it back
            ' to the same id string.
            My.Computer.Registry.SetValue(pubRegKey & Environment.UserName, "DID", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(DID)))
            Return DID
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            ' On a registry error, callers get "" as the device id.
            Return ""
        End Try
    End Function

    Public Function base64Decode(ByVal sData As String) As String
        Try
            Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(sData))
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return ""
        End Try
    End Function

#Region "Debug Log Functions"
    Public Sub OpenFile()
        If gblIsDebugOn = False Then
            Exit Sub
        End If

        Try
            ' An existing log is appended to; otherwise a new file is created at gblErrorLogPath.
            If File.Exists(gblErrorLogPath) Then
                fileStream = New FileStream(gblErrorLogPath, FileMode.Append, FileAccess.Write)
            Else
                fileStream = New FileStream(gblErrorLogPath, FileMode.Create, FileAccess.Write)
            End If
            streamWriter = New StreamWriter(fileStream)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub WriteLog(ByVal strComments As String)
        If gblIsDebugOn = False Then
            Exit Sub
        End If

        Try
            ' Each entry opens, writes and closes the file, so Close flushes every line and the
            ' file is not held open between entries.
            OpenFile()
            streamWriter.WriteLine(strComments)
        Catch ex As Exception
        Finally
            ' CloseFile runs even when OpenFile failed. Any exception from closing a writer that
            ' was never opened is swallowed there.
            CloseFile()
        End Try
    End Sub

    Public Sub CloseFile()
        If gblIsDebugOn = False Then
            Exit Sub
        End If

        Try
            streamWriter.Close()
            fileStream.Close()
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Module
