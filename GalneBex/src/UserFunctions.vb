' Calls a JSON web service over HttpWebRequest to ping it, sign up an account and look one up,
' with User holding the account's fields. Each call runs GetErrorLogPath and sets
' ValidateServerCertificate as the process-wide certificate check before reading the response. It
' then reads the full body and deserializes it into PingResult, AddUserResult or GetUserResult.
' Sign-up and lookup send the email and password in a custom header. SignUpUser and GetUser report
' failures as False, usually with the message in sErrorMsg.
Imports System
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Account data held by the caller. GetUser fills six fields on the shared gblUser, and SignUpUser
''' sets only UserID on the instance passed in.
''' </summary>
Public Class User
    Public Property firstName() As String
    Public Property lastName() As String
    Public Property editionType() As Integer
    Public Property newPassword() As String
    Public Property friendEmail() As String
    Public Property message() As String
    Public Property UserID As String
    ''' <summary>
    ''' This property and the untyped ones below have no As clause, so they are Object and take any
    ''' value, such as the raw CreatedDate from the lookup response.
    ''' </summary>
    Public Property CreatedDate
    Public Property email As String
    Private _password As String
    ''' <summary>
    ''' Typed Object but backed by a String. The setter converts with CStr, so assigning the number
    ''' 1234 stores "1234", and a value CStr cannot convert throws InvalidCastException.
    ''' </summary>
    Public Property password As Object
        Get
            Return _password
        End Get
        Set(value As Object)
            _password = CStr(value)
        End Set
    End Property
    Public Property num_active_days
    Public Property max_num_link_items
    Public Property user_Id
    Public Property auto_Launch
    Public Property outlook_temp_path
    Public Property cloudprovider
    Public Property Max_Num_Items_ToUpload


End Class

