' Holds shared constants, global user and session state, Base64 helpers and a debug-only error
' log. GetErrorLogPath reads a Debug value from the current user's registry key. Only when that
' value is "1" does it set the log path and turn on gblIsDebugOn, which every logging method
' checks first. SetDebugRegistry and RemoveDebugRegistry change that value, and the change takes
' effect the next time GetErrorLogPath runs. WriteLog opens, writes and closes the log in one
' call, so the shared stream fields are in use only during a single write.
Imports System.IO
Imports Microsoft.Win32

Module Common
    Private filePath As String
    ''' <summary>
    ''' The fileStream and streamWriter fields are set by OpenFile and released by CloseFile, and
    ''' they are used only inside one WriteLog call.
    ''' </summary>
    Private fileStream As FileStream
    Private streamWriter As StreamWriter
    Public Const gblFileWebExe As String = "Fileweb.exe"
    Public Const constCancelMsg As String = "You will need to Log In or Sign Up before using Peldavan"
    Public Const constPeldavan As String = "Peldavan"
    Public Const constInternetMsg As String = "The Internet is not available. Please check your connections."
    Public Const cstRelatedItemFolder As String = "Related Items"
    Public gblErrorLogPath As String = ""
    Public gblIsDebugOn As Boolean = False
    ''' <summary>
    ''' This full path, with the hive name, is the form My.Computer.Registry needs. The OpenSubKey
    ''' calls below use the same subkey relative to CurrentUser.
    ''' </summary>
    Public pubRegKey As String = "HKEY_CURRENT_USER\SOFTWARE\Peldavan\"
    Public gblFileAppURL = "http://app.peldavan.example/"
    Public gblUser As New FileSync.User
    Public gProfile As String = ""
    Public gblEmail As String = ""
    Public gblPwd As String = ""
    Public gblDeviceID As String = ""
    Public gblFileStartPath = "FileStart.exe"
    Public gblHost = "www.peldavan.example"
    Public gblHost2 = "app.peldavan.example"
    Public gblCloudRelatedItemsFolder As String = ""
    Public gblCloudActiveItemsFolder As String = ""
    Public gblCloudSettingList As New FileSync.GetUserCloudSettingsResult
    Public gblBoxEditPath As String = ""
    Public Sub GetErrorLogPath()
        Try
            Dim IsDebugOn As String = ""
            ' GetValue returns Nothing when the key or value is missing, and Nothing compares as
            ' not equal to "1". The DWORD 1 written by SetDebugRegistry comes back as Integer 1
            ' and converts to "1".
            IsDebugOn = My.Computer.Registry.GetValue(pubRegKey, "Debug", Nothing)
            If IsDebugOn = "1" Then
                Dim ErrorDir As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                ErrorDir = ErrorDir & "\Peldavan"
                ' If creating the folder fails, the error is ignored and the log path is still
                ' set, so later log writes fail silently inside WriteLog.
                Try
                    If Not IO.Directory.Exists(ErrorDir) Then
                        IO.Directory.CreateDirectory(ErrorDir)
                    End If
                Catch ex As Exception
                End Try
                gblErrorLogPath = ErrorDir & "\FileWebError.txt"
                gblIsDebugOn = True
            End If
        Catch ex As Exception
        End Try
    End Sub
    Public Function EncodePwd(ByVal sData As String) As String
        Try
            Dim encData_byte(sData.Length - 1) As Byte
            encData_byte = System.Text.Encoding.UTF8.GetBytes(sData)
            ' For example, "abc" becomes the bytes 61 62 63 (hex), which encode to "YWJj".
            Return Convert.ToBase64String(encData_byte)
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return ""
        End Try
    End Function
    Public Function base64Decode(ByVal sData As String) As String
        Try
            Dim encoder As New System.Text.UTF8Encoding()
            Dim utf8Decode As System.Text.Decoder = encoder.GetDecoder()
            ' Input that is not valid Base64 throws here, and the method then returns "".
            Dim todecodeByte() As Byte = Convert.FromBase64String(sData)
            ' The char count is measured first so the array fits exactly. For example, "YWJj"
            ' decodes to 3 bytes and 3 chars, giving "abc".
            Dim charCount As Integer = utf8Decode.GetCharCount(todecodeByte, 0, todecodeByte.Length)
            Dim decodedChar(charCount - 1) As Char
            utf8Decode.GetChars(todecodeByte, 0, todecodeByte.Length, decodedChar, 0)
            Return New String(decodedChar)
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return ""
        End Try
    End Function
    Public Sub SetDebugRegistry()
        ' The key is opened writable, and the result is Nothing if the key does not exist yet.
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)
        Try
            If key Is Nothing Then
                ' Registry key names are not case-sensitive, so "Software" is the same key as
                ' "SOFTWARE".
                Using softwareKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\", True)
                    key = softwareKey.CreateSubKey(constPeldavan)
                End Using
            End If
            ' This writes a DWORD 1, which GetErrorLogPath reads back as "1".
            My.Computer.Registry.SetValue(pubRegKey, "Debug", 1)
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & (ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8)))
        End Try
        key.Close()
    End Sub
    Public Sub RemoveDebugRegistry()
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)
        Try
            If Not key Is Nothing Then
                ' DeleteValue throws if the value is absent. That error is caught and logged only
                ' while debug logging is already on.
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
    ''' An existing log is appended to, and a missing one is created. Errors here are swallowed, and
    ''' a failed WriteLine is then caught in WriteLog.
    ''' </summary>
    Public Sub OpenFile()
        If gblIsDebugOn = False Then
            Exit Sub
        End If

        Try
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
            ' The file is reopened and closed for every line, so each entry reaches disk at once
            ' and the file is not held open between writes.
            OpenFile()
            streamWriter.WriteLine(strComments)
        Catch ex As Exception
        Finally
            CloseFile()
        End Try
    End Sub
    Public Sub CloseFile()
        If gblIsDebugOn = False Then
            Exit Sub
        End If

        Try
            ' Closing the writer first flushes its buffered text before the stream is closed.
            streamWriter.Close()
            fileStream.Close()
        Catch ex As Exception
        End Try
    End Sub
End Module
