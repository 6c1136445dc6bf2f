Imports System.Windows.Forms

''' <summary>
''' GalneBex's log-in dialog, driven as a user drives it: typing into its boxes, clicking its
''' buttons and links, against the service stand-in. Credentials are read where WriteRegistry
''' writes them (the normalised "HKEY_CURRENT_USER\SOFTWARE\Peldavan\user" key, UserKey).
''' </summary>
Public Class GalneBexTests

    Public Sub New()
        StartService()
    End Sub

    Private Shared Function Fresh() As String
        Return "new" & Guid.NewGuid().ToString("N").Substring(0, 12) & "@example.com"
    End Function

    Private Shared Function B64(ByVal s As String) As String
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(s))
    End Function

    Private Shared Function Open() As Form
        Dim f As New GalneBex.frmLogin
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Private Shared Function Ctl(ByVal f As Form, ByVal name As String) As Control
        Return f.Controls.Find(name, True)(0)
    End Function

    ''' <summary>Types each (box, text) pair, then clicks the button.</summary>
    Private Shared Sub Submit(ByVal f As Form, ByVal button As String, ParamArray fields As String())
        For i As Integer = 0 To fields.Length - 1 Step 2
            Ctl(f, fields(i)).Text = fields(i + 1)
        Next
        CType(Ctl(f, button), Button).PerformClick()
        Application.DoEvents()
    End Sub

    Private Shared Function Shows(ByVal f As Form, ByVal label As String) As Boolean
        Return Ctl(f, label).Visible
    End Function

    Private Shared Sub ClickSignUpLink(ByVal f As Form)
        Dim link As LinkLabel = CType(Ctl(f, "lnklblSignUp"), LinkLabel)
        GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
            .Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))})
    End Sub

    <Fact>
    Public Sub LogInStoresTheCredentialsAndEndsWithOK()
        Dim sEmail As String = NewAccount()
        Dim f As Form = Open()
        Submit(f, "btnLogin", "txtEmail", sEmail, "txtPwd", "secret12")
        Assert.Equal(DialogResult.OK, f.DialogResult)
        Assert.False(f.Visible)
        Assert.Equal(B64(sEmail), Registry.GetValue(UserKey, "E1", Nothing))
        Assert.Equal(B64("secret12"), Registry.GetValue(UserKey, "P1", Nothing))
    End Sub

    <Fact>
    Public Sub WrongPasswordShowsInvalidAndKeepsTheDialogOpen()
        Dim sEmail As String = NewAccount()
        Using f As Form = Open()
            Submit(f, "btnLogin", "txtEmail", sEmail, "txtPwd", "wrong-one")
            Assert.True(f.Visible)
            Assert.True(Shows(f, "lblInvalid"))
            Assert.NotEqual(B64(sEmail), Registry.GetValue(UserKey, "E1", Nothing))
        End Using
    End Sub

    ''' <summary>The email and password hold characters that are markup in the XML credentials header.</summary>
    <Fact>
    Public Sub SignUpCreatesTheAccountStoresItsCredentialsAndTheAccountLogsIn()
        Dim sEmail As String = "o&" & Fresh()
        Dim f As Form = Open()
        ClickSignUpLink(f)
        Submit(f, "btnSignup", "txtFirst", "Ann", "txtLast", "Lee", "TxtEmail2", sEmail, "txtPwd2", "Tom&Jerry<1>", "cmbCloud", "Dropbox")
        Assert.Equal(DialogResult.OK, f.DialogResult)
        Assert.False(f.Visible)
        Assert.Equal(B64(sEmail), Registry.GetValue(UserKey, "E1", Nothing))
        Assert.Equal(B64("Tom&Jerry<1>"), Registry.GetValue(UserKey, "P1", Nothing))

        f = Open()
        Submit(f, "btnLogin", "txtEmail", sEmail, "txtPwd", "Tom&Jerry<1>")
        Assert.Equal(DialogResult.OK, f.DialogResult)
    End Sub

    ''' <summary>
    ''' The system's proxy (http_proxy under Mono) is a forwarding proxy made here, and the ping goes
    ''' to a host name that only that proxy reaches: it forwards the call to the service stand-in.
    ''' </summary>
    <Fact>
    Public Sub PingGoesThroughTheSystemProxy()
        Dim proxy As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        proxy.Start()
        Task.Run(Sub()
                     Using c As Net.Sockets.TcpClient = proxy.AcceptTcpClient(), s As Net.Sockets.NetworkStream = c.GetStream()
                         Dim sUrl As String = New StreamReader(s).ReadLine().Split(" "c)(1)
                         Dim sBody As String = New Net.WebClient With {.Proxy = Nothing}.DownloadString(ServiceURL & New Uri(sUrl).PathAndQuery)
                         Dim reply() As Byte = Text.Encoding.UTF8.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: " & Text.Encoding.UTF8.GetByteCount(sBody) & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & sBody)
                         s.Write(reply, 0, reply.Length)
                     End Using
                 End Sub)
        Dim url As Reflection.FieldInfo = GetType(GalneBex.UserFunctions).Assembly.GetType("GalneBex.Common").GetField("WSItemPingURL")
        Dim sPingURL As String = CStr(url.GetValue(Nothing))
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & CType(proxy.LocalEndpoint, Net.IPEndPoint).Port)
        url.SetValue(Nothing, "http://peldavan.invalid/ItemService.svc/ping")
        Try
            Assert.True(GalneBex.UserFunctions.PingWS("", ""))
        Finally
            url.SetValue(Nothing, sPingURL)
            Environment.SetEnvironmentVariable("http_proxy", Nothing)
            proxy.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' The account doesn't exist, so a call to the service would show lblInvalid.
    ''' </summary>
    <Fact>
    Public Sub LogInFieldChecksShowTheirLabelAndCallNoService()
        Dim sEmail As String = Fresh()
        Using f As Form = Open()
            For Each c As String() In {({"", "secret12", "lblEmail"}), ({"not-an-email", "secret12", "lblEmailFormatted"}),
                                       ({sEmail, "", "lblPwd"}), ({sEmail, "secret", "lblPwdFormat"})}
                Submit(f, "btnLogin", "txtEmail", c(0), "txtPwd", c(1))
                Assert.True(f.Visible, c(2))
                Assert.True(Shows(f, c(2)), c(2))
                Assert.False(Shows(f, "lblInvalid"), c(2))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Each case spoils one field of a valid form for a new account, so a call to the service would
    ''' create the account and close the dialog.
    ''' </summary>
    <Fact>
    Public Sub SignUpFieldChecksAndPlaceholderProviderShowTheirLabelAndCallNoService()
        Dim sEmail As String = Fresh()
        Using f As Form = Open()
            ClickSignUpLink(f)
            For Each c As String() In {({"txtFirst", "", "lblFirst"}), ({"txtLast", "", "lblLast"}), ({"TxtEmail2", "", "lblEmail2"}),
                                       ({"TxtEmail2", "not-an-email", "lblEmailFormatted2"}), ({"txtPwd2", "", "lblPwd2"}),
                                       ({"txtPwd2", "secret", "lblPwdFormat2"}),
                                       ({"cmbCloud", "----Select Your Current Cloud Provider----", "lblCloud"})}
                Submit(f, "btnSignup", "txtFirst", "Ann", "txtLast", "Lee", "TxtEmail2", sEmail, "txtPwd2", "secret12",
                       "cmbCloud", "Dropbox", c(0), c(1))
                Assert.True(f.Visible, c(2))
                Assert.True(Shows(f, c(2)), c(2))
                Assert.False(Shows(f, "lblAccountExists"), c(2))
            Next
        End Using
    End Sub
End Class
