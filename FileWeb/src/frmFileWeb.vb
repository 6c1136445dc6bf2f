' Runs a tray-resident window that hosts the ctlFileWeb control, restores its saved size and
' position from per-user registry values, and hides to the notification icon instead of closing.
' Load checks for a second instance and for control start-up failure, and shuts down through the
' same path used for a system shutdown. A 5-second timer polls a per-user registry value and shows
' it once as a balloon tip, clearing it after reading. Closing paths are told apart by bExitApp
' and systemShutdown: only when one of them is set does the window really close. Otherwise the
' handlers save the layout, hide the form and cancel the close.
Imports System.Windows.Forms
Imports System.IO.Path
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Security.Permissions


<ComVisible(True), PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
Public Class frmFileWeb
    ''' <summary>
    ''' Windows message sent when the session is ending; WndProc and the start-up abort path both
    ''' test for it.
    ''' </summary>
    Private Shared WM_QUERYENDSESSION As Integer = 17

    ' Variable to flag that system is/is not shutting down.
    Private Shared systemShutdown As Boolean = False
    ''' <summary>
    ''' When True, FormClosing lets the close proceed; when False, a close only hides the window to
    ''' the tray.
    ''' </summary>
    Private bExitApp As Boolean = False
    Private bOpenItem As Boolean = False
    Private bInitializeDone As Boolean = False
    Private gblAlertSetting As Boolean = True
    ''' <summary>
    ''' Picks the AppData-based paths in LaunchFileStart and GetBuild, and whether the bubble timer
    ''' runs at all.
    ''' </summary>
    Private bProductionMode As Boolean = True
    Private iDisplay As Integer = 0
    ''' <summary>
    ''' Fires CheckForBubbleTimer_Tick, which polls the registry for balloon text.
    ''' </summary>
    Private WithEvents CheckForBubbleTimer As New Timer
    ''' <summary>
    ''' One filter dialog instance is kept and reused for every menu click.
    ''' </summary>
    Private fr As New frmFilter

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Runs before anything else so WriteLog calls later in Load have a log location.
        GetErrorLogPath()

        ' Blanks any Bubble value left in the registry, so the first timer tick does not show a
        ' stale balloon.
        Me.SetBubbleValueRegistry("")


        NFI.Icon = My.Resources.Multi_Sizex321bit
        Dim bExists As Boolean = False
        bExists = Me.CheckFileWebIsRunning
        Dim sHeight, sWidth
        Dim p As Point = Me.GetPointFromRegistry
        Dim s As Size = Me.GetSizeFromRegistry
        ' A failed or empty Pos read yields Point(0,0), and a position saved while minimized is
        ' never stored, so X below 1 falls back to (10,10).
        If p.X < 1 Then
            p.X = 10
            p.Y = 10
        End If
        ' Restore window state
        sWidth = My.Computer.Screen.Bounds.Width
        ' Rejects sizes too small or wider than the screen. For example, a failed read gives width
        ' 0, so on a 1920-pixel screen the width becomes 1440.
        If s.Width < 200 Or s.Width > sWidth Then
            s.Width = sWidth * 0.75
        End If
        sHeight = My.Computer.Screen.Bounds.Height
        ' Same rule for height: with a height of 0 on a 1080-pixel screen, the height becomes 918.
        If s.Height < 100 Or s.Height > sHeight Then
            s.Height = sHeight * 0.85
        End If
        Me.Left = p.X
        Me.Top = p.Y
        Me.Width = s.Width
        Me.Height = s.Height

        iDisplay = 0


        ' Aborts start-up if the control fails to initialize or another instance is already
        ' running. The synthetic end-session message sets bExitApp and removes the tray icon, so
        ' the following close is not cancelled. The other program is still launched before
        ' exiting.
        If Not CtlFileWeb1.InitializeForm(iDisplay, gblUser, "") Or bExists Then
            systemShutdown = True
            Dim m As Message = New Message
            m.Msg = WM_QUERYENDSESSION
            Me.WndProc(m)
            Me.ExitToolStripMenuItem_Click(sender, e)
            LaunchFileStart()
            Application.Exit()
            Me.Dispose()
            Exit Sub
        Else
            Try
                ' If the control reports its browser is gone, ReOpenForm rebuilds and shows the
                ' form.
                If CtlFileWeb1.IsWebBrowserAlive = False Then
                    Me.ReOpenForm()
                End If
            Catch ex As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

            End Try

        End If
        Try
            ' Element 0 is the program path, so any extra argument starts the form hidden in the
            ' tray, with no taskbar button.
            Dim arr() As String = Environment.GetCommandLineArgs()
            If arr.Length > 1 Then
                Me.WindowState = FormWindowState.Minimized
                Me.ShowInTaskbar = False
                Me.Visible = False
            Else
                Me.ShowInTaskbar = True
            End If


        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            ' Bubble polling runs only in production mode, every 5000 ms.
            If Me.bProductionMode Then
                Me.CheckForBubbleTimer.Interval = 5000
                Me.CheckForBubbleTimer.Start()
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        ' GetBuild also writes the version it finds to the registry, so this runs on every
        ' successful start.
        Dim sBuild As String = Me.GetBuild
        WriteLog("Build: " & DateTime.Now.ToString & "- " & sBuild)

        'check if filestart is running

        LaunchFileStart()
        ' Set last, so the Activated handler does nothing until Load has finished.
        Me.bInitializeDone = True
    End Sub
    Private Sub CheckForBubbleTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckForBubbleTimer.Tick
        displaybubble()
    End Sub
    Protected Overrides Sub WndProc(ByRef m As Message)

        '//Checks for Windows Events and sees if its WM_QUERYENDESSION
        If m.Msg = WM_QUERYENDSESSION Then
            '//Is it true? this is an indication of shutdown?
            systemShutdown = True

            bExitApp = True
            NFI.Visible = False
            NFI.Icon = Nothing
            NFI.Dispose()
            NFI = Nothing

            Application.Exit()
        End If


        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Closing handler: when systemShutdown is set it forces exit and removes the tray icon. On an
    ''' ordinary close it only saves the layout, and FormClosing then decides whether the close
    ''' happens.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        '//Comparing the Shutdown Boolean to the Form Closed State.
        If systemShutdown Then
            Me.WindowState = FormWindowState.Minimized
            bExitApp = True
            If NFI IsNot Nothing Then
                NFI.Visible = False
                NFI.Icon = Nothing
                NFI.Dispose()
                NFI = Nothing
            End If
            Application.Exit()
        Else
            '//If the system is not shutting down save the settings.
            Me.SaveFormLayout()
        End If

    End Sub
    ''' <summary>
    ''' Unless bExitApp is set, a close request is turned into hide-to-tray. The browser is
    ''' destroyed to release it while hidden, and the close is cancelled. ReOpenForm brings the
    ''' window back.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        Try
            If bExitApp Then

                Exit Sub
            End If

            Me.WindowState = FormWindowState.Minimized
            Me.Visible = False

            If CtlFileWeb1 IsNot Nothing Then
                CtlFileWeb1.DestroyWebBrowser()
            End If

            e.Cancel = True
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub



    Private Sub frmFileWeb_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Activation can occur before Load completes, so the recent-items refresh waits for
        ' bInitializeDone.
        If Me.bInitializeDone = False Then Exit Sub

        CtlFileWeb1.RefreshRecentItemsPane()
    End Sub
    ''' <summary>
    ''' Restores the window from the tray. If the hosted control has been released, a new one is
    ''' built with the same docking and size, and Load is run again. That rerun re-reads the layout
    ''' and registry values and repeats the instance check before the control reopens.
    ''' </summary>
    Private Sub ReOpenForm()
        If CtlFileWeb1 Is Nothing Then
            CtlFileWeb1 = New FileCTLWeb.ctlFileWeb
            CtlFileWeb1.Dock = System.Windows.Forms.DockStyle.Fill
            CtlFileWeb1.Location = New System.Drawing.Point(0, 0)
            CtlFileWeb1.Name = "CtlFileWeb1"
            CtlFileWeb1.Size = New System.Drawing.Size(944, 692)
            CtlFileWeb1.TabIndex = 2
            Me.Controls.Add(CtlFileWeb1)

            'add web browser
            Form1_Load(Nothing, Nothing)
        End If
        CtlFileWeb1.ReOpenForm()

        Try

            Me.Show()
            Me.WindowState = FormWindowState.Normal
            Me.Visible = True

            Me.ShowInTaskbar = True
            Me.BringToFront()
            ' Setting TopMost on and then off raises the window above others without leaving it
            ' pinned on top.
            Me.TopMost = True
            Me.TopMost = False
            Me.Focus()

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub
    ''' <summary>
    ''' Timer callback. Shows a balloon only when Alert is true and Bubble holds text. Reading
    ''' Bubble also blanks it, so each value is shown once.
    ''' </summary>
    Public Sub displaybubble()
        '//This is when I pop a bubble at a user.
        Try
            If GetAlertFromRegistry() = True Then


                Dim bDisplay As Boolean = False


                Dim sBubble As String = Me.GetBubbleValueFromRegistry
                If sBubble.Length > 0 Then
                    ' Balloon timeout is 1000 ms; the text is the registry value prefixed with
                    ' "added ".
                    NFI.ShowBalloonTip(1000, "Peldavan", "added " & sBubble, ToolTipIcon.None)
                End If
            End If
        Catch ex As Exception
            WriteLog("error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

    ''' <summary>
    ''' Reads the per-user Alert value and parses it with Convert.ToBoolean, which accepts "True" or
    ''' "False" in any case. A missing value returns False, the default for Boolean. Any other text
    ''' throws, is logged, and also yields False.
    ''' </summary>
    Private Function GetAlertFromRegistry() As Boolean
        Try
            Dim rkey As RegistryKey

            Dim uName As String = ""
            uName = Environment.UserName
            Dim sRegKey As String = ""


            ' pubRegKey must be a full key path that begins with a root hive name, as
            ' Registry.GetValue requires. Passing vbNullString makes a missing value come back as
            ' Nothing.
            Dim sVal As String = My.Computer.Registry.GetValue(pubRegKey & uName, "Alert", vbNullString)
            If sVal IsNot Nothing Then
                Return System.Convert.ToBoolean(sVal)

            End If

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Function
    ''' <summary>
    ''' Returns the per-user Bubble text, or "" when it is missing or empty, and then tries to blank
    ''' it so the balloon is not repeated.
    ''' </summary>
    Private Function GetBubbleValueFromRegistry() As String

        Dim rkey As RegistryKey
        Dim sVal As String = ""


        Dim uName As String = ""
        uName = Environment.UserName
        Try

            ' If this read throws, sVal stays "" and the clearing step below still runs.
            sVal = My.Computer.Registry.GetValue(pubRegKey & uName, "Bubble", vbNullString)
            If sVal Is Nothing Or sVal = "" Then
                Return ""
            End If


        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

        End Try

        ' The value is cleared only when HKCU SOFTWARE\Peldavan opens for writing. The value read
        ' above is returned either way.
        Try
            Dim saveKey As Microsoft.Win32.RegistryKey
            ' openSubkey used to open the Key. Parameter true indicates write 
            ' permission.

            saveKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)

            ' The opened key only gates the write. SetValue works on the full pubRegKey path and
            ' creates the per-user subkey if needed.
            If Not (saveKey Is Nothing) Then
                Try

                    'Set the value of the opened registry key.
                    My.Computer.Registry.SetValue(pubRegKey & uName, "Bubble", "")
                    saveKey.Close()
                Catch ex As Exception
                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try
            End If

        Catch ex As Exception

        End Try

        Return sVal

    End Function

    ''' <summary>
    ''' Creates HKCU Software\Peldavan and the per-user subkey if they are absent, then writes an
    ''' empty Bubble. The sValue argument is not written.
    ''' </summary>
    Private Sub SetBubbleValueRegistry(ByVal sValue As String)
        '//Setting the Registry to empty so it does not create a loop
        Try
            Dim rkey As RegistryKey
            Dim uName As String = ""
            uName = Environment.UserName
            Dim saveKey As Microsoft.Win32.RegistryKey

            ' openSubkey used to open the Key. Parameter true indicates write 
            ' permission.

            saveKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)

            Try
                If saveKey Is Nothing Then
                    ' Creates the product key under HKCU Software when it does not exist yet, so
                    ' the per-user subkey can be created beneath it.
                    Using softwareKey As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\", True)
                        saveKey = softwareKey.CreateSubKey("Peldavan")
                    End Using
                End If

                ' Ensures the per-user subkey exists; the returned handle is closed at once.
                saveKey.CreateSubKey(uName).Close()

                'Set the value of the opened registry key.
                My.Computer.Registry.SetValue(pubRegKey & uName, "Bubble", "")

            Catch ex As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try
            ' Close the key.
            saveKey.Close()

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

        End Try
    End Sub
    ''' <summary>
    ''' Parses the per-user Pos value, written by SaveSizePosToReg as "X,Y". For example, "120,80"
    ''' becomes Point(120,80). A missing value leaves sVal as "", so Split gives one element and
    ''' reading s(1) throws. The error is logged and the function returns Point(0,0), which Load
    ''' turns into (10,10).
    ''' </summary>
    Private Function GetPointFromRegistry() As Point
        Try
            Dim uName As String = ""
            uName = Environment.UserName
            Dim sVal As String = ""
            Dim sRegVal As String = ""
            sRegVal = My.Computer.Registry.GetValue(pubRegKey & uName, "Pos", vbNullString)
            If My.Computer.Registry.GetValue(pubRegKey & uName, "Pos", vbNullString) IsNot Nothing Then
                sVal = sRegVal
            End If


            Dim s() As String = sVal.Split(",")
            Dim iPosX As Integer = Convert.ToInt32(s(0).Trim)
            Dim iPosY As Integer = Convert.ToInt32(s(1).Trim)
            Return New Point(iPosX, iPosY)

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

        End Try

    End Function


    ''' <summary>
    ''' Same parsing for the Size value "W,H", with the pair returned as a Point. On failure it
    ''' returns (0,0), and Load replaces that with a fraction of the screen.
    ''' </summary>
    Private Function GetSizeFromRegistry() As Point
        Try
            Dim rkey As RegistryKey

            Dim uName As String = ""
            uName = Environment.UserName
            Dim sRegVal As String = ""
            Dim sVal As String = ""
            sRegVal = My.Computer.Registry.GetValue(pubRegKey & uName, "Size", vbNullString)
            If My.Computer.Registry.GetValue(pubRegKey & uName, "Size", vbNullString) IsNot Nothing Then
                sVal = sRegVal
            End If

            Dim s() As String = sVal.Split(",")
            Dim iSizeX As Integer = Convert.ToInt32(s(0).Trim)
            Dim iSizeY As Integer = Convert.ToInt32(s(1).Trim)
            Return New Point(iSizeX, iSizeY)

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

        End Try
    End Function
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click

        Try
            ' Setting bExitApp first lets FormClosing allow the close. The tray icon is disposed
            ' so it does not stay in the notification area.
            bExitApp = True
            NFI.Visible = False
            NFI.Icon = Nothing
            NFI.Dispose()
            NFI = Nothing
            Me.Close()
            Application.Exit()
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Sub

    Private Sub FilterStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FilterStripMenuItem.Click
        Try
            ' The filter dialog is re-initialized with the current user before each modal display.
            fr.Initialize(gblUser)
            fr.ShowDialog()
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

        End Try

    End Sub
    Private Sub Form1_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        Try
            ' Shows the tray icon whenever the window is minimized, so it can be restored by
            ' clicking the icon.
            If Me.WindowState = FormWindowState.Minimized Then
                Me.NFI.Visible = True

            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

        End Try
    End Sub

    Private Sub SaveFormLayout()
        Try
            ' Save window size

            Dim s As System.Drawing.Size = Me.Size
            Dim p As Point = Me.Location
            ' Windows places minimized windows at large negative coordinates, so a position is
            ' stored only when X is positive. This keeps an off-screen position from being
            ' restored.
            If p.X > 0 Then
                SaveSizePosToReg(s, p)
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub


    Private Sub NFI_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NFI.MouseClick
        Try

            ' Only a left click restores the window; other buttons are ignored here.
            If e.Button = Windows.Forms.MouseButtons.Left Then
                ReOpenForm()
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

        End Try
    End Sub

    Private Sub ShowWindowToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShowWindowToolStripMenuItem.Click
        ReOpenForm()
    End Sub
    Private Function CheckFileWebIsRunning() As Boolean
        Try
            Dim myProcesses() As Process
            myProcesses = System.Diagnostics.Process.GetProcessesByName("FileWeb")
            ' GetProcessesByName returns every process with that name, including this one if its
            ' name matches, so more than one counts as another instance running. If the lookup
            ' throws, the check reports False and start-up continues.
            If myProcesses.Length > 1 Then
                Return True

            Else
                Return False
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Starts the program at gblFileStartPath only when no process named FileStart is running and
    ''' the file exists. Load calls it on both the normal and the abort path.
    ''' </summary>
    Private Sub LaunchFileStart()
        Try
            Dim bExists As Boolean = False
            Dim myProcesses() As Process
            myProcesses = System.Diagnostics.Process.GetProcessesByName("FileStart")
            If myProcesses.Length > 0 Then
                bExists = True
            End If

            If bExists = False Then
                If bProductionMode Then
                    ' In production mode the path is AppData\Peldavan\Peldavan\ joined with
                    ' gblFileStartPath. Otherwise gblFileStartPath is used as given.
                    Dim sPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                    sPath = sPath & "\Peldavan\Peldavan\" & gblFileStartPath
                    If System.IO.File.Exists(sPath) Then
                        Process.Start(sPath)
                    End If
                Else
                    If System.IO.File.Exists(gblFileStartPath) Then

                        Process.Start(gblFileStartPath)


                    End If
                End If
            End If

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

        End Try
    End Sub


    ''' <summary>
    ''' Reads ProductVersion from the executable, in the AppData folder in production mode or the
    ''' working directory otherwise. Returns "" if the file is absent or the read fails, and that
    ''' result is still written to the registry.
    ''' </summary>
    Private Function GetBuild() As String
        Dim sBuild As String = ""

        Try
            Dim sPath As String = ""


            If Me.bProductionMode Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                sPath = sPath & "\Peldavan\Peldavan\Fileweb.exe"
            Else

                sPath = "Fileweb.exe"
            End If

            If System.IO.File.Exists(sPath) Then


                Dim oFileInfo As System.Diagnostics.FileVersionInfo = _
                        System.Diagnostics.FileVersionInfo.GetVersionInfo(sPath)
                sBuild = oFileInfo.ProductVersion

            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        SetBuildRegistry(sBuild)

        Return sBuild

    End Function
    ''' <summary>
    ''' Stores size as "W,H" and position as "X,Y", the formats the two registry readers parse back.
    ''' For example, 1440x918 at (10,10) is saved as "1440,918" and "10,10".
    ''' </summary>
    Private Sub SaveSizePosToReg(ByVal iSize As System.Drawing.Size, ByVal iPos As System.Drawing.Point)

        Try

            Dim uName As String = ""
            uName = Environment.UserName
            Dim saveKey As Microsoft.Win32.RegistryKey


            ' openSubkey used to open the Key. Parameter true indicates write 
            ' permission.

            saveKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)

            Try
                If saveKey Is Nothing Then
                    Using softwareKey As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\", True)
                        saveKey = softwareKey.CreateSubKey("Peldavan")
                    End Using
                End If
                saveKey.CreateSubKey(uName).Close()

                Dim sSize As String = ""
                sSize = iSize.Width & "," & iSize.Height
                Dim sPos As String = ""
                sPos = iPos.X & "," & iPos.Y
                'Set the value of the opened registry key.
                My.Computer.Registry.SetValue(pubRegKey & uName, "Size", sSize)
                My.Computer.Registry.SetValue(pubRegKey & uName, "Pos", sPos)
            Catch ex As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

            End Try

            ' Close the key.
            saveKey.Close()
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Sub
    ''' <summary>
    ''' Writes the build string under pubRegKey itself, not the per-user subkey, in a value named
    ''' after the executable.
    ''' </summary>
    Private Sub SetBuildRegistry(ByVal sBuild As String)

        Dim saveKey As Microsoft.Win32.RegistryKey

        ' openSubkey used to open the Key. Parameter true indicates write 
        ' permission.
        saveKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)

        Try
            If saveKey Is Nothing Then
                Using softwareKey As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\", True)
                    saveKey = softwareKey.CreateSubKey("Peldavan")
                End Using
            End If

            'Set the value of the opened registry key.
            My.Computer.Registry.SetValue(pubRegKey, "Fileweb.exe", sBuild)


        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

        End Try

        ' Close the key.
        saveKey.Close()

    End Sub

End Class