Public Class UserFunctions

    ''' <summary>
    ''' Accepts a server certificate only when SslPolicyErrors is None, which
    ''' means no chain, name or availability errors.
    ''' </summary>
    Public Shared Function ValidateServerCertificate(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Sets the certificate check on ServicePointManager, which applies to every later HTTPS
    ''' request in the process. Declared without As, it returns Object and always returns Nothing.
    ''' </summary>
    Public Shared Function SSLServicePoint()
        Try
            ServicePointManager.ServerCertificateValidationCallback = _
                New Security.RemoteCertificateValidationCallback _
                (AddressOf UserFunctions.ValidateServerCertificate)
            ServicePointManager.ServerCertificateValidationCallback = _
           New Security.RemoteCertificateValidationCallback _
           (AddressOf UserFunctions.ValidateServerCertificate)
        Catch ex As Exception

            ' Only the last eight characters of the stack trace are logged; for a 300-character
            ' trace that is Substring(292, 8).
            WriteLog("Error: " & Date.Now.ToString() & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

        End Try

    End Function

    ''' <summary>
    ''' Returns Object. On success it returns the deserialized c value, and it returns False when
    ''' GetResponse fails. It returns Nothing when a later step throws, because those catch blocks
    ''' log and fall through to End Function.
    ''' </summary>
    Public Shared Function PingWS(ByVal email As String, ByVal pwd As String)
        Try
            GetErrorLogPath() 'setting the global log path public variable
            Dim request As HttpWebRequest = Nothing
            Dim response As HttpWebResponse = Nothing
            Try
                request = DirectCast(WebRequest.Create(WSItemPingURL), HttpWebRequest)

                request.Method = "GET"
                request.ContentType = "application/json"

                ' The system's proxy, which sends the Windows login if it asks for authentication.
                Dim myProxy As IWebProxy = WebRequest.GetSystemWebProxy()
                myProxy.Credentials = CredentialCache.DefaultCredentials
                request.Proxy() = myProxy
                Try
                    ' Assigned before GetResponse so the TLS handshake uses it. The assignment
                    ' replaces any callback set earlier and stays in force for the whole process.
                    ServicePointManager.ServerCertificateValidationCallback = _
                        New Security.RemoteCertificateValidationCallback _
                      (AddressOf UserFunctions.ValidateServerCertificate)
                    ServicePointManager.ServerCertificateValidationCallback = _
                                  New Security.RemoteCertificateValidationCallback _
                             (AddressOf UserFunctions.ValidateServerCertificate)
                Catch ex As Exception
                    WriteLog("PingWS-Error-63: " & Date.Today.ToString() & " " & ex.Message)


                    WriteLog("Error: " & Date.Now.ToString() & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

                End Try
                Try
                    ' GetResponse throws WebException for connection failures and for non-success
                    ' status codes such as 404 or 500, so both end here as False.
                    response = DirectCast(request.GetResponse(), HttpWebResponse)
                Catch ex As Exception
                    WriteLog("PingWS-Error-70: " & Date.Today.ToString() & " " & ex.Message)


                    WriteLog("Error: " & Date.Now.ToString() & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                    Return False
                End Try

                response = DirectCast(request.GetResponse(), HttpWebResponse)
                Dim retobj As Stream = response.GetResponseStream()
                Dim rdr As New StreamReader(retobj)
                ' The whole body is read as text first, then re-encoded to UTF-8 bytes because
                ' DataContractJsonSerializer reads from a stream.
                Dim sString = rdr.ReadToEnd()


                Dim oResult As PingResult = New PingResult()
                Dim s As New MemoryStream(Encoding.UTF8.GetBytes(sString))
                Dim ser = New DataContractJsonSerializer(oResult.GetType())

                ' TryCast yields Nothing if the result is not a PingResult. Reading c on the next
                ' line then throws, and the catch below logs it, so the function returns Nothing.
                oResult = TryCast(ser.ReadObject(s), PingResult)
                s.Close()
                Return oResult.c
            Catch ex As Exception
                WriteLog("PingWS-Error-93: " & Date.Today.ToString() & " " & ex.Message)


                WriteLog("Error: " & Date.Now.ToString() & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Finally
                ' Runs on every exit, including the Return False above and the successful Return,
                ' so the response is closed.
                If response IsNot Nothing Then
                    response.Close()
                End If
            End Try

        Catch ex As Exception
            WriteLog("PingWS-Error-99: " & Date.Today.ToString() & " " & ex.Message)
            WriteLog("Error: " & Date.Now.ToString() & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Function

    ''' <summary>
    ''' Posts a new account and copies the UserID from the parsed response into oUser, which must
    ''' already be an instance. Returns True only when the response was read and parsed; otherwise
    ''' it returns False with the message in sErrorMsg.
    ''' </summary>
    Public Shared Function SignUpUser(ByVal First As String, ByVal Last As String, ByVal email As String, ByVal pwd As String, ByVal cloud As String, ByRef oUser As User, ByRef sErrorMsg As String) As Boolean
        GetErrorLogPath() 'setting the global log path public variable
        Dim request As HttpWebRequest = Nothing
        Dim response As HttpWebResponse = Nothing

        Try
            Dim objReq As UserRequest = New UserRequest()
            With objReq
                .firstName = First
                .lastName = Last
                .email = email
                .newPassword = pwd
                .cloudprovider = cloud
                ' editionType is fixed at 1. friendEmail, message and temporarypwd are left unset
                ' and still appear in the JSON, as null.
                .editionType = 1
            End With

            ' end of making the request object  '
            request = DirectCast(WebRequest.Create(WSUserServiceURL), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json"

            Dim myProxy As IWebProxy = WebRequest.GetSystemWebProxy()
            myProxy.Credentials = CredentialCache.DefaultCredentials
            request.Proxy() = myProxy

            Dim sCredentials As String = ""
            ' The header value is an XML fragment built by joining strings, with the email and
            ' password escaped as XML text.
            sCredentials = "<Credentials><email>" + System.Security.SecurityElement.Escape(email) + "</email><password>" + System.Security.SecurityElement.Escape(pwd) + "</password></Credentials>"
            ' The credentials travel in this header rather than in the JSON body, for both
            ' SignUpUser and GetUser.
            request.Headers.Add("PeldavanCredentials", sCredentials)

            ' begin make the webreuqest

            Dim memstream As New MemoryStream
            Dim serializer = New DataContractJsonSerializer(GetType(UserRequest))
            serializer.WriteObject(memstream, objReq)
            Dim bytes As Byte() = memstream.ToArray()
            memstream.Close()
            Dim jsonstring As String = System.Text.Encoding.UTF8.GetString(bytes, 0, bytes.Length)


            ' Wraps the object under a userRequest key. If the serializer produced
            ' {"firstName":"X",...}, the body sent is {"userRequest":{"firstName":"X",...}}.
            jsonstring = "{""userRequest"":" + jsonstring + "}"
            ' ContentLength must equal the bytes written. It is counted in UTF-8 because
            ' StreamWriter defaults to UTF-8 without a byte order mark, so "Zoë" counts 4 bytes,
            ' not 3.
            request.ContentLength = Encoding.UTF8.GetByteCount(jsonstring)

            Dim writer As StreamWriter = New StreamWriter(request.GetRequestStream())

            Try
                ServicePointManager.ServerCertificateValidationCallback = _
                    New Security.RemoteCertificateValidationCallback _
                  (AddressOf UserFunctions.ValidateServerCertificate)
                ServicePointManager.ServerCertificateValidationCallback = _
                              New Security.RemoteCertificateValidationCallback _
                         (AddressOf UserFunctions.ValidateServerCertificate)
            Catch ex As Exception
                WriteLog("PingWS-Error-163: " & Date.Today.ToString() & " " & ex.Message)


                WriteLog("Error: " & Date.Now.ToString() & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

            End Try

            Try

                writer.Write(jsonstring)
                writer.Close()
            Catch ex As Exception
                WriteLog("SignUpUser-Error-170: " & Date.Today.ToString() & " " & ex.Message)

                WriteLog("Error: " & Date.Now.ToString() & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                ' A write failure records the message but does not return, so execution still
                ' reaches GetResponse; if that then throws, the outer catch overwrites sErrorMsg.
                sErrorMsg = ex.Message
            End Try

            ' Non-success status codes throw WebException here, and the outer catch turns that
            ' into False.
            response = DirectCast(request.GetResponse(), HttpWebResponse)
            Dim retobj As Stream = response.GetResponseStream()
            Dim rdr As New StreamReader(retobj)
            Dim sString = rdr.ReadToEnd()


            Dim ser = New DataContractJsonSerializer(GetType(AddUserResult))
            Dim s As New MemoryStream(Encoding.UTF8.GetBytes(sString))

            Dim oAddUserResult As AddUserResult = New AddUserResult()
            ' If the body is not an AddUserResult, TryCast gives Nothing and reading the UserID
            ' from it on the next line throws, so the method returns False.
            oAddUserResult = TryCast(ser.ReadObject(s), AddUserResult)
            s.Close()
            'add userid to user object
            oUser.UserID = oAddUserResult.a.UserID

        Catch ex As Exception
            WriteLog("SignUpUser-Error-192: " & Date.Today.ToString() & " " & ex.Message)

            WriteLog("Error: " & Date.Now.ToString() & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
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
    ''' Looks up the account for the email and password and fills gblUser when the server returns a
    ''' non-empty UserID. Returns False for a failed request, an unparsable body, a UserID that is
    ''' not a GUID, or Guid.Empty.
    ''' </summary>
    Public Shared Function GetUser(ByVal email As String, ByVal pwd As String, ByRef sErrorMsg As String) As Boolean

        GetErrorLogPath() 'setting the global log path public variable
        Dim request As HttpWebRequest = Nothing
        Dim response As HttpWebResponse = Nothing

        Try
            request = DirectCast(WebRequest.Create(WSUserServiceURL), HttpWebRequest)

            request.Method = "GET"
            request.ContentType = "application/json"

            Dim myProxy As IWebProxy = WebRequest.GetSystemWebProxy()
            myProxy.Credentials = CredentialCache.DefaultCredentials
            request.Proxy() = myProxy

            Dim sCredentials As String = ""
            sCredentials = "<Credentials><email>" + System.Security.SecurityElement.Escape(email) + "</email><password>" + System.Security.SecurityElement.Escape(pwd) + "</password></Credentials>"
            ' This GET has no body, so the header is what identifies the account.
            request.Headers.Add("PeldavanCredentials", sCredentials)

            Try
                ServicePointManager.ServerCertificateValidationCallback = _
                    New Security.RemoteCertificateValidationCallback _
                  (AddressOf UserFunctions.ValidateServerCertificate)
                ServicePointManager.ServerCertificateValidationCallback = _
                              New Security.RemoteCertificateValidationCallback _
                         (AddressOf UserFunctions.ValidateServerCertificate)
            Catch ex As Exception
                WriteLog("GetUser-Error-236: " & Date.Today.ToString() & " " & ex.Message)

                WriteLog("Error: " & Date.Now.ToString() & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

            End Try

            Try
                response = DirectCast(request.GetResponse(), HttpWebResponse)

            Catch ex As Exception
                WriteLog("GetUser-Error-242: " & Date.Today.ToString() & " " & ex.Message)

                WriteLog("Error: " & Date.Now.ToString() & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                sErrorMsg = ex.Message
                Return False

            End Try


            response = DirectCast(request.GetResponse(), HttpWebResponse)
            Dim retobj As Stream = response.GetResponseStream()
            Dim rdr As New StreamReader(retobj)
            Dim sString = rdr.ReadToEnd()


            Dim ser = New DataContractJsonSerializer(GetType(GetUserResult))
            Dim s As New MemoryStream(Encoding.UTF8.GetBytes(sString))
            Dim oUserGet As GetUserResult = New GetUserResult()
            oUserGet = TryCast(ser.ReadObject(s), GetUserResult)
            s.Close()
            ' New Guid accepts standard GUID text forms. Other text throws FormatException and a
            ' missing UserID throws NullReferenceException, both outside the inner Try, so the
            ' outer catch returns False.
            Dim userGuid = New Guid(oUserGet.b.UserID.ToString())

            Try

                ' Guid.Empty is treated as no matching account: the method returns False and
                ' leaves sErrorMsg as the caller passed it.
                If userGuid = Guid.Empty Then
                    Return False
                Else
                    ' gblUser is shared state: a successful lookup overwrites these six fields,
                    ' with email and password taken from the arguments rather than the response.
                    With gblUser

                        .UserID = oUserGet.b.UserID.ToString()
                        .CreatedDate = oUserGet.b.CreatedDate
                        .firstName = oUserGet.b.FirstName
                        .lastName = oUserGet.b.LastName
                        .email = email
                        .password = pwd

                    End With
                End If
            Catch ex As Exception
                WriteLog("GetUser-Error-280: " & Date.Today.ToString() & " " & ex.Message)

                WriteLog("Error: " & Date.Now.ToString() & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                sErrorMsg = ex.Message
                Return False
            End Try

        Catch ex As Exception
            WriteLog("GetUser-Error-285: " & Date.Today.ToString() & " " & ex.Message)

            WriteLog("Error: " & Date.Now.ToString() & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            sErrorMsg = ex.Message
            Return False
        Finally
            If response IsNot Nothing Then
                response.Close()
            End If
        End Try
        Return True
    End Function

End Class
