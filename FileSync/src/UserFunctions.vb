' Talks to the user web services over HTTPS. It signs a user in, signs a new user up, and reads or
' writes the user's cloud, billing, extension and miscellaneous settings. Each request method
' installs the certificate check, builds an HttpWebRequest that uses the system proxy and carries
' an XML credentials header, and may post a JSON body wrapped in a named outer property. It then
' deserializes the reply with DataContractJsonSerializer. InitializeUser runs GetUser before
' GetUserMiscSetting, and both write into the shared Common.gblUser that it hands back. Exceptions
' inside the request blocks are logged through Common.WriteLog and become a False return.
Imports Microsoft.WindowsAPICodePack.Shell
Imports System.Windows.Forms
Imports System.IO
Imports System.Security
Imports System.Net
Imports System.IO.Path
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Web.Script
Imports System.Web.Script.Serialization

Imports System.Text
Imports System.Environment
''' <summary>
''' Every member is Shared, so callers use the class without an instance. The state it changes is
''' Common.gblUser, the process-wide certificate callback and the Debug registry value.
''' </summary>
Public Class UserFunctions
    ''' <summary>
    ''' Accepts a certificate exactly when the framework reported no policy problem. A name mismatch
    ''' or a broken chain yields a flag other than None, the callback returns False, and the HTTPS
    ''' request fails.
    ''' </summary>
    Public Shared Function ValidateServerCertificate(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Sets the global ServicePointManager callback, which then applies to every later
    ''' HttpWebRequest in the process. It has no declared return type, so it yields Object and
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function SSLServicePoint()
        Try
            Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            ServicePointManager.ServerCertificateValidationCallback = AddressOf UserFunctions.ValidateServerCertificate
        Catch ex As Exception
            ' Log entries join the current time, the exception message and the last eight
            ' characters of the stack trace. Every method in this class uses this same format.
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Function

    ''' <summary>
    ''' Signs in by calling GetUser and then GetUserMiscSetting with the same credentials, and stops
    ''' at the first False. oUser is assigned only after both succeed, so on False it keeps whatever
    ''' the caller passed. sErrorMsg is filled only by GetUser's exception paths. An empty user id
    ''' returns False and leaves sErrorMsg unchanged.
    ''' </summary>
    Public Shared Function InitializeUser(ByVal email As String, ByVal pwd As String, ByRef oUser As User, ByRef sErrorMsg As String) As Boolean
        Try
            Common.WriteBuildNum()
            Common.GetErrorLogPath()
            Dim bSuccess As Boolean = False
            bSuccess = GetUser(email, pwd, sErrorMsg)
            If Not bSuccess Then Return False
            bSuccess = False
            bSuccess = GetUserMiscSetting(email, pwd)
            If Not bSuccess Then Return False
            ' oUser is pointed at Common.gblUser, which GetUser filled with identity fields and
            ' GetUserMiscSetting filled with settings.
            oUser = Common.gblUser
        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Reads the cloud settings with a GET on Common.WSUserCloudSettingURL. The deserialized
    ''' GetUserCloudSettingsResult comes back through the Object-typed oCloud, so callers cast it
    ''' back. On any False return, oCloud is left untouched.
    ''' </summary>
    Public Shared Function GetUserCloudSettings(ByVal email As String, ByVal pwd As String, ByRef oCloud As Object) As Boolean
        Common.GetErrorLogPath()

        Try
            ' Each request method sets the callback itself, so the check is in force even when
            ' SSLServicePoint was never called.
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            ServicePointManager.ServerCertificateValidationCallback = AddressOf UserFunctions.ValidateServerCertificate
        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Dim request As HttpWebRequest = Nothing
        Dim response As HttpWebResponse = Nothing

        Try
            request = CType(WebRequest.Create(Common.WSUserCloudSettingURL), HttpWebRequest)
            request.Method = "GET"
            request.ContentType = "application/json"
            ' The system's proxy, which sends the current user's credentials if it asks for them.
            Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
            proxy.Credentials = CredentialCache.DefaultCredentials
            request.Proxy = proxy

            Dim strHeaderCredentials As String = ""
            strHeaderCredentials = "<Credentials><email>" + System.Security.SecurityElement.Escape(email) + "</email><password>" + System.Security.SecurityElement.Escape(pwd) + "</password></Credentials>"
            request.Headers.Add("PeldavanCredentials", strHeaderCredentials)
            ' HttpWebRequest raises a WebException for a failed connection and for any error
            ' status such as 404. That is logged here, and the method returns False before any
            ' parsing.
            Try
                response = CType(request.GetResponse, HttpWebResponse)
            Catch ex As Exception
                Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                Return False
            End Try
            response = CType(request.GetResponse, HttpWebResponse)
            Dim streamResponse As Stream = response.GetResponseStream
            Dim sr As New StreamReader(streamResponse)
            Dim strResponse = sr.ReadToEnd
            Dim objWSResult As New GetUserCloudSettingsResult
            ' The reply text is turned back into UTF-8 bytes because DataContractJsonSerializer
            ' reads from a stream, not from a string.
            Dim ms As New MemoryStream(Encoding.UTF8.GetBytes(strResponse))
            Dim json = New Json.DataContractJsonSerializer(objWSResult.GetType)
            ' A JSON body of null deserializes to Nothing, and TryCast passes that through. The
            ' method can then return True with oCloud set to Nothing.
            objWSResult = TryCast(json.ReadObject(ms), GetUserCloudSettingsResult)
            ms.Close()
            ' oCloud is assigned only after the whole parse, so a parse error leaves the caller's
            ' value as it was.
            oCloud = objWSResult


        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        Finally
            ' Finally also runs on each Return inside the Try, so the response is closed both on
            ' success and after a parse failure.
            If response IsNot Nothing Then
                response.Close()
            End If
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Fetches the service settings and copies twelve fields from the reply's w member onto
    ''' Common.gblUser, then mirrors the Debug flag into the registry. It writes onto the shared
    ''' user in place, and InitializeUser calls it only after GetUser has succeeded.
    ''' </summary>
    Private Shared Function GetUserMiscSetting(ByVal email As String, ByVal pwd As String) As Boolean
        Common.GetErrorLogPath()

        Try
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            ServicePointManager.ServerCertificateValidationCallback = AddressOf UserFunctions.ValidateServerCertificate
        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Dim request As HttpWebRequest = Nothing
        Dim response As HttpWebResponse = Nothing

        Try
            request = CType(WebRequest.Create(Common.WSUserServiceSettingsURL), HttpWebRequest)
            request.Method = "GET"
            request.ContentType = "application/json"
            Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
            proxy.Credentials = CredentialCache.DefaultCredentials
            request.Proxy = proxy

            Dim strHeaderCredentials As String = ""
            strHeaderCredentials = "<Credentials><email>" + System.Security.SecurityElement.Escape(email) + "</email><password>" + System.Security.SecurityElement.Escape(pwd) + "</password></Credentials>"
            request.Headers.Add("PeldavanCredentials", strHeaderCredentials)
            Try
                response = CType(request.GetResponse, HttpWebResponse)
            Catch ex As Exception
                Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                Return False
            End Try
            response = CType(request.GetResponse, HttpWebResponse)
            Dim streamResponse As Stream = response.GetResponseStream
            Dim sr As New StreamReader(streamResponse)
            Dim strResponse = sr.ReadToEnd
            Dim objWSResult As New GetUserSettingsResult
            Dim ms As New MemoryStream(Encoding.UTF8.GetBytes(strResponse))
            Dim json = New Json.DataContractJsonSerializer(objWSResult.GetType)
            objWSResult = TryCast(json.ReadObject(ms), GetUserSettingsResult)
            ms.Close()

            ' If the reply has no w member, the first read throws. The outer Catch turns that into
            ' False before any field of gblUser changes.
            With Common.gblUser
                .auto_Launch = objWSResult.w.auto_Launch
                .num_active_days = objWSResult.w.num_active_days
                .max_num_link_items = objWSResult.w.max_num_link_items
                .outlook_temp_path = objWSResult.w.outlook_temp_path
                .Max_Num_Items_ToUpload = objWSResult.w.Max_Num_Items_ToUpload
                .max_numrecentitems = objWSResult.w.max_numrecentitems
                .Debug = objWSResult.w.Debug
                .Display_list = objWSResult.w.Display_List
                .Sort_Recent_List = objWSResult.w.Sort_Recent_List
                .Sort_History_List = objWSResult.w.Sort_History_List
                ' The reply field ends in items while the user field ends in item. A rename on
                ' either side has to keep this pairing.
                .max_num_history_item = objWSResult.w.max_num_history_items
                .Timer_Delay = objWSResult.w.Timer_Delay
            End With

            ' The registry follows the server on every sign-in. True writes the Debug value and
            ' any other value deletes it, so turning Debug off on the server removes it locally at
            ' the next sign-in.
            If Common.gblUser.Debug = True Then
                SetDebugRegistry()
            Else
                RemoveDebugRegistry()
            End If


        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        Finally
            If response IsNot Nothing Then
                response.Close()
            End If
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Deletes Debug from the fixed key under HKCU\Software opened here, while SetDebugRegistry
    ''' writes through Common.pubRegKey. The two act on the same value only when that path names
    ''' this key. Passing False to DeleteValue makes a missing value no error, so repeated calls do
    ''' nothing more.
    ''' </summary>
    Private Shared Sub RemoveDebugRegistry()
        ' OpenSubKey returns Nothing when the key is absent, and the check below then skips the
        ' delete. The True argument opens the key for writing.
        Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)
        Try
            If Not regKey Is Nothing Then
                regKey.DeleteValue("Debug", False)
                regKey.Close()
            End If
        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure the key exists under HKCU\Software, creating it when OpenSubKey returns Nothing,
    ''' and then stores Debug as 1. Errors from the write and from closing are logged by separate
    ''' Catch blocks.
    ''' </summary>
    Private Shared Sub SetDebugRegistry()
        Try
            Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)

            Try
                If regKey Is Nothing Then
                    ' Using disposes the Software handle at once. The handle returned by
                    ' CreateSubKey lives on in regKey and is closed below.
                    Using softwareKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\", True)
                        regKey = softwareKey.CreateSubKey("Peldavan")
                    End Using
                End If
                ' Debug is written through Common.pubRegKey, not through regKey, so that path
                ' decides where the value lands; regKey only makes sure HKCU\Software\Peldavan
                ' exists. An Integer 1 is stored as a DWORD.
                My.Computer.Registry.SetValue(Common.pubRegKey, "Debug", 1)
            Catch ex As Exception
                Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try
            ' Closes whichever handle regKey holds, the one opened above or the newly created one.
            regKey.Close()
        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub
    ''' <summary>
    ''' Checks the credentials with a GET on Common.WSUserServiceURL. When the reply names a
    ''' non-empty user id, it copies the id, creation date and names, plus the email and password as
    ''' given, onto Common.gblUser. Errors in the request or in parsing set sErrorMsg to the
    ''' exception message and return False.
    ''' </summary>
    Private Shared Function GetUser(ByVal email As String, ByVal pwd As String, ByRef sErrorMsg As String) As Boolean
        Common.GetErrorLogPath()

        Try
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            ServicePointManager.ServerCertificateValidationCallback = AddressOf UserFunctions.ValidateServerCertificate
        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Dim request As HttpWebRequest = Nothing
        Dim response As HttpWebResponse = Nothing

        Try
            request = CType(WebRequest.Create(Common.WSUserServiceURL), HttpWebRequest)
            request.Method = "GET"
            request.ContentType = "application/json"
            Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
            proxy.Credentials = CredentialCache.DefaultCredentials
            request.Proxy = proxy

            Dim strHeaderCredentials As String = ""
            strHeaderCredentials = "<Credentials><email>" + System.Security.SecurityElement.Escape(email) + "</email><password>" + System.Security.SecurityElement.Escape(pwd) + "</password></Credentials>"
            request.Headers.Add("PeldavanCredentials", strHeaderCredentials)
            Try
                response = CType(request.GetResponse, HttpWebResponse)
            Catch ex As Exception
                Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                ' Among these methods, only this one reports failure text back to its caller. A
                ' rejected login shows up here as the WebException message for the error status.
                sErrorMsg = ex.Message
                Return False
            End Try
            response = CType(request.GetResponse, HttpWebResponse)
            Dim streamResponse As Stream = response.GetResponseStream
            Dim sr As New StreamReader(streamResponse)
            Dim strResponse = sr.ReadToEnd
            Dim objWSResult As New GetUserResult
            Dim ms As New MemoryStream(Encoding.UTF8.GetBytes(strResponse))
            Dim json = New Json.DataContractJsonSerializer(objWSResult.GetType)
            objWSResult = TryCast(json.ReadObject(ms), GetUserResult)
            ms.Close()
            ' UserID is turned into text and parsed as a Guid. A malformed id throws
            ' FormatException, which the outer Catch handles; Guid.Empty is tested next.
            Dim objUID As New Guid(objWSResult.v.UserID.ToString())
            Try
                ' An empty id returns False before gblUser is touched, so a rejected sign-in
                ' leaves any earlier user data in place.
                If objUID = Guid.Empty Then Return False
                With Common.gblUser
                    .UserID = objWSResult.v.UserID.ToString
                    .CreatedDate = objWSResult.v.CreatedDate
                    .firstName = objWSResult.v.FirstName
                    .lastName = objWSResult.v.LastName
                    ' email and password come from the arguments, not from the reply, so gblUser
                    ' holds exactly what the caller entered.
                    .email = email
                    .password = pwd
                End With
            Catch ex As Exception
                Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                sErrorMsg = ex.Message
                Return False
            End Try

        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            sErrorMsg = ex.Message
            Return False
        Finally
            If response IsNot Nothing Then
                response.Close()
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Registers a new user with a POST of a UserRequest to Common.WSUserServiceURL, the same URL
    ''' that GetUser reads with GET. editionType is fixed at 1 for every sign-up made here. On
    ''' success, only oUser.UserID is set from the reply; the other fields of oUser stay as the
    ''' caller left them.
    ''' </summary>
    Public Shared Function SignUpUser(ByVal First As String, ByVal Last As String, ByVal email As String, ByVal pwd As String, ByVal cloud As String, ByRef oUser As User) As Boolean
        Common.GetErrorLogPath()

        Try
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            ServicePointManager.ServerCertificateValidationCallback = AddressOf UserFunctions.ValidateServerCertificate
        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Dim request As HttpWebRequest = Nothing
        Dim response As HttpWebResponse = Nothing

        Try
            Dim obj As New UserRequest
            With obj
                .firstName = First
                .lastName = Last
                .email = email
                .newPassword = pwd
                .cloudprovider = cloud
                .editionType = 1
            End With
            request = CType(WebRequest.Create(Common.WSUserServiceURL), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json"

            Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
            proxy.Credentials = CredentialCache.DefaultCredentials
            request.Proxy = proxy

            Dim strHeaderCredentials As String = ""
            strHeaderCredentials = "<Credentials><email>" + System.Security.SecurityElement.Escape(email) + "</email><password>" + System.Security.SecurityElement.Escape(pwd) + "</password></Credentials>"
            request.Headers.Add("PeldavanCredentials", strHeaderCredentials)
            Dim ms As New MemoryStream
            ' The serializer writes UTF-8 JSON into the memory stream. Those bytes are decoded
            ' back to text so the object can be wrapped as a string.
            Dim json = New Json.DataContractJsonSerializer(GetType(UserRequest))
            json.WriteObject(ms, obj)
            Dim JsonData() As Byte = ms.ToArray
            ms.Close()
            Dim postData As String = Encoding.UTF8.GetString(JsonData, 0, JsonData.Length)
            ' Nests the serialized object under one named property, so {"email":"a@b"} becomes
            ' {"userRequest":{"email":"a@b"}}.
            postData = "{""userRequest"":" & postData & "}"

            ' ContentLength is the UTF-8 byte count, not the character count. A name like José is
            ' four characters but five bytes. StreamWriter on a stream defaults to UTF-8 without a
            ' byte order mark, which matches this count.
            request.ContentLength = Encoding.UTF8.GetByteCount(postData)
            Dim writer As New StreamWriter(request.GetRequestStream)
            writer.Write(postData)
            ' Closing the writer completes the request body, which has to happen before
            ' GetResponse is called.
            writer.Close()

            response = CType(request.GetResponse, HttpWebResponse)
            Dim streamResponse As Stream = response.GetResponseStream
            Dim sr As New StreamReader(streamResponse)
            Dim strResponse = sr.ReadToEnd
            Dim objWSResult As New AddUserResult
            Dim ms2 As New MemoryStream(Encoding.UTF8.GetBytes(strResponse))
            Dim json2 = New Json.DataContractJsonSerializer(objWSResult.GetType)
            objWSResult = TryCast(json2.ReadObject(ms2), AddUserResult)
            ms2.Close()

            ' A reply that lacks the d member throws here, and the Catch turns that into False.
            oUser.UserID = objWSResult.d.UserID

        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        Finally
            If response IsNot Nothing Then
                response.Close()
            End If
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Follows the same GET-and-deserialize path as GetUserCloudSettings against
    ''' Common.WSUserBillingURL. It hands back a GetUserBillingResult through the Object-typed
    ''' oBilling, which stays untouched on False.
    ''' </summary>
    Public Shared Function GetUserBillingSettings(ByVal email As String, ByVal pwd As String, ByRef oBilling As Object) As Boolean
        Common.GetErrorLogPath()

        Try
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            ServicePointManager.ServerCertificateValidationCallback = AddressOf UserFunctions.ValidateServerCertificate
        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Dim request As HttpWebRequest = Nothing
        Dim response As HttpWebResponse = Nothing

        Try
            request = CType(WebRequest.Create(Common.WSUserBillingURL), HttpWebRequest)
            request.Method = "GET"
            request.ContentType = "application/json"
            Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
            proxy.Credentials = CredentialCache.DefaultCredentials
            request.Proxy = proxy

            Dim strHeaderCredentials As String = ""
            strHeaderCredentials = "<Credentials><email>" + System.Security.SecurityElement.Escape(email) + "</email><password>" + System.Security.SecurityElement.Escape(pwd) + "</password></Credentials>"
            request.Headers.Add("PeldavanCredentials", strHeaderCredentials)
            Try
                response = CType(request.GetResponse, HttpWebResponse)
            Catch ex As Exception
                Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                Return False
            End Try
            response = CType(request.GetResponse, HttpWebResponse)
            Dim streamResponse As Stream = response.GetResponseStream
            Dim sr As New StreamReader(streamResponse)
            Dim strResponse = sr.ReadToEnd
            Dim objWSResult As New GetUserBillingResult
            Dim ms As New MemoryStream(Encoding.UTF8.GetBytes(strResponse))
            Dim json = New Json.DataContractJsonSerializer(objWSResult.GetType)
            objWSResult = TryCast(json.ReadObject(ms), GetUserBillingResult)
            ms.Close()
            oBilling = objWSResult
        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        Finally
            If response IsNot Nothing Then
                response.Close()
            End If
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Sends a PUT to Common.WSUserCloudSettingURL with user_cloudsetting_id added as a path
    ''' segment, so id 42 targets the base URL followed by /42. The reply is parsed into
    ''' UpdateUserCloudSettingsResult but not returned. True therefore means only that the PUT
    ''' succeeded and its reply parsed.
    ''' </summary>
    Public Shared Function UpdateUserCloudSetting(ByVal email As String, ByVal pwd As String, ByVal cloudsettings As CloudSettingRequest) As Boolean
        Common.GetErrorLogPath()

        Try
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            ServicePointManager.ServerCertificateValidationCallback = AddressOf UserFunctions.ValidateServerCertificate
        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Dim request As HttpWebRequest = Nothing
        Dim response As HttpWebResponse = Nothing

        Try
            ' The id is joined into the URL as is, with no escaping.
            request = CType(WebRequest.Create(Common.WSUserCloudSettingURL & "/" & cloudsettings.user_cloudsetting_id), HttpWebRequest)

            request.Method = "PUT"
            request.ContentType = "application/json"

            Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
            proxy.Credentials = CredentialCache.DefaultCredentials
            request.Proxy = proxy
            Dim strHeaderCredentials As String = ""
            strHeaderCredentials = "<Credentials><email>" + System.Security.SecurityElement.Escape(email) + "</email><password>" + System.Security.SecurityElement.Escape(pwd) + "</password></Credentials>"
            request.Headers.Add("PeldavanCredentials", strHeaderCredentials)

            Dim ms As New MemoryStream
            Dim json As New Json.DataContractJsonSerializer(GetType(CloudSettingRequest))
            json.WriteObject(ms, cloudsettings)
            Dim JsonData() As Byte = ms.ToArray
            ms.Close()
            Dim postData As String = Encoding.UTF8.GetString(JsonData, 0, JsonData.Length)
            ' Puts the id beside the settings as a quoted string, also without escaping. This
            ' gives {"cloudSettingsId":"42","userCloudSettingsRequest":{...}}, where the inner
            ' object is the serializer's output.
            postData = "{""cloudSettingsId"":""" & cloudsettings.user_cloudsetting_id & """," & """userCloudSettingsRequest"":" & postData & "}"
            ' A failure while sending the body, such as GetRequestStream being unable to connect,
            ' is logged and returns False before any response is read.
            Try
                request.ContentLength = Encoding.UTF8.GetByteCount(postData)
                Dim writer As New StreamWriter(request.GetRequestStream)
                writer.Write(postData)
                writer.Close()
            Catch ex As Exception
                Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                Return False
            End Try

            response = CType(request.GetResponse, HttpWebResponse)
            Dim streamResponse As Stream = response.GetResponseStream
            Dim sr As New StreamReader(streamResponse)
            Dim strResponse = sr.ReadToEnd
            Dim objWSResult As New UpdateUserCloudSettingsResult
            Dim ms2 As New MemoryStream(Encoding.UTF8.GetBytes(strResponse))
            Dim json2 = New Json.DataContractJsonSerializer(objWSResult.GetType)
            objWSResult = TryCast(json2.ReadObject(ms2), UpdateUserCloudSettingsResult)
            ms2.Close()

        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        Finally
            If response IsNot Nothing Then
                response.Close()
            End If
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Reads the extension list with a GET on Common.WSGetUserExtensionServiceURL. It returns the
    ''' GetUserExtensionsResult through coll, which is typed Object and left untouched on False.
    ''' </summary>
    Public Shared Function GetUserExtensions(ByVal email As String, ByVal pwd As String, ByRef coll As Object) As Boolean
        Dim request As HttpWebRequest = Nothing
        Dim response As HttpWebResponse = Nothing
        Common.GetErrorLogPath()

        Try
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            ServicePointManager.ServerCertificateValidationCallback = AddressOf UserFunctions.ValidateServerCertificate
        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Try
            request = CType(WebRequest.Create(Common.WSGetUserExtensionServiceURL), HttpWebRequest)
            request.Method = "GET"
            request.ContentType = "application/json"
            Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
            proxy.Credentials = CredentialCache.DefaultCredentials
            request.Proxy = proxy

            Dim strHeaderCredentials As String = ""
            strHeaderCredentials = "<Credentials><email>" + System.Security.SecurityElement.Escape(email) + "</email><password>" + System.Security.SecurityElement.Escape(pwd) + "</password></Credentials>"
            request.Headers.Add("PeldavanCredentials", strHeaderCredentials)
            Try
                response = CType(request.GetResponse, HttpWebResponse)
            Catch ex As Exception
                Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                Return False
            End Try
            response = CType(request.GetResponse, HttpWebResponse)
            Dim streamResponse As Stream = response.GetResponseStream
            Dim sr As New StreamReader(streamResponse)
            Dim strResponse = sr.ReadToEnd
            Dim objWSResult As New GetUserExtensionsResult
            Dim ms As New MemoryStream(Encoding.UTF8.GetBytes(strResponse))
            Dim json = New Json.DataContractJsonSerializer(objWSResult.GetType)
            objWSResult = TryCast(json.ReadObject(ms), GetUserExtensionsResult)
            ms.Close()
            coll = objWSResult
        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        Finally
            If response IsNot Nothing Then
                response.Close()
            End If
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Posts a UserExtensionsRequest wrapped as {"userExtensionsRequest":...} to
    ''' Common.WSAddUserExtensionServiceURL. The reply is read to the end but not parsed. True means
    ''' the server answered with a success status, and says nothing about the reply's content.
    ''' </summary>
    Public Shared Function AddUserExtensions(ByVal email As String, ByVal pwd As String, ByVal UserExt As UserExtensionsRequest) As Boolean
        Common.GetErrorLogPath()

        Try
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            ServicePointManager.ServerCertificateValidationCallback = AddressOf UserFunctions.ValidateServerCertificate
        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Dim request As HttpWebRequest = Nothing
        Dim response As HttpWebResponse = Nothing

        Try
            request = CType(WebRequest.Create(Common.WSAddUserExtensionServiceURL), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json"

            Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
            proxy.Credentials = CredentialCache.DefaultCredentials
            request.Proxy = proxy

            Dim strHeaderCredentials As String = ""
            strHeaderCredentials = "<Credentials><email>" + System.Security.SecurityElement.Escape(email) + "</email><password>" + System.Security.SecurityElement.Escape(pwd) + "</password></Credentials>"
            request.Headers.Add("PeldavanCredentials", strHeaderCredentials)
            Dim ms As New MemoryStream
            Dim json = New Json.DataContractJsonSerializer(GetType(UserExtensionsRequest))
            json.WriteObject(ms, UserExt)
            Dim JsonData() As Byte = ms.ToArray
            ms.Close()
            Dim postData As String = Encoding.UTF8.GetString(JsonData, 0, JsonData.Length)
            postData = "{""userExtensionsRequest"":" & postData & "}"
            Try
                request.ContentLength = Encoding.UTF8.GetByteCount(postData)
                Dim writer As New StreamWriter(request.GetRequestStream)
                writer.Write(postData)
                writer.Close()
            Catch ex As Exception
                Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                Return False
            End Try

            ' GetResponse throws for any error status, so reaching the next line already means the
            ' POST was accepted.
            response = CType(request.GetResponse, HttpWebResponse)
            Dim streamResponse As Stream = response.GetResponseStream
            Dim sr As New StreamReader(streamResponse)
            Dim strResponse = sr.ReadToEnd

        Catch ex As Exception
            Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        Finally
            If response IsNot Nothing Then
                response.Close()
            End If
        End Try
        Return True
    End Function

End Class
