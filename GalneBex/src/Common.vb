Imports System
Imports System.Text
Imports System.Windows.Forms
Imports System.IO
Imports System.Net.Mail

Module Common
    Dim filePath As String
    Dim fileStream As FileStream
    Dim streamWriter As StreamWriter


    Public Const cstForgotPasswordURL As String = "http://www.peldavan.com/?f=Forgot"
    Public Const gblFileStartPath = "FileStart.exe"
    Public Const gblFileLogin = "GalneBex.dll"
    Public WSUserServiceURL As String = ServiceHost() & "/UserService.svc/user"
    Public WSItemPingURL As String = ServiceHost() & "/ItemService.svc/ping"
    Public Const cstServerNotAvailable As String = "The Internet is not available. Please check your connections."

    Private Function ServiceHost() As String
        Return If(Environment.GetEnvironmentVariable("PELDAVAN_SERVICE"), "https://sub.peldavan.com")
    End Function

    Public gblUser As New User
    Public gblErrorLogPath As String = ""
    Public pubRegKey As String = "HKEY_CURRENT_USER\SOFTWARE\Peldavan\"

    ''' <summary>
    ''' The only rule is a minimum length of seven characters, so "abc1234" passes and "abc123"
    ''' fails.
    ''' </summary>
    Public Function IsValidPasswordFormat(ByVal s As String) As Boolean
        Try
            'checking for length should be more than or equal to 7
            If s.Length < 7 Then Return False

        Catch ex As Exception
            WriteLog("Error: " + Date.Now.ToString + " " + ex.Message + " -" + ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns True at the first numeric character, so "ab3c" stops at '3'. An empty string returns
    ''' False. Char.IsNumber also counts non-ASCII numeric characters, not just 0 to 9.
    ''' </summary>
    Private Function IsNumericCharacters(ByVal s As String) As Boolean
        Dim c As Char
        Try
            For Each c In s
                If [Char].IsNumber(c) Then Return True
            Next c

        Catch ex As Exception
            WriteLog("Error: " + Date.Now.ToString + " " + ex.Message + " -" + ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A valid address is whatever the MailAddress constructor accepts. A parse failure is logged,
    ''' and the function returns False.
    ''' </summary>
    Public Function IsValidEmailFormat(ByVal s As String) As Boolean
        Try
            Dim _email As MailAddress = New MailAddress(s)
        Catch ex As Exception
            WriteLog("Error: " + Date.Now.ToString + " " + ex.Message + " -" + ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The text becomes the Base64 of its UTF-8 bytes, so "abc" gives "YWJj". base64Decode reverses
    ''' this.
    ''' </summary>
    Public Function EncodePwd(ByVal sData As String) As String
        Try
            Dim encData_byte(sData.Length - 1) As Byte
            encData_byte = Encoding.UTF8.GetBytes(sData)
            Return Convert.ToBase64String(encData_byte)
        Catch ex As Exception
            WriteLog("Error: " + Date.Now.ToString + " " + ex.Message + " -" + ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Input that is not valid Base64 makes FromBase64String throw, and "" is returned. The decoder
    ''' is sized to the exact character count, so "YWJj" yields the three characters "abc".
    ''' </summary>
    Public Function base64Decode(ByVal sData As String) As String
        Try
                Dim encoder As New System.Text.UTF8Encoding()
                Dim utf8Decode As System.Text.Decoder = encoder.GetDecoder()
                Dim todecodeByte() As Byte = Convert.FromBase64String(sData)
                Dim charCount As Integer = utf8Decode.GetCharCount(todecodeByte, 0, todecodeByte.Length)
            Dim decodedChar(charCount - 1) As Char
            utf8Decode.GetChars(todecodeByte, 0, todecodeByte.Length, decodedChar, 0)
            Return New String(decodedChar)
        Catch ex As Exception
            WriteLog("Error: " + Date.Now.ToString + " " + ex.Message + " -" + ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' WriteLog needs this to run first. Until it does, gblErrorLogPath is empty, and OpenFile
    ''' fails silently, so nothing is logged.
    ''' </summary>
    Public Sub GetErrorLogPath()
        Dim _peldavan_app_path As String
        _peldavan_app_path = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

        _peldavan_app_path = _peldavan_app_path & "\Peldavan"
        ' A failure to create the folder is ignored. Later writes to the log then fail silently
        ' inside WriteLog.
        Try
            If Not Directory.Exists(_peldavan_app_path) Then
                'Create the path.
                Directory.CreateDirectory(_peldavan_app_path)
            End If
        Catch ex As Exception
        End Try

        Try
            gblErrorLogPath = _peldavan_app_path & "\FileloginError.txt"
        Catch ex As Exception
        End Try
    End Sub

    Public Sub OpenFile()
        Try
            ' Existing logs are appended to and never truncated.
            If File.Exists(gblErrorLogPath) = True Then
                fileStream = New FileStream(gblErrorLogPath, FileMode.Append, FileAccess.Write)
            Else
                fileStream = New FileStream(gblErrorLogPath, FileMode.Create, FileAccess.Write)
            End If

            streamWriter = New StreamWriter(fileStream)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each call opens the file, writes one line and closes it in Finally, so the file is not held
    ''' between entries. Any I/O error is swallowed, and the caller never sees it.
    ''' </summary>
    Public Sub WriteLog(ByVal strComments As String)
        Try
            OpenFile()
            streamWriter.WriteLine(strComments)
        Catch ex As Exception

        Finally
            CloseFile()
        End Try
    End Sub

    Public Sub CloseFile()
        Try
            ' Closing the writer also closes its stream, so the second Close has no further
            ' effect.
            streamWriter.Close()
            fileStream.Close()
        Catch ex As Exception

        End Try
    End Sub

End Module
