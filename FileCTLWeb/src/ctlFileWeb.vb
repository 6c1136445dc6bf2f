Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text


''' <summary>
''' Hosts an embedded browser that signs the user in to the web app and exposes its public methods
''' to page script, because ObjectForScripting is set to the instance and the class is COM-visible.
''' InitializeForm must run first. It loads the stored credentials and device id, checks them with
''' the web service, resolves the cloud folders, posts the login, then waits for the cloud client
''' process. Most state lives in Common globals (user, credentials, folders), which the other
''' methods read afterwards.
''' </summary>
<ComVisible(True)>
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
Public Class ctlFileWeb
    ''' <summary>
    ''' When True, the debug registry entries are removed at startup unless Common.gblIsDebugOn is
    ''' set. When False, they are written instead.
    ''' </summary>
    Private bProductionMode As Boolean = True
    ''' <summary>
    ''' Item id stored by ActiveItem and passed to the page's updateActiveItems script by
    ''' RefreshRecentItemsPane.
    ''' </summary>
    Private priActiveItemID As String = ""
    ''' <summary>
    ''' One-shot flag. OpenItem sets it after starting a local file, and the next Navigating event
    ''' clears it and skips all URL filtering for that navigation.
    ''' </summary>
    Private bOpenItem As Boolean = False
    ''' <summary>
    ''' Item id appended to the link-pane return URL in display mode 3. It is replaced only when
    ''' InitializeForm receives a non-empty id.
    ''' </summary>
    Dim sActiveItem As String = ""
    ''' <summary>
    ''' Chooses the ReturnUrl in AttemptLogintoPage: 1 gives the active pane, 2 the link pane, 3 the
    ''' link pane for sActiveItem, and any other value none.
    ''' </summary>
    Private iDisplayMode As Integer = 0
    ''' <summary>
    ''' Time of the last RefreshRecentItemsPane call. It starts at the default Date, so the first
    ''' call always passes the five-second throttle.
    ''' </summary>
    Private dtCalledTime As Date
    ''' <summary>
    ''' Limits the "service not running" message to one showing per instance, however many timer
    ''' ticks fail.
    ''' </summary>
    Private bCLoudMessage As Boolean = False
    ''' <summary>
    ''' Polls once a minute for the cloud client process. InitializeForm blocks until this timer's
    ''' Tick handler stops it.
    ''' </summary>
    Private WithEvents TmrCheckCloudServiceRunning As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Target of the credential POST. Its host is also accepted as an app host by the navigation
    ''' filter.
    ''' </summary>
    Private Shared ReadOnly LoginPageUri As New Uri("https://app.portal.example/Form/LoginUser")

    ''' <summary>
    ''' Compares a URL host, ignoring case, against the two configured hosts and the login page
    ''' host. Navigating cancels any http(s) navigation to another host.
    ''' </summary>
    Private Function IsAppHost(ByVal host As String) As Boolean
        Return String.Equals(host, Common.gblHost, StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(host, Common.gblHost2, StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(host, LoginPageUri.Host, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Asks the loaded page to refresh its recent items, with a throttle. The script runs only when
    ''' the service answers a ping and more than five seconds have passed since the previous call.
    ''' The timestamp is reset on every call that doesn't throw, so calls made 3 s apart keep being
    ''' skipped.
    ''' </summary>
    Public Sub RefreshRecentItemsPane()
        Try

            ' Counts whole seconds since the last call. For example, 12:00:00 to 12:00:07 gives 7,
            ' which passes; 12:00:04 gives 4, which doesn't.
            Dim difference As Long = DateDiff(DateInterval.Second, dtCalledTime, Now)
            If (PingWebService() = True AndAlso difference > 5) Then
                If WebBrowser1.Document IsNot Nothing Then

                    ' The item id is the only argument of the page's JavaScript function. Document
                    ' is Nothing until a page has loaded.
                    WebBrowser1.Document.InvokeScript("updateActiveItems", New String() {priActiveItemID})
                End If

            End If
            dtCalledTime = Now

        Catch ex As Exception
            ' Error lines carry the message and the last eight characters of the stack trace. The
            ' same pattern repeats in the handlers below.
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub


    ''' <summary>
    ''' Returns the web service ping result for the current user. On an exception the function ends
    ''' without a Return, so it yields False.
    ''' </summary>
    Private Function PingWebService() As Boolean
        Try
            Return FileSync.ItemFunctions.PingWS(Common.gblUser.email, Common.gblUser.password)

        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Function

    ''' <summary>
    ''' Startup sequence: read stored credentials (with up to two login dialogs), check the web
    ''' service (one retry after a minute), load the user, resolve cloud settings and folders, log
    ''' in the browser, then wait for the cloud client. Returns False if the user cancels a login,
    ''' the service can't be reached twice, or the user can't be loaded. On True, user receives
    ''' Common.gblUser. Exceptions in the first phase are logged and fall through to the bPing
    ''' check.
    ''' </summary>
    Public Function InitializeForm(ByVal DisplayMode As Integer, ByRef user As Object, Optional ByVal sactiveID As String = "") As Boolean
        Dim bPing As Boolean = False
        Dim bNewLogin As Boolean = False
        Try
            ' An empty argument keeps any id set by an earlier call.
            If sactiveID.Length > 0 Then
                sActiveItem = sactiveID
            End If
            iDisplayMode = DisplayMode
            ' The log path is set up before anything else so the following steps can write to it.
            Common.GetErrorLogPath()
            ' The profile is the Windows user name and names the registry subkey that holds the
            ' credentials, device id and provider.
            Common.gProfile = GetProfile()
            If bProductionMode = True Then
                If Common.gblIsDebugOn = False Then
                    Common.RemoveDebugRegistry()
                End If
            Else
                Common.SetDebugRegistry()
            End If
            Common.gblEmail = GetEmail(Common.gProfile)
            Common.gblPwd = GetPwd(Common.gProfile)
            Common.gblDeviceID = GetDeviceID()
            Try
                ' If the email or password is missing, the code waits five seconds and reads again
                ' before prompting, so values written in the meantime are picked up. After the
                ' dialog returns OK, only the registry is read again, so the dialog's result
                ' reaches this code through the registry.
                If Common.gblEmail.Length < 1 Or Common.gblPwd.Length < 1 Then
                    Threading.Thread.Sleep(5000)
                    Common.gblEmail = GetEmail(Common.gProfile)
                    Common.gblPwd = GetPwd(Common.gProfile)
                    Dim frmLogin As New GalneBex.frmLogin
                    If Common.gblEmail.Length < 1 Or Common.gblPwd.Length < 1 Then
                        If frmLogin.ShowDialog() = DialogResult.OK Then
                            Common.gblEmail = GetEmail(Common.gProfile)
                            Common.gblPwd = GetPwd(Common.gProfile)
                        Else
                            ' After a cancelled dialog the user gets one more chance. Choosing
                            ' Cancel here, or cancelling the second dialog, makes InitializeForm
                            ' return False.
                            Dim result As DialogResult = MessageBox.Show("You will need to Log In or Sign Up before using Peldavan", "Peldavan", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                            If result = DialogResult.Cancel Then
                                Return False
                            End If
                            If result = DialogResult.OK Then
                                If frmLogin.ShowDialog() = DialogResult.OK Then
                                    Common.gblEmail = GetEmail(Common.gProfile)
                                    Common.gblPwd = GetPwd(Common.gProfile)
                                Else
                                    Return False
                                End If
                            End If
                        End If
                    End If
                    ' Marks that credentials were missing at start. Later this forces
                    ' SetCloudFolder to rewrite the provider registry values.
                    bNewLogin = True
                    frmLogin = Nothing
                End If
            Catch ex As Exception
                Common.WriteLog("Error-InitializeForm146: " & System.DateTime.Now.ToString & " " & ex.Message)
            End Try
            ' The login is checked only when the service answers. GetUserFromWS may show the login
            ' dialog again.
            If PingWebService() = True Then
                bPing = True
                If GetUserFromWS() = False Then
                    Return False
                End If
            Else
                bPing = False
                ' Blocks the calling thread for a full minute before the single retry. If the
                ' retry also fails, bPing stays False and the method returns False below.
                Threading.Thread.Sleep(60000)
                Common.WriteLog("Error-InitializeForm159: " & System.DateTime.Now.ToString & " - PING FAILED")
                If PingWebService() = True Then
                    bPing = True
                    If GetUserFromWS() = False Then
                        Return False
                    End If
                End If
            End If
            ' Logs the email and device id after every attempt, successful or not.
            Common.WriteLog("Email: " & System.DateTime.Now.ToString & "- " & Common.gblEmail)
            Common.WriteLog("DeviceID: " & System.DateTime.Now.ToString & "- " & Common.gblDeviceID)
        Catch ex As Exception
            Common.WriteLog("Error-InitializeForm175: " & System.DateTime.Today.ToString & " " & ex.Message)
        End Try

        If bPing = True Then
            Try
                GetUserCloudSettings(Common.gblUser.email, Common.gblUser.password)
                ' The provider folder is resolved and saved only for a fresh login or when no
                ' provider name is stored yet. GetAIFolder then sets the in-memory folders every
                ' time.
                If bNewLogin = True OrElse GetCloud(Common.gProfile).Length = 0 Then
                    SetCloudFolder()
                End If
                GetAIFolder()
                ' The login is posted before the browser flags are set. If the browser was
                ' destroyed, AttemptLogintoPage returns early, and ReOpenForm below recreates the
                ' browser and posts again.
                AttemptLogintoPage()
            Catch ex As Exception
                Common.WriteLog("Error-InitializeForm190: " & System.DateTime.Today.ToString & " " & ex.Message)
            End Try
            Try
                If WebBrowser1 Is Nothing Then
                    ReOpenForm()
                End If
                ' Exposes this instance to page script as window.external, and switches off
                ' drag-and-drop, the context menu and shortcuts.
                WebBrowser1.ObjectForScripting = Me
                WebBrowser1.AllowWebBrowserDrop = False
                WebBrowser1.IsWebBrowserContextMenuEnabled = False
                WebBrowser1.WebBrowserShortcutsEnabled = False
            Catch ex As Exception
                Common.WriteLog("Error-InitializeForm204: " & System.DateTime.Today.ToString & " " & ex.Message)
            End Try
            Try
                Dim sError As String = ""
                ' Starts the poll only if the client process isn't found and the timer isn't
                ' already running, so a second call doesn't start a second wait.
                If CheckCloudServiceRunning(sError) = False AndAlso TmrCheckCloudServiceRunning.Enabled = False Then
                    TmrCheckCloudServiceRunning.Interval = 60000
                    TmrCheckCloudServiceRunning.Start()
                    ' Waits, pumping messages, until the timer finds the cloud client and stops.
                    Do While TmrCheckCloudServiceRunning.Enabled
                        ' DoEvents lets the timer's Tick run on this thread; without it the loop
                        ' would never end. Sleeping 100 ms keeps the loop from spinning.
                        Application.DoEvents()
                        Threading.Thread.Sleep(100)
                    Loop
                End If
            Catch ex As Exception
                Common.WriteLog("Error-InitializeForm222: " & System.DateTime.Today.ToString & " " & ex.Message)
            End Try
        Else
            Return False
        End If
        user = Common.gblUser
        Return True
    End Function

    ''' <summary>
    ''' Resolves the local folder of the user's first cloud setting and records the provider name
    ''' and recent-items path in the registry. Storage_ID chooses the path reader; one listed id and
    ''' all unknown ids give an empty path. A path of two or more characters becomes the active
    ''' items folder, e.g. "C:\Dropbox" gives "C:\Dropbox\(Recent Items)". Shorter results or failed
    ''' lookups store the provider name with an empty path.
    ''' </summary>
    Private Sub SetCloudFolder()
        Dim sResult As String = ""
        Try

            If (Common.gblCloudSettingList.GetUserCloudSettingsResult(0) IsNot Nothing) Then
                Select Case Common.gblCloudSettingList.GetUserCloudSettingsResult(0).Storage_ID.ToString
                    Case "b2473b1e-4c8c-4e36-ae4e-e01115ce7cdb" 'DropBox
                        sResult = GetDropBoxPath()
                    Case "32ce4c13-99c8-4ff1-8933-9cbd6e829c3b"
                        sResult = GetSkydrivePath()
                    Case "8b63764b-3608-4603-b723-203242c0d180"
                        sResult = GetGoogleDrivePath()
                    Case "6d12e68b-9e9a-4882-b67f-779dc76bd26c"
                        sResult = GetBoxPath()
                    Case "842a5350-0a92-439d-9de1-88532319432e"
                    Case Else
                        sResult = ""
                End Select
            End If
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        ' Path readers can return Nothing (a missing registry value), so the result is normalised
        ' before Length is read.
        If sResult Is Nothing Then
            sResult = ""
        End If
        Try
            If sResult.Length > 1 Then
                Common.gblCloudActiveItemsFolder = sResult + "\(Recent Items)"
                SetCloudProviderRegistry(CStr(Common.gblCloudSettingList.GetUserCloudSettingsResult(0).Provider_Name), Common.gblCloudActiveItemsFolder)
            Else
                SetCloudProviderRegistry(CStr(Common.gblCloudSettingList.GetUserCloudSettingsResult(0).Provider_Name), "")
            End If


        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub
    ''' <summary>
    ''' Runs each minute while InitializeForm waits, and stopping the timer ends that wait. The
    ''' warning appears only when the check put a provider name in sError and the warning hasn't
    ''' been shown yet.
    ''' </summary>
    Private Sub TmrCheckCloudServiceRunning_Tick(sender As Object, e As EventArgs) Handles TmrCheckCloudServiceRunning.Tick
        Try
            Dim sError As String = ""
            If CheckCloudServiceRunning(sError) = False Then
                If bCLoudMessage = False Then
                    If sError.Length > 0 Then
                        MsgBox("Peldavan detected that " & sError & " is not running. Please start the service.", MsgBoxStyle.Critical, "Peldavan")
                        bCLoudMessage = True
                    End If
                End If
            Else
                TmrCheckCloudServiceRunning.Stop()
            End If
        Catch ex As Exception
            Common.WriteLog("Error-InitializeForm300 " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Sub
    ''' <summary>
    ''' Loads the user with the stored credentials. If the failure message starts with the
    ''' name-resolution error, it returns False without prompting. Any other failure shows the login
    ''' dialog and reloads credentials from the registry, but then returns True without loading the
    ''' user again. An exception returns False by the function's default.
    ''' </summary>
    Private Function GetUserFromWS() As Boolean
        Dim serror As String = "'"
        Try

            If GetUser(Common.gblEmail, Common.gblPwd, serror) = False Then
                ' IndexOf = 0 means the error text begins with this phrase, not merely contains
                ' it.
                If serror.IndexOf("The remote name could not be resolved") = 0 Then

                    Return False
                Else
                    Dim frmLogin As New GalneBex.frmLogin
                    If frmLogin.ShowDialog() = DialogResult.OK Then
                        Common.gblEmail = GetEmail(Common.gProfile)
                        Common.gblPwd = GetPwd(Common.gProfile)
                    Else

                        Return False


                    End If
                    frmLogin = Nothing

                End If

            End If

            Return True
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try


    End Function

    ''' <summary>
    ''' Posts the stored email and password as a form to the login page, with the ReturnUrl chosen
    ''' by iDisplayMode. The fields are URL-escaped, so "a+b@x" is sent as "a%2Bb%40x". Example:
    ''' mode 3 with sActiveItem "42" sends ReturnUrl=/WebApp/LinkPane/42. Does nothing when the
    ''' browser has been destroyed.
    ''' </summary>
    Private Sub AttemptLogintoPage()
        Try

            If (WebBrowser1 Is Nothing) Then
                Return
            End If
            ' Does a full refresh before navigating; the POST that follows replaces whatever page
            ' was loaded.
            WebBrowser1.Refresh(WebBrowserRefreshOption.Completely)
            Dim serData As String = ""
            Dim sEmail As String = Uri.EscapeDataString(If(Common.gblUser.email, ""))
            Dim sPassword As String = Uri.EscapeDataString(If(CStr(Common.gblUser.password), ""))
            Select Case iDisplayMode
                Case 1
                    serData = "email=" & sEmail & "&password=" & sPassword & "&shell=true&deviceid=null&ReturnUrl=/WebApp/ActivePane/"
                Case 2
                    serData = "email=" & sEmail & "&password=" & sPassword & "&shell=true&deviceid=null&ReturnUrl=/WebApp/LinkPane/"
                Case 3
                    serData = "email=" & sEmail & "&password=" & sPassword & "&shell=true&deviceid=null&ReturnUrl=/WebApp/LinkPane/" & sActiveItem

                Case Else
                    serData = "email=" & sEmail & "&password=" & sPassword & "&shell=true&deviceid=null"
            End Select

            Dim myBytes As Byte() = Encoding.UTF8.GetBytes(serData)
            ' Passing a body makes the browser send a POST, and the header tells the server the
            ' body is form-encoded.
            WebBrowser1.Navigate(LoginPageUri, "_self", myBytes, "Content-Type: application/x-www-form-urlencoded")

        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

        End Try
    End Sub

    ''' <summary>
    ''' Filters every navigation. File URLs are cancelled, and http(s) is allowed only to app hosts.
    ''' The browser's navcancl error page offers a retry that rebuilds the browser and logs in
    ''' again. Other schemes pass.
    ''' </summary>
    Private Sub WebBrowser1_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles WebBrowser1.Navigating
        ' Lets exactly one navigation through unchecked after OpenItem has started a file.
        If bOpenItem = True Then
            bOpenItem = False
            Return

        End If
        Try
            If e.Url.Scheme = "file" Then
                e.Cancel = True
                Return
            End If

            If e.Url.Scheme = "http" OrElse e.Url.Scheme = "https" Then
                If Not IsAppHost(e.Url.Host) Then
                    e.Cancel = True
                    Return
                End If
            ElseIf e.Url.Scheme = "res" Then
                ' The res: page the embedded browser loads when a page can't be reached.
                If e.Url.LocalPath = "/navcancl.htm" Then
                    Dim result As DialogResult = MessageBox.Show("The Internet is not available. Please check your connections.", "Peldavan", MessageBoxButtons.RetryCancel, MessageBoxIcon.Error)
                    If (result = DialogResult.Retry) Then
                        ' The browser is removed, disposed and cleared so that ReOpenForm sees
                        ' Nothing and builds a fresh one.
                        Me.Controls.Remove(WebBrowser1)
                        WebBrowser1.Dispose()
                        WebBrowser1 = Nothing
                        ReOpenForm()
                    End If


                End If
            End If
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

    ''' <summary>
    ''' Disposes and drops the browser. IsWebBrowserAlive then returns False, and ReOpenForm creates
    ''' a new browser.
    ''' </summary>
    Public Sub DestroyWebBrowser()
        Try

            If WebBrowser1 IsNot Nothing Then
                WebBrowser1.Dispose()
                Me.Controls.Remove(WebBrowser1)
                WebBrowser1 = Nothing
            End If

        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

    Public Function IsWebBrowserAlive() As Boolean
        Dim bIsWebBrowserAlive As Boolean
        Try

            If WebBrowser1 Is Nothing Then
                bIsWebBrowserAlive = False
            Else
                bIsWebBrowserAlive = True
            End If

        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return bIsWebBrowserAlive
    End Function


    ''' <summary>
    ''' Rebuilds the browser if it was destroyed, then always posts the login and shows the control.
    ''' Unlike InitializeForm, this setup allows drops onto the browser.
    ''' </summary>
    Public Sub ReOpenForm()
        If WebBrowser1 Is Nothing Then
            Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
            Try

                Me.WebBrowser1.Location = New System.Drawing.Point(0, 0)
                Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
                Me.WebBrowser1.Name = "WebBrowser1"
                ' Initial size only; the Dock = Fill set below makes the browser follow the
                ' control's size.
                Me.WebBrowser1.Size = New System.Drawing.Size(949, 692)
                Me.WebBrowser1.TabIndex = 0
                Me.Controls.Add(Me.WebBrowser1)
            Catch ex As Exception
                Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try
            Try
                WebBrowser1.ObjectForScripting = Me
                WebBrowser1.AllowWebBrowserDrop = True
                WebBrowser1.IsWebBrowserContextMenuEnabled = False
                WebBrowser1.WebBrowserShortcutsEnabled = False
                WebBrowser1.Dock = System.Windows.Forms.DockStyle.Fill
            Catch ex As Exception
                Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

            End Try
        End If
        AttemptLogintoPage()
        Me.Show()
        Me.Visible = True
        Me.Focus()

    End Sub
    ''' <summary>
    ''' Maps the stored provider name, ignoring case, to a client process name and reports whether
    ''' such a process is running. On failure, sError receives the provider name for the warning.
    ''' For "OneDrive", a process named "skydrive" is also accepted. Example: a stored "Dropbox"
    ''' becomes "DROPBOX", so the check looks for "DropBox" processes. An exception returns False.
    ''' </summary>
    Private Function CheckCloudServiceRunning(ByRef sError As String) As Boolean
        Dim sProcess As Process()

        Dim cloud As String = GetCloud(Common.gProfile)
        Dim sProcessName As String = ""
        Try
            Select Case cloud.ToUpper

                Case "BOX"
                    sProcessName = "BoxSync"
                Case "DROPBOX"
                    sProcessName = "DropBox"
                Case "GOOGLE DRIVE"
                    sProcessName = "googledrivesync"
                Case "SKYDRIVE"
                    sProcessName = "skydrive"
                Case "ONEDRIVE"
                    sProcessName = "onedrive"
            End Select
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            sProcess = System.Diagnostics.Process.GetProcessesByName(sProcessName)


            If sProcess.Length > 0 Then
                Return True
            Else
                sError = cloud
                If sProcessName = "onedrive" Then
                    sProcessName = "skydrive"
                    sProcess = System.Diagnostics.Process.GetProcessesByName(sProcessName)


                    If sProcess.Length > 0 Then
                        Return True
                    Else
                        Return False
                    End If

                Else
                    Return False
                End If

            End If


        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            sError = cloud
        End Try

    End Function
    ''' <summary>
    ''' Reads the stored provider name (value "PV" under the profile key) and decodes it with
    ''' Common.base64Decode. Returns "" on an exception.
    ''' </summary>
    Private Function GetCloud(ByVal sProfile As String) As String
        Try
            Dim sResult As String = ""
            Dim serValue As String = ""
            serValue = CType(My.Computer.Registry.GetValue(Common.pubRegKey & sProfile, "PV", Nothing), String)
            If My.Computer.Registry.GetValue(Common.pubRegKey & sProfile, "PV", Nothing) IsNot Nothing Then
                sResult = serValue
            End If
            sResult = Common.base64Decode(sResult)
            Return sResult
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Launches two rundll32 processes with the Internet Options tracks-clearing entry point and
    ''' does not wait for them.
    ''' </summary>
    Private Sub ClearBrowserCache()
        Try
            Process.Start("rundll32.exe", "InetCpl.cpl,ClearMyTracksByProcess 255")
            Process.Start("rundll32.exe", "InetCpl.cpl,ClearMyTracksByProcess 4351")

        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

        End Try
    End Sub
    ''' <summary>
    ''' Performs the same provider-path lookup as SetCloudFolder but only updates memory. With a
    ''' path of two or more characters, it sets the active items folder and the "(Related Items)"
    ''' folder inside it, e.g. "C:\Box Sync\(Recent Items)\(Related Items)". Otherwise both folders
    ''' keep their previous values.
    ''' </summary>
    Private Sub GetAIFolder()
        Dim sResult As String = ""
        Try

            If (Common.gblCloudSettingList.GetUserCloudSettingsResult(0) IsNot Nothing) Then
                Select Case Common.gblCloudSettingList.GetUserCloudSettingsResult(0).Storage_ID.ToString
                    Case "b2473b1e-4c8c-4e36-ae4e-e01115ce7cdb" 'DropBox
                        sResult = GetDropBoxPath()
                    Case "32ce4c13-99c8-4ff1-8933-9cbd6e829c3b"
                        sResult = GetSkydrivePath()
                    Case "8b63764b-3608-4603-b723-203242c0d180"
                        sResult = GetGoogleDrivePath()
                    Case "6d12e68b-9e9a-4882-b67f-779dc76bd26c"
                        sResult = GetBoxPath()
                    Case "842a5350-0a92-439d-9de1-88532319432e"
                    Case Else
                        sResult = ""
                End Select
            End If

        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        If sResult Is Nothing Then
            sResult = ""
        End If
        Try
            If sResult.Length > 1 Then
                Common.gblCloudActiveItemsFolder = sResult & "\(Recent Items)"
                Common.gblCloudRelatedItemsFolder = Common.gblCloudActiveItemsFolder & "\(Related Items)"
            End If


        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Sub

    ''' <summary>
    ''' Fills Common.gblCloudSettingList and copies the first setting's provider name onto the user.
    ''' This class only ever uses the first entry.
    ''' </summary>
    Private Function GetUserCloudSettings(ByVal email As String, ByVal pwd As String) As Boolean
        Try
            Dim Success As Boolean = False
            Success = FileSync.UserFunctions.GetUserCloudSettings(email, pwd, Common.gblCloudSettingList)
            If Common.gblCloudSettingList.GetUserCloudSettingsResult.Count > 0 Then
                Common.gblUser.cloudprovider = Common.gblCloudSettingList.GetUserCloudSettingsResult(0).Provider_Name

            End If

            Return Success
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns the device id stored under the profile key, decoded. If none is stored, it generates
    ''' a GUID, saves it encoded and returns it as generated, so later calls read back the same id.
    ''' If the save fails, the new GUID is still returned, and the next run generates another.
    ''' </summary>
    Private Function GetDeviceID() As String
        Try
            Dim DID As String = ""
            Dim serValue As String = ""
            serValue = CType(My.Computer.Registry.GetValue(Common.pubRegKey & GetProfile(), "DID", Nothing), String)
            If My.Computer.Registry.GetValue(Common.pubRegKey & GetProfile(), "DID", Nothing) IsNot Nothing Then
                DID = serValue
                DID = Common.base64Decode(DID)
            Else
                Dim user As String = ""
                user = Environment.UserName
                Try
                    DID = Guid.NewGuid().ToString()
                    My.Computer.Registry.SetValue(Common.pubRegKey & user, "DID", Common.EncodePwd(DID))
                Catch ex As Exception
                    Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try
            End If
            Return DID
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Loads the user into Common.gblUser through the service. sError carries the service's failure
    ''' text back to GetUserFromWS.
    ''' </summary>
    Private Function GetUser(ByVal email As String, ByVal pwd As String, ByRef sError As String) As Boolean
        Try
            Return FileSync.UserFunctions.InitializeUser(email, pwd, Common.gblUser, sError)
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the email from value "E1" and decodes it with Common.base64Decode. An exception yields
    ''' "".
    ''' </summary>
    Private Function GetEmail(ByVal sProfile As String) As String
        Try
            Dim sResult As String = ""
            Dim serValue As String = ""
            serValue = CType(My.Computer.Registry.GetValue(Common.pubRegKey & sProfile, "E1", Nothing), String)
            If My.Computer.Registry.GetValue(Common.pubRegKey & sProfile, "E1", Nothing) IsNot Nothing Then
                sResult = serValue
            End If
            sResult = Common.base64Decode(sResult)
            Return sResult
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same as GetEmail, but for value "P1".
    ''' </summary>
    Private Function GetPwd(ByVal sprofile As String) As String
        Try

            Dim sResult As String = ""
            Dim serValue As String = ""
            serValue = CType(My.Computer.Registry.GetValue(Common.pubRegKey & sprofile, "P1", Nothing), String)
            If My.Computer.Registry.GetValue(Common.pubRegKey & sprofile, "P1", Nothing) IsNot Nothing Then
                sResult = serValue
            End If
            sResult = Common.base64Decode(sResult)
            Return sResult
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Dropbox records its root path as a Base64 line in host.db, and the second line is decoded as
    ''' ASCII. A missing file or one with fewer than two lines throws and yields "".
    ''' </summary>
    Private Function GetDropBoxPath() As String
        Try

            Dim strHostDBPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Dropbox\host.db")


            Dim allLines As String() = File.ReadAllLines(strHostDBPath)

            Dim bytPath As Byte() = System.Convert.FromBase64String(allLines(1))
            Return System.Text.Encoding.ASCII.GetString(bytPath)

        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Tries the SkyDrive key first and falls back to the OneDrive key. Returns Nothing if neither
    ''' key has a UserFolder value.
    ''' </summary>
    Private Function GetSkydrivePath() As String
        Try

            Dim dbPath As String = ""

            dbPath = CType(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\SkyDrive", "UserFolder", Nothing), String)
            If dbPath Is Nothing Then
                dbPath = CType(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\OneDrive", "UserFolder", Nothing), String)
            End If
            Return dbPath

        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return ""
        End Try
    End Function
    Private Function GetGoogleDrivePath() As String
        Try


            Dim data As String = ""
            Dim data2 As String = ""
            Dim dbPath As String = ""

            Dim appDBPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Google\\Drive\\sync_config.db")


            Dim tmpPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            tmpPath = tmpPath & "\Peldavan\Peldavan\temp.db"


            ' The database is read through a copy in the app's data folder, which is overwritten
            ' each time and deleted afterwards. A failure to delete it is ignored.
            File.Copy(appDBPath, tmpPath, True)

            'Copies to tmp file
            data = File.ReadAllText(tmpPath, Encoding.ASCII)
            data2 = data.Substring(data.IndexOf("local_sync_root_pathvalue") + 29)

            Dim i As Integer = 0
            i = data2.IndexOf(Char.ConvertFromUtf32(24))
            ' Position 0 is also treated as not found, so an empty path falls through to the
            ' char-30 search.
            If i > 0 Then
                dbPath = data2.Substring(0, i)
            Else
                dbPath = data2.Substring(0, data2.IndexOf(Char.ConvertFromUtf32(30)))
            End If
            If Not Directory.Exists(dbPath) Then
                dbPath = data2.Substring(0, data2.IndexOf("Google Drive", 0) + 12)
            End If

            Try
                If (File.Exists(tmpPath)) Then
                    File.Delete(tmpPath)
                End If
            Catch ex As Exception

            End Try

            Return dbPath

        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reads the Box root from the registry, or else uses a default of C:\Users\&lt;user
    ''' name&gt;\Box Sync. As a side effect, it caches the Box Edit path, upper-cased, in
    ''' Common.gblBoxEditPath.
    ''' </summary>
    Private Function GetBoxPath() As String
        Try

            Dim dbPath As String = ""
            dbPath = CType(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Box.net\BoxDesktop\LastLoggedInUserInfoKey", "SyncRootPath", Nothing), String)
            If dbPath Is Nothing Then
                dbPath = "C:\Users\" & GetProfile() & "\Box Sync"

            End If
            Common.gblBoxEditPath = CType(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Box\Box Edit", "Path", Nothing), String)
            If Common.gblBoxEditPath IsNot Nothing Then
                Common.gblBoxEditPath = Common.gblBoxEditPath.ToUpper
            End If
            Return dbPath

        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Always returns True, since the Try body cannot fail.
    ''' </summary>
    Public Function IsShellActive() As Boolean
        Try
            Return True
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Takes an encrypted email and password from page script. Each is decrypted, saved to the
    ''' registry and set on the user separately, so a failure in one doesn't stop the other.
    ''' WriteRegistry skips empty values, which is why each call passes "" for the other field.
    ''' </summary>
    Public Sub userSettingChanged(ByVal email As String, ByVal password As String)
        Dim sEmail As String = ""
        Dim sPWD As String = ""
        Try
            sEmail = Unprotect(email, "PeldavanWebApp")
            WriteRegistry(sEmail, "")
            Common.gblUser.email = sEmail
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            sPWD = Unprotect(password, "PeldavanWebApp")
            WriteRegistry("", sPWD)
            Common.gblUser.password = sPWD


        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try


    End Sub

    ''' <summary>
    ''' Decrypts Base64 DES ciphertext using the first eight UTF-8 bytes of purpose as the key and a
    ''' fixed IV. Null or empty text returns Nothing. Any failure (purpose shorter than eight
    ''' characters, bad Base64, wrong padding) also returns Nothing, because the catch leaves the
    ''' function without a Return.
    ''' </summary>
    Public Shared Function Unprotect(ByVal text As String, ByVal purpose As String) As String

        Try
            If String.IsNullOrEmpty(text) Then Return Nothing
            ' Restores '+' characters that URL form decoding turns into spaces; Base64 never
            ' contains spaces.
            text = Replace(text, " ", "+")
            Dim des As DESCryptoServiceProvider
            Dim btPurpose As Byte() = New Byte() {}
            Dim encrypted As Byte()
            Dim bIV As Byte()
            bIV = New Byte(7) {18, 52, 86, 120, &H90, &HAB, &HCD, 239}

            ' This buffer is replaced by the decoded bytes a few lines down.
            encrypted = New Byte(text.Length - 1) {}
            btPurpose = Encoding.UTF8.GetBytes(purpose.Substring(0, 8))
            des = New DESCryptoServiceProvider
            encrypted = Convert.FromBase64String(text)

            Dim msOut As MemoryStream = New MemoryStream
            Dim crypt As CryptoStream = New CryptoStream(msOut, des.CreateDecryptor(btPurpose, bIV), CryptoStreamMode.Write)
            crypt.Write(encrypted, 0, encrypted.Length)
            crypt.FlushFinalBlock()


            Return Encoding.UTF8.GetString(msOut.ToArray)

        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Function

    ''' <summary>
    ''' Makes sure the application key and the user's subkey exist, then writes each non-empty value
    ''' encoded with Common.EncodePwd: the email as "E1" and the password as "P1". An empty string
    ''' leaves the stored value unchanged.
    ''' </summary>
    Private Sub WriteRegistry(ByVal email As String, ByVal password As String)
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim sProfile As String = ""
        sProfile = System.Environment.UserName
        regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)
        Try
            If regKey Is Nothing Then
                Using softwareKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\", True)
                    regKey = softwareKey.CreateSubKey("Peldavan")
                End Using
            End If
            ' Creates the profile subkey before SetValue so the per-user path exists, and closes
            ' the handle at once.
            regKey.CreateSubKey(sProfile).Close()
            Try
                If email.Length > 0 Then
                    My.Computer.Registry.SetValue(Common.pubRegKey & sProfile, "E1", Common.EncodePwd(email))

                End If
            Catch ex As Exception
                Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try
            Try
                If password.Length > 0 Then
                    My.Computer.Registry.SetValue(Common.pubRegKey & sProfile, "P1", Common.EncodePwd(password))
                End If
            Catch ex As Exception
                Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        regKey.Close()
    End Sub
    ''' <summary>
    ''' Fills oitem from the service using the ids set on it. Returns False on an exception.
    ''' </summary>
    Private Function GetItem(ByRef oitem As FileSync.Item) As Boolean
        Try
            Return FileSync.ItemFunctions.GetItem(Common.gblUser.email, Common.gblUser.password, oitem)

        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Opens every file linked to an active item. Each link's recorded path is used if it exists;
    ''' otherwise the copy under "(Related Items)\&lt;active item name&gt;\&lt;link name&gt;" is
    ''' tried. Each link that can't be found shows its own message, so three missing links mean
    ''' three message boxes.
    ''' </summary>
    Public Sub OpenLinksFromActiveId(ByVal ActiveItemID As String)
        Try


            Dim coll As FileSync.GetItemLinkResult = New FileSync.GetItemLinkResult

            GetAllLinkItems(ActiveItemID, coll)


            Dim oitem As New FileSync.Item
            oitem.item_ID = ActiveItemID
            oitem.Device_ID = Common.gblDeviceID
            ' The active item's name is needed only for the fallback path. If the lookup leaves
            ' item_name as Nothing, every missing link reports not found.
            GetItem(oitem)


            If coll.GetItemLinkResult.Count > 0 Then

                Dim I As Integer
                For I = 0 To coll.GetItemLinkResult.Count - 1
                    Dim item As FileSync.Item
                    item = coll.GetItemLinkResult(I)
                    Dim FilePath As String
                    FilePath = CType(item.item_path_details, String)
                    If File.Exists(FilePath) Then

                        Process.Start(FilePath)
                    Else
                        If Not oitem.item_name Is Nothing Then
                            Dim targetFile As String = ""
                            targetFile = Common.gblCloudRelatedItemsFolder & "\" & oitem.item_name & "\" & item.item_name
                            If File.Exists(targetFile) Then

                                Process.Start(targetFile)

                            Else
                                MsgBox("Item could not be found.", MsgBoxStyle.Information, "Peldavan")
                            End If
                        Else
                            MsgBox("Item could not be found.", MsgBoxStyle.Information, "Peldavan")
                        End If
                    End If

                Next I

            End If



        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

    ''' <summary>
    ''' Opens a related file by trying, in order: the given path, the active items folder by file
    ''' name, and "(Related Items)\&lt;active item name&gt;" by file name. If none exists, it
    ''' records history 4 on the item through the service and polls the active items folder once a
    ''' second for the file. The loop runs 61 times (counter 1 to 61), followed by a final check and
    ''' a not-found message.
    ''' </summary>
    Public Sub OpenItem(ByVal RelatedItemID As String, ByVal strFileName As String)
        Try

            If File.Exists(strFileName) Then
                Process.Start(strFileName)
                ' The flag is set only on this branch; the next browser navigation then skips
                ' filtering once.
                bOpenItem = True
            Else
                ' Only the file name part is used. For example, "D:\x\report.docx" is looked up as
                ' "<active items folder>\report.docx".
                Dim fii As New System.IO.FileInfo(strFileName)

                Dim targetFile As String = ""
                targetFile = Common.gblCloudActiveItemsFolder & "\" & fii.Name

                If File.Exists(targetFile) Then


                    Process.Start(targetFile)

                Else
                    Dim oitem As New FileSync.Item
                    oitem.item_ID = RelatedItemID
                    GetItem(oitem)


                    Dim targetFile2 As String = ""

                    targetFile2 = Common.gblCloudActiveItemsFolder & "\" & "(Related Items)" & "\" & oitem.ActiveItemName & "\" & fii.Name

                    If File.Exists(targetFile2) Then

                        Process.Start(targetFile2)
                    Else


                        Try
                            ' The code from here blocks the calling thread for up to about a
                            ' minute while polling.
                            oitem.History = 4
                            FileSync.ItemFunctions.UpdateHistory(Common.gblUser.email, Common.gblUser.password, oitem)
                            Dim iCounter As Short = 0
                            Do
                                Threading.Thread.Sleep(1000)
                                iCounter = CType(iCounter + 1, Short)
                                If File.Exists(targetFile) Then


                                    Process.Start(targetFile)
                                    Exit Sub
                                End If
                            Loop Until iCounter > 60


                            If File.Exists(targetFile) Then


                                Process.Start(targetFile)
                            Else
                                MsgBox("Item could not be found.", MsgBoxStyle.Information, "Peldavan")
                            End If
                        Catch ex As Exception
                            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub
    ''' <summary>
    ''' Fills coll with the links of the given active item for this user and device. Returns False
    ''' on an exception.
    ''' </summary>
    Private Function GetAllLinkItems(ByVal sActiveItemID As String, ByRef coll As Object) As Boolean
        Try
            Return FileSync.ItemFunctions.GetAllLinkItems(Common.gblUser.email, Common.gblUser.password, Common.gblDeviceID, sActiveItemID, coll)

        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Only stores the id; RefreshRecentItemsPane sends it to the page.
    ''' </summary>
    Sub ActiveItem(ByVal itemID As String)
        Try
            priActiveItemID = itemID
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the stored email, password, provider name and provider path. Each value has its own
    ''' Try, so one failure doesn't stop the rest. DeleteValue with False doesn't throw when the
    ''' value is absent.
    ''' </summary>
    Sub ResetCredentials()
        Dim regKey As Microsoft.Win32.RegistryKey
        Try
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\" & GetProfile() & "\", True)

            If regKey IsNot Nothing Then
                regKey.DeleteValue("E1", False)
            End If
            regKey.Close()
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\" & GetProfile() & "\", True)

            If regKey IsNot Nothing Then
                regKey.DeleteValue("P1", False)
            End If
            regKey.Close()
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\" & GetProfile() & "\", True)

            If regKey IsNot Nothing Then
                regKey.DeleteValue("PV", False)
            End If
            regKey.Close()
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\" & GetProfile() & "\", True)

            If regKey IsNot Nothing Then
                regKey.DeleteValue("PVPATH", False)
            End If
            regKey.Close()
        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Sub

    ''' <summary>
    ''' The Windows user name is the profile key name used by all registry reads and writes in this
    ''' class.
    ''' </summary>
    Private Function GetProfile() As String

        Try
            Return System.Environment.UserName

        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Stores the provider name as "PV" and the folder path as "PVPATH", both encoded with
    ''' Common.EncodePwd. GetCloud reads "PV" back for the process check. Creates the application
    ''' key and user subkey first when they are missing.
    ''' </summary>
    Private Sub SetCloudProviderRegistry(ByVal sCloud As String, ByVal sPath As String)
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim sProfile As String = ""
        sProfile = System.Environment.UserName
        regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)
        Try
            If regKey Is Nothing Then
                Using softwareKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\", True)
                    regKey = softwareKey.CreateSubKey("Peldavan")
                End Using
            End If
            regKey.CreateSubKey(sProfile).Close()

            My.Computer.Registry.SetValue(Common.pubRegKey & sProfile, "PV", Common.EncodePwd(sCloud))
            My.Computer.Registry.SetValue(Common.pubRegKey & sProfile, "PVPATH", Common.EncodePwd(sPath))


        Catch ex As Exception
            Common.WriteLog("Error: " & System.DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        regKey.Close()
    End Sub
End Class
