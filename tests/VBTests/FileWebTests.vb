Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Windows.Forms

''' <summary>
''' FileWeb's window, tray menu, Preferences dialog and balloons, and the callbacks its web page makes
''' on ctlFileWeb, against the service stand-in. Registry values are set and read through the key form
''' the product uses for each (see PROJECT.md: Mono keeps "KEY" and "KEY\" apart within a process).
''' </summary>
Public Class FileWebTests
    Implements IDisposable

    Private ReadOnly sUser As String = Environment.UserName
    Private sEmail As String
    Private oCloud As Process
    Private ReadOnly colForms As New List(Of Form)
    Private Shared ReadOnly colTimers As New List(Of Timer)

    Public Sub New()
        StartService()
    End Sub

    ''' <summary>
    ''' Mono's NotifyIcon(container) stays out of the container, so a form's Dispose leaves its tray
    ''' icon (whose finalizer then fails at unload) and its timer; the program disposes the icon on Exit.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If oCloud IsNot Nothing Then oCloud.Kill()
        colTimers.ForEach(Sub(t) t.Dispose())
        colTimers.Clear()
        For Each f As Form In colForms
            If TypeOf f Is FileWeb.frmFileWeb Then
                For Each sName As String In {"NFI", "CheckForBubbleTimer"}
                    Dim o As IDisposable = CType(GetType(FileWeb.frmFileWeb).GetProperty(sName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), IDisposable)
                    If o IsNot Nothing Then o.Dispose()
                Next
            End If
            f.Dispose()
        Next
    End Sub

    Private Shared Function B64(ByVal s As String) As String
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(s))
    End Function

    Private Shared Function Ctl(ByVal f As Form, ByVal name As String) As Control
        Return f.Controls.Find(name, True)(0)
    End Function

    Private Shared Sub Check(ByVal f As Form, ParamArray names As String())
        For Each name As String In names
            CallByName(Ctl(f, name), "Checked", CallType.Let, True)
        Next
    End Sub

    Private Shared Sub Click(ByVal f As Form, ByVal name As String)
        CType(Ctl(f, name), Button).PerformClick()
    End Sub

    ''' <summary>
    ''' A modal dialog blocks the click that opens it; this answers the first open form that
    ''' matches, from a timer that ticks in the dialog's message loop. Returns whether it answered.
    ''' </summary>
    Private Shared Function WhenShown(ByVal isIt As Func(Of Form, Boolean), ByVal answer As Action(Of Form)) As Func(Of Boolean)
        Dim bDone As Boolean = False
        Dim t As New Timer With {.Interval = 200}
        colTimers.Add(t)
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If isIt(f) Then
                                       t.Dispose()
                                       bDone = True
                                       answer(f)
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Return Function() bDone
    End Function

    Private Shared Function MessageBoxShown() As Func(Of Boolean)
        Return WhenShown(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Text = "Peldavan", Sub(f) f.Close())
    End Function

    ''' <summary>Clicks Add, types the extensions into frmAddType and clicks its Ok.</summary>
    Private Shared Sub AddTypes(ByVal f As Form, ByVal sTyped As String)
        Dim added As Func(Of Boolean) = WhenShown(Function(d) TypeOf d Is FileWeb.frmAddType,
                                                  Sub(d)
                                                      Ctl(d, "txtExt").Text = sTyped
                                                      Click(d, "btnOK")
                                                  End Sub)
        Click(f, "btnAdd")
        Assert.True(added())
    End Sub

    ''' <summary>The custom types listed, in alphabetical order (the list's own order follows its header clicks).</summary>
    Private Shared Function Listed(ByVal f As Form) As String()
        Return CType(Ctl(f, "LVCustom"), ListView).Items.Cast(Of ListViewItem).Select(Function(i) i.Text).OrderBy(Function(x) x).ToArray()
    End Function

    ''' <summary>
    ''' The Preferences dialog with a signed-in user, as frmFileWeb hands it the user InitializeForm
    ''' signed in; shown modeless, so that the test can click it.
    ''' </summary>
    Private Function OpenPreferences(Optional ByVal sAccount As String = Nothing) As FileWeb.frmFilter
        If sAccount Is Nothing Then sAccount = NewAccount()
        Dim oUser As FileSync.User = Nothing
        Assert.True(FileSync.UserFunctions.InitializeUser(sAccount, "secret12", oUser, ""))
        Dim f As New FileWeb.frmFilter
        colForms.Add(f)
        f.Initialize(oUser)
        f.Show()
        Return f
    End Function

    ''' <summary>
    ''' A new Dropbox account whose credentials are stored where GalneBex stores them, a host.db that
    ''' names a new sync folder, and a stand-in Dropbox client; returns the sync folder.
    ''' </summary>
    Private Function SetUpDropbox() As String
        sEmail = NewAccount("Dropbox")
        Registry.SetValue(UserKey, "E1", B64(sEmail))
        Registry.SetValue(UserKey, "P1", B64("secret12"))
        Dim sSync As String = Path.Combine(NewFolder(), "Dropbox")
        Directory.CreateDirectory(Path.Combine(sSync, "(Recent Items)"))
        Dim sHostDb As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Dropbox", "host.db")
        Directory.CreateDirectory(Path.GetDirectoryName(sHostDb))
        File.WriteAllLines(sHostDb, {"0", B64(sSync)})
        oCloud = StartNamedProcess("DropBox")
        Return sSync
    End Function

    ''' <summary>
    ''' Ends, after 30 s, a message loop begun inside run (Application.Run) that nothing else ends,
    ''' so that a test fails instead of waiting for good.
    ''' </summary>
    Private Shared Function Guarded(Of T)(ByVal run As Func(Of T)) As T
        Using guard As New Timer With {.Interval = 30000}
            AddHandler guard.Tick, Sub() Application.ExitThread()
            guard.Start()
            Return run()
        End Using
    End Function

    ''' <summary>
    ''' FileWeb's window, shown as the program shows its main form. The test runner has arguments, so
    ''' Load hides the window in the tray (minimized, out of the taskbar), which Mono shows anyway;
    ''' without a window manager Mono hangs when that taskbar change rebuilds a minimized window, so
    ''' the window here starts out of the taskbar.
    ''' </summary>
    Private Function ShowFileWeb() As FileWeb.frmFileWeb
        Dim f As New FileWeb.frmFileWeb With {.ShowInTaskbar = False}
        colForms.Add(f)
        Guarded(Function()
                    f.Show()
                    Return True
                End Function)
        Return f
    End Function

    <Fact>
    Public Sub PreferencesSaveMusicAndCustomTypesThatANewDialogLoadsBackAndTheNotificationChoice()
        Dim sAccount As String = NewAccount()
        Registry.SetValue(UserKey, "Alert", "True")
        Dim f As FileWeb.frmFilter = OpenPreferences(sAccount)
        Check(f, "RadioBtnSyncCertain", "chkMusic", "chkOther")
        AddTypes(f, "psd, .Raw")
        Assert.Equal({".PSD", ".RAW"}, Listed(f))
        Check(f, "rdTurnOffNotify")
        Click(f, "btnOK")
        Assert.False(f.Visible)
        Assert.Equal("False", CStr(Registry.GetValue(UserKey, "Alert", Nothing)))

        f = OpenPreferences(sAccount)
        Assert.True(CType(Ctl(f, "RadioBtnSyncCertain"), RadioButton).Checked)
        Assert.True(CType(Ctl(f, "chkMusic"), CheckBox).Checked)
        Assert.False(CType(Ctl(f, "chkMovie"), CheckBox).Checked)
        Assert.True(CType(Ctl(f, "chkOther"), CheckBox).Checked)
        Assert.Equal({".PSD", ".RAW"}, Listed(f))
        Check(f, "rdTurnOnNotify")
        Click(f, "btnOK")
        Assert.Equal("True", CStr(Registry.GetValue(UserKey, "Alert", Nothing)))
    End Sub

    <Fact>
    Public Sub AddTakesCustomTypesUpToTwenty()
        Dim f As FileWeb.frmFilter = OpenPreferences()
        Check(f, "RadioBtnSyncCertain", "chkOther")
        Dim told As Func(Of Boolean) = MessageBoxShown()
        AddTypes(f, String.Join(",", Enumerable.Range(1, 22).Select(Function(i) "t" & i)))
        Assert.True(told())
        Assert.Equal(20, Listed(f).Length)
        Assert.DoesNotContain(".T21", Listed(f))
    End Sub

    <Fact>
    Public Sub OkWithCertainTypesAndNothingCheckedKeepsTheDialogOpen()
        Dim f As FileWeb.frmFilter = OpenPreferences()
        Check(f, "RadioBtnSyncCertain")
        Dim told As Func(Of Boolean) = MessageBoxShown()
        Click(f, "btnOK")
        Assert.True(told())
        Assert.True(f.Visible)
    End Sub

    <Fact>
    Public Sub ABubbleValueShowsOnceAsABalloonAndIsCleared()
        Dim f As New FileWeb.frmFileWeb
        colForms.Add(f)
        Registry.SetValue(UserKey, "Alert", "True")
        Registry.SetValue(UserKey, "Bubble", "report.docx")
        Dim Balloons = Function() Application.OpenForms.Cast(Of Form).Where(Function(b) b.Text.StartsWith("added ")).ToArray()
        f.displaybubble()
        Dim balloon As Form = Assert.Single(Balloons())
        colForms.Add(balloon)
        Assert.Equal("added report.docx", balloon.Text)
        f.displaybubble()
        Assert.Equal({balloon}, Balloons())
        Assert.Equal("", Registry.GetValue(UserKey, "Bubble", Nothing))
    End Sub

    <Fact>
    Public Sub WindowSizeAndPositionAreSavedWhenItClosesAndRestoredWhenItOpens()
        SetUpDropbox()
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\Peldavan\" & sUser)
            key.DeleteValue("Size", False)
            key.DeleteValue("Pos", False)
        End Using
        Dim f As FileWeb.frmFileWeb = ShowFileWeb()
        f.SetBounds(150, 120, 700, 500)
        f.Close()

        f = ShowFileWeb()
        Assert.Equal(New Drawing.Rectangle(150, 120, 700, 500), f.Bounds)
    End Sub

    ''' <summary>
    ''' "Open Peldavan" is left out: Mono raises Load again when a handle is rebuilt, and the runner's
    ''' arguments make that Load leave the taskbar while minimized, which hangs without a window manager.
    ''' </summary>
    <Fact>
    Public Sub ClosingOnlyHidesTheWindowAndTheTrayMenusExitClosesIt()
        SetUpDropbox()
        Dim f As FileWeb.frmFileWeb = ShowFileWeb()
        f.Close()
        Assert.False(f.Visible)
        Assert.False(f.IsDisposed)
        CType(GetType(FileWeb.frmFileWeb).GetProperty("ExitToolStripMenuItem", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), ToolStripMenuItem).PerformClick()
        Assert.True(f.IsDisposed)
        ' Takes the quit that Exit posts, which would end the next test's dialog loop.
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub InitializeFormSignsInWithStoredCredentialsAndStoresTheDropboxFolder()
        Dim sSync As String = SetUpDropbox()
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\Peldavan\" & sUser)
            key.DeleteValue("PV", False)
            key.DeleteValue("PVPATH", False)
        End Using
        Dim oUser As Object = Nothing
        Assert.True(Guarded(Function() New FileCTLWeb.ctlFileWeb().InitializeForm(0, oUser, "")))
        Assert.Equal(sEmail, CType(oUser, FileSync.User).email)
        Assert.Equal(B64("Dropbox"), Registry.GetValue(UserKey, "PV", Nothing))
        Assert.Equal(B64(sSync & "\(Recent Items)"), Registry.GetValue(UserKey, "PVPATH", Nothing))
    End Sub

    ''' <summary>
    ''' With the client not running, InitializeForm waits, pumping messages, for its timer to find it;
    ''' here the client starts during the wait and the timer's next check comes soon.
    ''' </summary>
    <Fact>
    Public Sub InitializeFormWaitsForTheCloudClientAndHandsBackTheUserOnceItRuns()
        SetUpDropbox()
        oCloud.Kill()
        oCloud.WaitForExit()
        oCloud = Nothing
        Dim ctlWeb As New FileCTLWeb.ctlFileWeb
        Dim t As New Timer With {.Interval = 500}
        colTimers.Add(t)
        AddHandler t.Tick, Sub()
                               t.Stop()
                               oCloud = StartNamedProcess("DropBox")
                               CType(GetType(FileCTLWeb.ctlFileWeb).GetProperty("TmrCheckCloudServiceRunning", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ctlWeb), Timer).Interval = 500
                           End Sub
        t.Start()
        Dim oUser As Object = Nothing
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Assert.True(Guarded(Function() ctlWeb.InitializeForm(0, oUser, "")))
        Assert.InRange(sw.ElapsedMilliseconds, 0, 20000)
        Assert.Equal(sEmail, CType(oUser, FileSync.User).email)
    End Sub

    ''' <summary>
    ''' Process.Start of a document under Mono 6.8 runs it when it is executable and otherwise fails
    ''' (its xdg-open fallback never runs), so the copy here is a script that records its own path
    ''' when it is opened.
    ''' </summary>
    <Fact>
    Public Sub OpenItemOpensTheCopyInRecentItemsWhenTheOriginalIsGone()
        Dim sSync As String = SetUpDropbox()
        Dim ctlWeb As New FileCTLWeb.ctlFileWeb
        Assert.True(Guarded(Function() ctlWeb.InitializeForm(0, Nothing, "")))
        Dim sMarker As String = Path.Combine(NewFolder(), "opened")
        Dim sCopy As String = NewFile(Path.Combine(sSync, "(Recent Items)"), "notes.sh", "#!/bin/sh" & vbLf & "echo ""$0"" > '" & sMarker & "'" & vbLf)
        Process.Start("chmod", "+x """ & sCopy & """").WaitForExit()

        Dim notFound As Func(Of Boolean) = MessageBoxShown()
        ctlWeb.OpenItem("", Path.Combine(NewFolder(), "notes.sh"))
        Assert.False(notFound())
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until File.Exists(sMarker) OrElse sw.ElapsedMilliseconds > 10000
            Threading.Thread.Sleep(100)
        Loop
        Assert.Equal(sCopy, File.ReadAllText(sMarker).Trim())
    End Sub

    ''' <summary>The web app protects the values as Unprotect reads them: DES, key "Peldavan".</summary>
    <Fact>
    Public Sub UserSettingChangedStoresTheProtectedEmailAndPasswordAsE1AndP1()
        Dim Protect = Function(s As String) As String
                          Using des As New DESCryptoServiceProvider, ms As New MemoryStream
                              Using cs As New CryptoStream(ms, des.CreateEncryptor(Text.Encoding.UTF8.GetBytes("Peldavan"), New Byte() {18, 52, 86, 120, &H90, &HAB, &HCD, 239}), CryptoStreamMode.Write)
                                  Dim b As Byte() = Text.Encoding.UTF8.GetBytes(s)
                                  cs.Write(b, 0, b.Length)
                              End Using
                              Return Convert.ToBase64String(ms.ToArray())
                          End Using
                      End Function
        Dim ctlWeb As New FileCTLWeb.ctlFileWeb
        ctlWeb.userSettingChanged(Protect("changed@example.com"), Protect("n3w-secret"))
        Assert.Equal(B64("changed@example.com"), Registry.GetValue(UserKey, "E1", Nothing))
        Assert.Equal(B64("n3w-secret"), Registry.GetValue(UserKey, "P1", Nothing))
    End Sub

    <Fact>
    Public Sub ResetCredentialsRemovesE1P1PvAndPvpath()
        Dim sKey As String = "SOFTWARE\Peldavan\" & sUser & "\"
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(sKey)
            For Each sName As String In {"E1", "P1", "PV", "PVPATH"}
                key.SetValue(sName, "x")
            Next
        End Using
        Dim ctlWeb As New FileCTLWeb.ctlFileWeb
        ctlWeb.ResetCredentials()
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(sKey)
            Assert.Empty(key.GetValueNames().Intersect({"E1", "P1", "PV", "PVPATH"}))
        End Using
    End Sub
End Class
