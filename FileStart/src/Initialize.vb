' Starts the desktop sync client. Main first makes sure only one copy runs, then gathers the
' stored credentials, device ID and build, and signs the user in, either through the login form
' or, after a network failure, by retrying every 30 minutes from a timer. It then fills the shared
' FileSync.ProcessItems settings, starts watching, launches the FileWeb and FilePing helper
' processes, starts a background worker thread and hands control to the Windows Forms message
' loop. The retry timer re-enters Main with gblInMain set, so the nested call finishes startup but
' leaves the message loop to the outer call. The build and update-check helpers read and write
' values under the current user's Peldavan registry key.
Imports FileSync
Imports System.IO
Imports System.Threading
Imports System.Data
Imports System.Security.Cryptography
Imports System.Security
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports GalneBex


<ComVisibleAttribute(True)> _
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
Partial Module Initialize

    ''' <summary>
    ''' Chooses between the installed layout and the development layout. When True, helpers are run
    ''' from AppData\Peldavan\Peldavan, the debug registry entries are removed unless debugging is
    ''' on, and the initial scan, update timer and worker thread are started. When False,
    ''' executables are looked up by relative path and none of those three steps runs.
    ''' </summary>
    Private bProductionMode As Boolean = True
    Public colWatcher As New Collection
    Public colResetTagIDWatcher As New Collection
    Public colOutlookAttach As New Collection
    Private WithEvents watcherRecent As FileSystemWatcher
    Private WithEvents watcherCloud As FileSystemWatcher
    Private WithEvents Outlwatcher As FileSystemWatcher
    Private WithEvents watcher1 As FileSystemWatcher
    Private WithEvents watcher2 As FileSystemWatcher
    Private WithEvents watcher3 As FileSystemWatcher
    Private WithEvents watcher4 As FileSystemWatcher
    Private WithEvents watcher5 As FileSystemWatcher
    Private WithEvents watcher6 As FileSystemWatcher
    Private WithEvents watcher7 As FileSystemWatcher
    Private WithEvents watcher8 As FileSystemWatcher
    Private WithEvents watcher9 As FileSystemWatcher
    Private WithEvents watcher10 As FileSystemWatcher
    Private WithEvents watcher11 As FileSystemWatcher
    Private WithEvents watcher12 As FileSystemWatcher
    Private WithEvents watcher13 As FileSystemWatcher
    Private WithEvents watcher14 As FileSystemWatcher
    Private WithEvents watcher15 As FileSystemWatcher
    Private LastTimeEventRaised As DateTime
    Private LastTimeEventRaised2 As DateTime
    Private sFileName As String = ""
    Private WithEvents CheckForUpdatesTimer As New System.Windows.Forms.Timer
    Private WithEvents CheckServiceAvail As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Created in Main just before the worker thread starts, so it is Nothing until then.
    ''' </summary>
    Public FSWQueue As System.Collections.Queue
    ''' <summary>
    ''' Starts True and is cleared only in Main, immediately before oWorkerThread.Start.
    ''' </summary>
    Public gblnStopThreads As Boolean = True
    Private Declare Function FindWindow Lib "user32.dll" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    Private Declare Function ShowWindow Lib "user32" (ByVal hwnd As IntPtr, ByVal nCmdShow As Integer) As Integer
    Const SW_SHOWNORMAL As Integer = 1
    Const SW_SHOWMINIMIZED As Integer = 2
    Public gintIdle As Integer
    Public gintInterval As Integer
    ''' <summary>
    ''' Created when the module loads but started only once, near the end of Main, as a background
    ''' thread so it does not keep the process alive after the message loop ends.
    ''' </summary>
    Public oWorkerThread As New System.Threading.Thread(AddressOf WorkerThread.ProcessFiles)
    ''' <summary>
    ''' Raised only for the duration of the initial ScanRecentItems call in Main, and mirrored to
    ''' FileSync.ProcessItems.gblDontWatch each time it changes.
    ''' </summary>
    Private gblDontWatch As Boolean = False
    ''' <summary>
    ''' Set by CheckServiceAvail_Tick before it calls Main again, so the nested Main skips its own
    ''' message loops and returns to the tick handler.
    ''' </summary>
    Private gblInMain As Boolean = False
    Private gblDisplayMsgCount As Integer = 0
    Private gblBuild As String = ""
    Private oProcessItems As New ProcessItems

    ''' <summary>
    ''' Windows Forms dialogs and message loops need a single-threaded apartment on this thread.
    ''' </summary>
    <STAThread()> _
    Public Sub Main()

        Dim sProfile As String
        ' GetProcessesByName counts this process too, so a count above one means an earlier
        ' instance exists. In that case this copy only makes sure the helpers are running and then
        ' quits.
        If CheckFileStartIsRunning() = True Then
            LaunchFileWeb()
            LaunchFilePing()
            Application.Exit()
            Exit Sub
        End If
        Dim bStartWatch As Boolean
        Dim ScanResult As FileSync.GetAllActiveItemsResult

        sProfile = ""
        sProfile = GetProfile()
        Dim sErrorLogPath As String = Common.GetErrorLogPath()

        If bProductionMode = True Then
            If gblIsDebugOn = False Then
                RemoveDebugRegistry()
            End If
        Else
            SetDebugRegistry()
        End If
        Dim sEmail As String = ""
        sEmail = GetEmail(sProfile)

        WriteLog("Email: " & Date.Now.ToString & "- " & sEmail)

        Dim sPwd As String = ""
        sPwd = GetPwd(sProfile)
        gblDeviceID = GetDeviceID()
        WriteLog("DeviceID: " & Date.Now.ToString & "- " & gblDeviceID)

        gblBuild = GetBuild()

        WriteLog("Build: " & Date.Now.ToString & "- " & gblBuild)

        'Check to see if they have previously entered their credentials
        Try
            ' With no stored email or password, the login form is shown. Cancelling offers one
            ' more attempt, and cancelling either prompt ends Main without starting anything.
            If sEmail.Length < 1 Or sPwd.Length < 1 Then

                Dim loginFrom As New GalneBex.frmLogin
                With loginFrom

                    If (.ShowDialog() = Windows.Forms.DialogResult.OK) Then
                        sEmail = GetEmail(sProfile)
                        sPwd = GetPwd(sProfile)
                    Else
                        Dim intReturn As Windows.Forms.DialogResult = MessageBox.Show("You will need to Log In or Sign Up before using Peldavan.", "Peldavan", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                        If intReturn = Windows.Forms.DialogResult.Cancel Then
                            Exit Sub
                        ElseIf intReturn = Windows.Forms.DialogResult.OK Then
                            If (.ShowDialog() = Windows.Forms.DialogResult.OK) Then
                                sEmail = GetEmail(sProfile)
                                sPwd = GetPwd(sProfile)
                            Else
                                Exit Sub
                            End If
                        End If
                    End If
                    loginFrom = Nothing
                End With

            End If
        Catch ex As Exception
            ' A failure here is only logged, and Main continues with whatever credentials were
            ' read.
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Dim bUserExists As Boolean

        Try
            ' sErrorMsg is passed to GetUser, and the tests below inspect what it contains
            ' afterwards.
            Dim sErrorMsg As String = "'"
            bUserExists = GetUser(sEmail, sPwd, sErrorMsg)

            If bUserExists = False Then
                ' IndexOf(...) = 0 means the message starts with that text. Only these two
                ' connection failures schedule retries. Any other failure, such as rejected
                ' credentials, shows the login form again.
                If sErrorMsg.IndexOf("The remote name could not be resolved") = 0 Or sErrorMsg.IndexOf("Unable to connect to the remote server") = 0 Then
                    ' This is False on the first failure. In a nested Main called from a tick, the
                    ' timer is still enabled, so a repeated network failure just returns to the
                    ' tick handler and the timer keeps retrying.
                    If CheckServiceAvail.Enabled = False Then
                        ' 1800000 ms gives one retry every 30 minutes.
                        CheckServiceAvail.Interval = 1800000
                        CheckServiceAvail.Start()
                        Application.DoEvents()
                        ' Run with no form pumps messages on this thread, which lets the Forms
                        ' timer raise its Tick events here.
                        Application.Run()
                        ' The wait loop ends when a retry's sign-in dialog ends it with
                        ' Application.Exit. That retry's Main has already started the engine, so
                        ' only the second loop runs here, as at the end of Main.
                        Application.DoEvents()
                        Application.Run()
                        Exit Sub
                    Else
                        Exit Sub
                    End If
                Else
                    Dim loginFrom As New GalneBex.frmLogin
                    If (loginFrom.ShowDialog() = Windows.Forms.DialogResult.OK) Then
                        sEmail = GetEmail(sProfile)
                        sPwd = GetPwd(sProfile)
                        loginFrom = Nothing
                    Else
                        Exit Sub
                    End If
                End If

            End If
            ' Re-read after sign-in.
            sErrorLogPath = Common.GetErrorLogPath()
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        gblUser.email = sEmail
        gblUser.password = sPwd


        ' Reached with the timer enabled only when a timer retry has just signed in, so further
        ' retries stop.
        If CheckServiceAvail.Enabled = True Then
            CheckServiceAvail.Stop()
            CheckServiceAvail = Nothing
            gblDisplayMsgCount = 0
        End If

        GetUserCloudSettings(sEmail, sPwd)
        GetUserBillingSettings(sEmail, sPwd)

        bStartWatch = False

        bStartWatch = StartWatch()

        Try
            ' Copies the values collected so far into the shared fields of FileSync.ProcessItems.
            ' This happens before GetExtensionFromDB and before the worker thread starts.
            FileSync.ProcessItems.gblCloudActiveItemsFolder = gblCloudActiveItemsFolder
            FileSync.ProcessItems.gblDeviceID = gblDeviceID
            FileSync.ProcessItems.gblUser = gblUser
            FileSync.ProcessItems.gblCloudRelatedItemsFolder = gblCloudRelatedItemsFolder
            FileSync.ProcessItems.gblTempFolder = gblTempFolder
            FileSync.ProcessItems.cstSystemKeyword = "System.Keywords"
            FileSync.ProcessItems.SetErrorLog()
            FileSync.ProcessItems.gblMaxSize = gblMaxSize

            FileSync.ProcessItems.GetExtensionFromDB()
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        ' FileWeb is launched only when StartWatch succeeded, but FilePing is launched either way.
        If bStartWatch = True Then
            If bProductionMode = True Then
                LaunchFileWeb()
            End If
        End If

        LaunchFilePing()

        Try
            If bProductionMode = True Then
                ' The initial recent-items scan runs only when the service reports no active items
                ' and the local cloud active-items folder holds no files at all.
                GetAllActiveItems(ScanResult, False)
                If ScanResult.GetAllActiveItemsResult.Count < 1 Then
                    Dim iFiles As Integer = 0
                    iFiles = Directory.GetFiles(gblCloudActiveItemsFolder).Length
                    If iFiles < 1 Then
                        ' Watching is paused in both this module and FileSync.ProcessItems while
                        ' ScanRecentItems(True) runs. Finally clears both flags again even if the
                        ' scan throws.
                        gblDontWatch = True
                        FileSync.ProcessItems.gblDontWatch = gblDontWatch
                        ScanRecentItems(True)
                        gblDontWatch = False
                        FileSync.ProcessItems.gblDontWatch = gblDontWatch
                    End If
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        Finally
            gblDontWatch = False
            FileSync.ProcessItems.gblDontWatch = gblDontWatch
        End Try
        Try
            If bProductionMode = True Then
                ' 21600000 ms is six hours between update checks.
                CheckForUpdatesTimer.Interval = 21600000
                CheckForUpdatesTimer.Start()
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Try
            If bProductionMode = True Then
                ' The queue, the two timing values and the stop flag are all set before Start, so
                ' the worker's first pass sees them.
                FSWQueue = New System.Collections.Queue
                gintIdle = 5000
                gintInterval = 1000
                gblnStopThreads = False


                oWorkerThread.IsBackground = True
                oWorkerThread.Start()
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Application.DoEvents()
        ' In the outermost Main, the first Run returns when Application.Exit is called, and a
        ' second loop then keeps the process alive. A nested call from the retry timer clears the
        ' flag and returns instead.
        If gblInMain = False Then

            Application.Run()
            Application.DoEvents()
            Application.Run()
        Else
            gblInMain = False
        End If
    End Sub

    ''' <summary>
    ''' Reads ProductVersion from the FileStart.exe file for the current mode, or from the relative
    ''' path if that throws. It stores the result in the registry and returns it. A missing file
    ''' yields an empty build string, which is still stored.
    ''' </summary>
    Private Function GetBuild() As String
        Dim sPath As String = ""
        Dim sBuild As String = ""
        sPath = ""
        Try
            If bProductionMode = True Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                sPath = sPath & "\Peldavan\Peldavan\FileStart.exe"
            Else
                sPath = "FileStart.exe"
            End If

            If IO.File.Exists(sPath) Then
                Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(sPath)
                sBuild = fvi.ProductVersion


            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            sPath = "FileStart.exe"
            Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(sPath)
            sBuild = fvi.ProductVersion
        End Try
        SetBuildRegistry(sBuild)
        Return sBuild
    End Function
    ''' <summary>
    ''' Creates HKCU\Software\Peldavan when it is absent, then writes the build under the value name
    ''' FileStart.exe in pubRegKey.
    ''' </summary>
    Public Sub SetBuildRegistry(ByVal sBuild As String)
        Dim regPeldavan As RegistryKey
        regPeldavan = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)
        Try
            If regPeldavan Is Nothing Then
                Using softwareKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\", True)
                    regPeldavan = softwareKey.CreateSubKey("Peldavan")
                End Using
            End If
            My.Computer.Registry.SetValue(pubRegKey, "FileStart.exe", sBuild)


        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        regPeldavan.Close()

    End Sub
    ''' <summary>
    ''' Each tick retries the whole startup through Main. ProcessOrphanedDB runs after that call
    ''' returns, whether or not the sign-in succeeded.
    ''' </summary>
    Private Sub CheckServiceAvail_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckServiceAvail.Tick
        gblInMain = True
        Main()
        ProcessOrphanedDB()
    End Sub
    ''' <summary>
    ''' Returns True when the current time has reached the stored Update time. Both a missing value
    ''' and a failed read count as due.
    ''' </summary>
    Private Function IsItTimeToUpdate() As Boolean
        Dim bUpdate As Boolean

        Try
            Dim dtCheck As DateTime
            dtCheck = DateAndTime.Now
            Dim dtReg As DateTime
            dtReg = GetUpdateRegistryBit()
            ' Compare is negative only when the stored time is still in the future, for example a
            ' stored time one hour ahead.
            If DateTime.Compare(dtCheck, dtReg) < 0 Then
                bUpdate = False
            Else
                bUpdate = True
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            bUpdate = True
        End Try
        Return bUpdate
    End Function
    Private Function GetUpdateRegistryBit() As DateTime
        Dim dtCheck As DateTime
        Try
            Dim sUpdate As String = ""
            ' CStr of a missing value stays Nothing, and CDate parses the stored text using the
            ' current culture.
            sUpdate = CStr(My.Computer.Registry.GetValue(pubRegKey, "Update", Nothing))
            If sUpdate Is Nothing Then
                dtCheck = DateAndTime.Now
                ' A missing value yields yesterday, so IsItTimeToUpdate reports that an update is
                ' due.
                dtCheck = dtCheck.AddDays(-1)
                Return dtCheck
            Else
                Return CDate(sUpdate)
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            ' This reading is taken after the caller's own, so IsItTimeToUpdate returns True here
            ' only when both readings are equal.
            Return DateAndTime.Now
        End Try
    End Function

    ''' <summary>
    ''' Any error while listing processes counts as not running, so startup proceeds.
    ''' </summary>
    Private Function CheckFileStartIsRunning() As Boolean
        Dim bRunning As Boolean
        Try
            Dim p() As Process = Process.GetProcessesByName("FileStart")
            If p.Length > 1 Then
                bRunning = True
            Else
                bRunning = False
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            bRunning = False
        End Try
        Return bRunning

    End Function
    ''' <summary>
    ''' Starts FilePing only when no process of that name exists and the executable file is present.
    ''' Otherwise nothing happens. Errors are logged and do not stop startup.
    ''' </summary>
    Private Sub LaunchFilePing()
        Try
            Dim bRunning As Boolean = False
            Dim p() As Process = Process.GetProcessesByName("FilePing")
            If p.Length > 0 Then
                bRunning = True
            End If
            If bRunning = False Then

                If bProductionMode = True Then
                    Dim sPath As String
                    sPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                    sPath = sPath & "\Peldavan\Peldavan\FilePing.exe"
                    If IO.File.Exists(sPath) Then
                        Process.Start(sPath)
                    End If
                Else
                    If IO.File.Exists("FilePing.exe") Then
                        Process.Start("FilePing.exe")
                    End If

                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " Failed to Launch FilePing.exe")
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same rules as LaunchFilePing for Fileweb.exe. The lookup is by process name, and
    ''' the start path depends on bProductionMode.
    ''' </summary>
    Private Sub LaunchFileWeb()
        Try
            Dim bRunning As Boolean = False
            Dim p() As Process = Process.GetProcessesByName("FileWeb")
            If p.Length > 0 Then
                bRunning = True
            End If
            If bRunning = False Then

                If bProductionMode = True Then
                    Dim sPath As String
                    sPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                    sPath = sPath & "\Peldavan\Peldavan\Fileweb.exe"
                    If IO.File.Exists(sPath) Then
                        Process.Start(sPath)
                    End If
                Else
                    If IO.File.Exists("Fileweb.exe") Then
                        Process.Start("Fileweb.exe")
                    End If
                End If

            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " Failed to Launch Fileweb.exe")
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub


End Module
