Imports System.Net

''' <summary>
''' The service stand-in (stubs/PeldavanService), started once for the test run on a free port.
''' PELDAVAN_SERVICE points this process at it; call StartService before FileSync or GalneBex first
''' reads its service URLs.
''' </summary>
Public Module TestService
    Private oService As Process
    Public ServiceURL As String

    Public Sub StartService()
        If oService IsNot Nothing Then Return
        ' Windows always has HKCU\Software, which the dialog's Load opens; a new Mono registry has nothing.
        Registry.CurrentUser.CreateSubKey("Software").Close()
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ServiceURL = "http://127.0.0.1:" & port
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PeldavanService.exe") & """ " & ServiceURL & "/")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        oService = Process.Start(psi)
        Assert.StartsWith("PeldavanService listening", oService.StandardOutput.ReadLine())
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() oService.Kill()
        Environment.SetEnvironmentVariable("PELDAVAN_SERVICE", ServiceURL)
    End Sub

    ''' <summary>
    ''' A new account made through FileSync's sign-up; returns its email. The password is "secret12".
    ''' </summary>
    Public Function NewAccount(Optional ByVal sProvider As String = "Dropbox") As String
        StartService()
        Dim sEmail As String = "user" & Guid.NewGuid().ToString("N").Substring(0, 12) & "@example.com"
        Assert.True(FileSync.UserFunctions.SignUpUser("Ann", "Lee", sEmail, "secret12", sProvider, New FileSync.User))
        Return sEmail
    End Function

    ''' <summary>
    ''' Changes account settings as the product's web app does (PUT user/settings), e.g. "Debug":true.
    ''' </summary>
    Public Sub PutSettings(ByVal sEmail As String, ByVal sJson As String)
        Using client As New WebClient()
            client.Headers.Add("PeldavanCredentials", "<Credentials><email>" & sEmail & "</email><password>secret12</password></Credentials>")
            client.UploadString(ServiceURL & "/UserService.svc/user/settings", "PUT", "{""userSettingsRequest"":{" & sJson & "}}")
        End Using
    End Sub
End Module
