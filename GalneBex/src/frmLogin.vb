' Runs a login form and a sign-up form on one window, swapping between two panels. Login validates
' email and password, pings the web service, then fetches the user, retrying once after five
' seconds. Sign-up validates five inputs and registers a new account in one attempt. On success,
' both paths store the credentials through EncodePwd under a registry subkey named for the Windows
' user, start the companion executable if it is not running, and set DialogResult OK. Validation
' failures set DialogResult to None and show a label beside each failing field, and most steps log
' exceptions instead of raising them.
Imports Microsoft.Win32

Public Class frmLogin

    ''' <summary>
    ''' Hides every validation and error label on both panels, so a new click shows only the
    ''' messages from its own checks. Both button handlers call it first.
    ''' </summary>
    Private Sub ResetLabels()
        lblInvalid.Visible = False
        lblEmail.Visible = False
        lblPwd.Visible = False
        lblEmailFormatted.Visible = False
        lblPwdFormat.Visible = False
        lblAccountExists.Visible = False
        lblFirst.Visible = False
        lblLast.Visible = False
        lblEmail2.Visible = False
        lblPwd2.Visible = False
        lblCloud.Visible = False
        lblEmailFormatted2.Visible = False
        lblPwdFormat2.Visible = False
    End Sub

    ''' <summary>
    ''' Sends gblUser's email and password to the ping, not the text boxes. If an exception occurs,
    ''' it is logged and the function ends without Return, which yields False, and the login path
    ''' treats that as no Internet.
    ''' </summary>
    Private Function PingWebService() As Boolean
        Try
            Return UserFunctions.PingWS(gblUser.email, gblUser.password)
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & _
                              ex.Message & " -" & _
                              ex.StackTrace.Substring(ex.StackTrace.Length - 8))
        End Try
    End Function

    ''' <summary>
    ''' The email checks run before the password checks, so each failing field shows its own label.
    ''' The service is contacted only when every check passes.
    ''' </summary>
    Private Sub btnLogin_Click(sender As System.Object, e As System.EventArgs) Handles btnLogin.Click
        ResetLabels()
        Dim blnInvalid As Boolean = False
        Try
            ' A blank or whitespace-only email shows the required label and skips the format
            ' check, so only one email message appears.
            If Trim(txtEmail.Text).Length < 1 Then
                lblEmail.Visible = True
                txtEmail.Focus()
                blnInvalid = True
            Else
                If Not IsValidEmailFormat(txtEmail.Text) Then
                    lblEmailFormatted.Visible = True
                    txtEmail.Focus()
                    blnInvalid = True
                End If
            End If
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & _
                              ex.Message & " -" & _
                              ex.StackTrace.Substring(ex.StackTrace.Length - 8))
        End Try
        Try
            If Trim(txtPwd.Text).Length < 1 Then
                lblPwd.Visible = True
                ' Focus moves to the password only when the email passed. When both fields are
                ' blank, focus returns to the email box.
                If blnInvalid = False Then
                    txtPwd.Focus()
                Else
                    txtEmail.Focus()
                End If
                blnInvalid = True
            Else
                If Not IsValidPasswordFormat(txtPwd.Text) Then
                    lblPwdFormat.Visible = True
                    txtPwd.Focus()
                    blnInvalid = True
                End If
            End If
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & _
                              ex.Message & " -" & _
                              ex.StackTrace.Substring(ex.StackTrace.Length - 8))
        End Try
        If blnInvalid Then
            ' Setting the form's DialogResult back to None keeps the window open when it is shown
            ' as a dialog.
            DialogResult = Windows.Forms.DialogResult.None
            Exit Sub
        Else
            ' A failed first fetch is followed by a five-second wait on the UI thread and one more
            ' attempt. The second result is not checked, so any message comes only from what
            ' GetUserFromWS itself shows.
            If PingWebService() Then
                If Not GetUserFromWS() Then
                    System.Threading.Thread.Sleep(5000)
                    GetUserFromWS()
                End If
            Else
                MsgBox("The Internet is not available. Please check your connections.", vbOKOnly + vbCritical)
                WriteLog("Error: The remote name could not be resolved " & Date.Today.ToString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the product version of GalneBex.dll under the roaming application data folder. When
    ''' the file is missing or unreadable, the version is an empty string, which is still written to
    ''' the registry.
    ''' </summary>
    Private Function GetBuild() As String
        Dim sBuild As String = ""
        Try
            Dim sFile As String = ""
            sFile = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            ' Builds the library path from the per-user roaming application data folder plus a
            ' fixed vendor subfolder.
            sFile = sFile & "\Peldavan\Peldavan\GalneBex.dll"
            If System.IO.File.Exists(sFile) Then
                Dim versionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(sFile)
                sBuild = versionInfo.ProductVersion
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & _
                              ex.Message & " -" & _
                              ex.StackTrace.Substring(ex.StackTrace.Length - 8))
        End Try
        SetBuildRegistry(sBuild)
        Return sBuild
    End Function

    ''' <summary>
    ''' Makes sure the vendor key exists under HKEY_CURRENT_USER\Software. Registry key names ignore
    ''' case, so SOFTWARE and Software refer to the same key. The build string is then written as a
    ''' value named after the library, at the path held in pubRegKey.
    ''' </summary>
    Private Sub SetBuildRegistry(sBuild As String)
        Dim key As Microsoft.Win32.RegistryKey
        'check for existing key
        key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)
        Try
            If key Is Nothing Then
                ' The Software handle is needed only to create the child key, so Using disposes it
                ' at once while key keeps the new child open.
                Using softwareKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\", True)
                    key = softwareKey.CreateSubKey("Peldavan")
                End Using
            End If
            ' SetValue takes a full path string and creates the key if it is absent. The handle
            ' opened above is not used for this write.
            My.Computer.Registry.SetValue(pubRegKey, "GalneBex.dll", sBuild)
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & _
                              ex.Message & " -" & _
                              ex.StackTrace.Substring(ex.StackTrace.Length - 8))
        End Try
        key.Close()
    End Sub

    ''' <summary>
    ''' On success it saves the trimmed credentials, starts the companion process, sets DialogResult
    ''' OK, closes the form and ends the application, then returns True. Any exception is logged and
    ''' the function falls through to its default of False.
    ''' </summary>
    Private Function GetUserFromWS() As Boolean
        Dim sErrorMsg As String
        Try
            sErrorMsg = ""
            If GetUser(sErrorMsg) Then
                WriteRegistry(Trim(txtEmail.Text), Trim(txtPwd.Text))
                LaunchFileStart() 'launch FileStart if it is not already running
                DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
                Application.Exit()
                Return True
            Else
                ' IndexOf = 0 means the message begins with the unresolved-name text; the function
                ' then returns False quietly so the caller can retry. An empty message gives -1,
                ' so it shows the invalid-login label like any other failure.
                If sErrorMsg.IndexOf("The remote name could not be resolved") = 0 Then
                    Return False
                Else
                    lblInvalid.Visible = True
                    lblEmail.Visible = False
                    lblPwd.Visible = False
                    DialogResult = Windows.Forms.DialogResult.None
                    Return False
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & _
                              ex.Message & " -" & _
                              ex.StackTrace.Substring(ex.StackTrace.Length - 8))
        End Try
    End Function

    ''' <summary>
    ''' Process names are uppercased before the substring test, so any casing matches, and the first
    ''' match stops the scan. The executable is started only when no match was found and the file
    ''' exists; its relative path is resolved against the current working directory.
    ''' </summary>
    Private Sub LaunchFileStart()
        'start FileStart if it hasn't been started yet
        Try
            Dim blnAlreadyRunning As Boolean = False
            Dim objProcess As System.Diagnostics.Process
            Dim strProcessName As String
            For Each objProcess In System.Diagnostics.Process.GetProcesses
                strProcessName = objProcess.ProcessName
                If strProcessName.ToUpper.Contains("FILESTART") Then
                    blnAlreadyRunning = True
                    Exit For
                End If
            Next
            If Not blnAlreadyRunning Then
                'launch FileStart
                If System.IO.File.Exists("FileStart.exe") Then
                    System.Diagnostics.Process.Start("FileStart.exe")
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & _
                              ex.Message & " -" & _
                              ex.StackTrace.Substring(ex.StackTrace.Length - 8))
        End Try
    End Sub

    ''' <summary>
    ''' The checks run in this order: cloud, password, email, last name, first name, and each
    ''' failure calls Focus. The last failing field checked keeps focus. For example, if the
    ''' password and the first name both fail, focus ends on the first name.
    ''' </summary>
    Private Sub btnSignup_Click(sender As System.Object, e As System.EventArgs) Handles btnSignup.Click
        Dim blnInvalid As Boolean = False
        ResetLabels()
        Try
            ' Index 0 counts as no choice. Load selects it, so the user must pick another item.
            If cmbCloud.SelectedIndex = 0 Then
                lblCloud.Visible = True
                cmbCloud.Focus()
                blnInvalid = True
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & _
                              ex.Message & " -" & _
                              ex.StackTrace.Substring(ex.StackTrace.Length - 8))
        End Try

        Try
            If Trim(txtPwd2.Text).Length < 1 Then
                lblPwd2.Visible = True
                txtPwd2.Focus()
                blnInvalid = True
                ' Exit Try skips the format check once the required label shows, so only one
                ' password message appears.
                Exit Try
            End If
            If Not IsValidPasswordFormat(txtPwd2.Text) Then
                lblPwdFormat2.Visible = True
                txtPwd2.Focus()
                blnInvalid = True
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & _
                              ex.Message & " -" & _
                              ex.StackTrace.Substring(ex.StackTrace.Length - 8))
        End Try
        Try
            If Trim(TxtEmail2.Text).Length < 1 Then
                lblEmail2.Visible = True
                TxtEmail2.Focus()
                blnInvalid = True
                Exit Try
            End If
            If Not IsValidEmailFormat(TxtEmail2.Text) Then
                lblEmailFormatted2.Visible = True
                TxtEmail2.Focus()
                blnInvalid = True
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & _
                              ex.Message & " -" & _
                              ex.StackTrace.Substring(ex.StackTrace.Length - 8))
        End Try
        Try
            If Trim(txtLast.Text).Length < 1 Then
                lblLast.Visible = True
                txtLast.Focus()
                blnInvalid = True
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & _
                              ex.Message & " -" & _
                              ex.StackTrace.Substring(ex.StackTrace.Length - 8))
        End Try
        Try
            If Trim(txtFirst.Text).Length < 1 Then
                lblFirst.Visible = True
                txtFirst.Focus()
                blnInvalid = True
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & _
                              ex.Message & " -" & _
                              ex.StackTrace.Substring(ex.StackTrace.Length - 8))
        End Try
        If blnInvalid Then
            DialogResult = Windows.Forms.DialogResult.None
            Exit Sub
        Else
            Dim sErrorMsg As String

            Try
                sErrorMsg = ""
                ' Unlike login, sign-up makes one attempt with no ping or retry. On success it
                ' closes only this form and does not end the application.
                If SignUpUser(sErrorMsg) Then
                    WriteRegistry(Trim(TxtEmail2.Text), Trim(txtPwd2.Text))
                    LaunchFileStart() 'launch FileStart if it is not already running
                    DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()
                    Return
                Else
                    ' A message beginning with the unresolved-name text reports no Internet. Every
                    ' other failure, including an empty message, is shown as the account already
                    ' existing.
                    If sErrorMsg.IndexOf("The remote name could not be resolved") = 0 Then
                        MsgBox("The Internet is not available. Please check your connections.", vbOKOnly + vbCritical)
                        WriteLog("Error: The remote name could not be resolved " & Date.Today.ToString)
                    Else
                        lblAccountExists.Visible = True
                        DialogResult = Windows.Forms.DialogResult.None
                    End If
                End If
            Catch ex As Exception
                WriteLog("Error: " & Date.Now.ToString & " " & _
                                  ex.Message & " -" & _
                                  ex.StackTrace.Substring(ex.StackTrace.Length - 8))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Pressing Enter in the password box runs the login handler, passing the key event arguments
    ''' as its EventArgs.
    ''' </summary>
    Private Sub txtPwd_KeyUp(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles txtPwd.KeyUp
        If e.KeyCode = Keys.Return Then
            btnLogin_Click(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Pressing Enter on the cloud combo runs the sign-up handler, the same way the password box
    ''' runs login.
    ''' </summary>
    Private Sub cmbCloud_KeyUp(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles cmbCloud.KeyUp
        If e.KeyCode = Keys.Return Then
            btnSignup_Click(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Stores the email and the password, each passed through EncodePwd, as values E1 and P1 under
    ''' a subkey named for the Windows user. Different Windows accounts on one machine therefore
    ''' keep separate entries.
    ''' </summary>
    Private Sub WriteRegistry(email As String, password As String)
        Dim key As Microsoft.Win32.RegistryKey
        Dim sLoginName As String = ""
        sLoginName = System.Environment.UserName
        'check for existing key
        key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)
        Try
            If key Is Nothing Then
                Using softwareKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\", True)
                    key = softwareKey.CreateSubKey("Peldavan")
                End Using
            End If
            ' CreateSubKey opens or creates the user's subkey and closes it at once. The writes
            ' below address it by the path pubRegKey plus the user name.
            key.CreateSubKey(sLoginName).Close()
            My.Computer.Registry.SetValue(pubRegKey & sLoginName, "E1", EncodePwd(email))
            My.Computer.Registry.SetValue(pubRegKey & sLoginName, "P1", EncodePwd(password))
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & _
                              ex.Message & " -" & _
                              ex.StackTrace.Substring(ex.StackTrace.Length - 8))
        End Try
        key.Close()
    End Sub

    ''' <summary>
    ''' Logs the attempt with the trimmed email, then passes the trimmed names, email, password, the
    ''' selected cloud item and gblUser to the shared routine. sErrorMsg is ByRef so the caller can
    ''' inspect the failure text; an exception returns False with the message left unchanged.
    ''' </summary>
    Private Function SignUpUser(ByRef sErrorMsg As String) As Boolean
        Try
            WriteLog("SignUpUser: " & Date.Today.ToString & "- " & Trim(TxtEmail2.Text))
            Return UserFunctions.SignUpUser(Trim(txtFirst.Text), Trim(txtLast.Text),
                                            Trim(TxtEmail2.Text), Trim(txtPwd2.Text),
                                            cmbCloud.SelectedItem, gblUser, sErrorMsg)
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " &
                              ex.Message & " -" &
                              ex.StackTrace.Substring(ex.StackTrace.Length - 8))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Logs the attempt, then passes the trimmed login email and password. sErrorMsg is ByRef so
    ''' GetUserFromWS can tell an unresolved host from a rejected login.
    ''' </summary>
    Private Function GetUser(ByRef sErrorMsg As String) As Boolean
        Try
            WriteLog("GetUser: " & Date.Today.ToString & "- " & Trim(txtEmail.Text))
            Return UserFunctions.GetUser(Trim(txtEmail.Text), Trim(txtPwd.Text), sErrorMsg)
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & _
                              ex.Message & " -" & _
                              ex.StackTrace.Substring(ex.StackTrace.Length - 8))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' GetErrorLogPath is called before any WriteLog here, and GetBuild also writes the build value
    ''' to the registry. Selecting index 0 puts the cloud combo into its no-choice state, which
    ''' sign-up rejects.
    ''' </summary>
    Private Sub frmLogin_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        GetErrorLogPath()
        txtEmail.Focus()
        WriteLog("Build: " & Date.Now.ToString & "- " & GetBuild())
        Me.Width = 405
        PanelLogin.Visible = True
        PanelSignup.Visible = False
        PanelLogin.Dock = DockStyle.Fill
        cmbCloud.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Opens the forgot-password page through the shell, which uses the default browser.
    ''' </summary>
    Private Sub lnklblForgotPwd_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnklblForgotPwd.LinkClicked
        System.Diagnostics.Process.Start("http://www.peldavan.example/?f=Forgot")
    End Sub

    ''' <summary>
    ''' Shows the sign-up panel filling the form and puts the cursor in the first-name box.
    ''' </summary>
    Private Sub lnklblSignUp_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnklblSignUp.LinkClicked
        PanelLogin.Visible = False
        PanelSignup.Visible = True
        PanelSignup.Dock = DockStyle.Fill
        txtFirst.Focus()
    End Sub

    ''' <summary>
    ''' Returns from sign-up to the login panel, filling the form again, and focuses the email box.
    ''' </summary>
    Private Sub LinkLabel1_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        PanelLogin.Visible = True
        PanelSignup.Visible = False
        PanelLogin.Dock = DockStyle.Fill
        txtEmail.Focus()
    End Sub
End Class
