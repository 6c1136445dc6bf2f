Imports System.Reflection
Imports System.Threading
Imports FileSync.Common

''' <summary>
''' The rules ProcessEvent and the start rest on, with the engine's values set as Main sets them
''' (an account whose maximum is two recent items, a 1000-byte size limit) and no worker running.
''' </summary>
Public Class EngineRulesTests
    Implements IDisposable
    ''' <summary>
    ''' Field initialisers run before New, so the account and folder already exist when New stores
    ''' settings for the account; xUnit builds a fresh instance for each test, so each test gets its
    ''' own account and folder.
    ''' </summary>
    Private ReadOnly sEmail As String = NewAccount()
    Private ReadOnly sRoot As String = NewFolder()
    ''' <summary>
    ''' The copy folder lies under sRoot, so originals made by NewFile and the copies made from them
    ''' share one tree that belongs to this test.
    ''' </summary>
    Private ReadOnly sActive As String = Path.Combine(sRoot, "Dropbox", "(Recent Items)")

    ''' <summary>
    ''' Mono may run FileSync.Common's initialiser when it compiles a method that uses it, so the
    ''' engine's values are set in a method of their own, after the service stand-in has started.
    ''' </summary>
    Public Sub New()
        ' The stored settings cap the account at two recent items, the limit that
        ' RecentItemsFolderIsTrimmedToTheUsersMaximum checks.
        PutSettings(sEmail, """max_numrecentitems"":2")
        SetEngineValues()
    End Sub

    ''' <summary>
    ''' Each value is written both to FileSync.Common's globals and to ProcessItems' own fields,
    ''' because the engine reads both. The sign-in and settings calls are asserted, so a failed
    ''' sign-in fails the constructor and no test runs with an unset user.
    ''' </summary>
    Private Sub SetEngineValues()
        Assert.True(FileSync.UserFunctions.InitializeUser(sEmail, "secret12", gblUser, ""))
        Assert.True(FileSync.UserFunctions.GetUserCloudSettings(sEmail, "secret12", gblCloudSettingList))
        gblDeviceID = "device-rules"
        gblCloudActiveItemsFolder = sActive
        gblCloudRelatedItemsFolder = Path.Combine(sActive, "(Related Items)")
        gblTempFolder = Path.Combine(sRoot, "temp")
        Directory.CreateDirectory(gblCloudRelatedItemsFolder)
        Directory.CreateDirectory(gblTempFolder)
        ' The size limit is in bytes: FilesOverTheSizeLimitAreRefused expects 1000 to pass and
        ' 1001 to be refused.
        gblMaxSize = 1000
        gblOutlookTempPath = ""
        FileSync.ProcessItems.gblCloudActiveItemsFolder = gblCloudActiveItemsFolder
        FileSync.ProcessItems.gblDeviceID = gblDeviceID
        FileSync.ProcessItems.gblUser = gblUser
        FileSync.ProcessItems.gblCloudRelatedItemsFolder = gblCloudRelatedItemsFolder
        FileSync.ProcessItems.gblTempFolder = gblTempFolder
        FileSync.ProcessItems.cstSystemKeyword = "System.Keywords"
        FileSync.ProcessItems.gblMaxSize = gblMaxSize
        FileSync.ProcessItems.gblExtensions = New FileSync.GetExtensionsResult
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Both watchers are torn down so that none outlives the test and reacts to the next test's
        ' files.
        Initialize.DestroyCloudWatcher()
        Initialize.DestroyRecentWatcher()
        ' A file left watched would be synced into the next test's folder by its idle pass.
        Initialize.colWatcher.Clear()
        RemoveInstalledPrograms()
    End Sub

    ''' <summary>
    ''' ProcessEvent as the scan of the recent items calls it, for a file made in the test folder.
    ''' </summary>
    Private Function Process(ByVal sName As String, Optional ByVal sText As String = "text", Optional ByVal iAgeMinutes As Integer = 0) As Boolean
        ' ProcessEvent gets the folder and the bare name, and FileSystemEventArgs joins them into
        ' the full path of the file NewFile just made; iAgeMinutes backdates it so tests can order
        ' files by age.
        Dim sFile As String = NewFile(sRoot, sName, sText, iAgeMinutes)
        Return Initialize.ProcessEvent(New FileSystemEventArgs(WatcherChangeTypes.Created, sRoot, sName), False, "", 0, True)
    End Function

    ''' <summary>
    ''' The service returns every record with the name, and the call is asserted, so an empty list
    ''' means nothing was recorded, not that the lookup failed.
    ''' </summary>
    Private Function Records(ByVal sName As String) As List(Of FileSync.Item)
        Dim res As New FileSync.GetAllItemsByNameResult
        Assert.True(FileSync.ItemFunctions.GetAllItemsByName(sEmail, "secret12", New FileSync.Item With {.item_name = sName}, res))
        Return res.GetAllItemsByNameResult
    End Function

    <Fact>
    Public Sub RepeatedEventWithinASecondIsDropped()
        ' The second event for the same name inside one second returns False; the 1100 ms sleep
        ' passes that window with 100 ms to spare, so the third call is accepted again.
        Assert.True(Process("twice.docx"))
        Assert.False(Process("twice.docx"))
        Thread.Sleep(1100)
        Assert.True(Process("twice.docx"))
    End Sub

    <Fact>
    Public Sub FilesOverTheSizeLimitAreRefused()
        ' The limit is checked on both sides: 1001 characters is refused and leaves no record,
        ' while exactly 1000 is accepted, so the limit is inclusive.
        Assert.False(Process("big.docx", New String("x"c, 1001)))
        Assert.Empty(Records("big.docx"))
        Assert.True(Process("small.docx", New String("x"c, 1000)))
    End Sub

    <Fact>
    Public Sub SystemFoldersAreRefused()
        ' CheckSystemFolder is private and Shared, so it is reached by reflection and invoked with
        ' a Nothing target.
        Dim check As MethodInfo = GetType(Initialize).GetMethod("CheckSystemFolder", BindingFlags.NonPublic Or BindingFlags.Static)
        Assert.False(check.Invoke(Nothing, {Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)}))
        ' A Box Edit file's folder comes in as "".
        Assert.True(check.Invoke(Nothing, {""}))
        ' Nothing is refused even though an empty string is accepted, so the two inputs take
        ' different paths.
        Assert.False(check.Invoke(Nothing, {Nothing}))
        Assert.True(check.Invoke(Nothing, {sRoot}))
    End Sub

    <Fact>
    Public Sub EventForAMissingFileLeavesTheWatchersUp()
        Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Windows", "Recent"))
        ' gone.docx is never created, so ProcessEvent has no file to read and must return False.
        Assert.False(Initialize.ProcessEvent(New FileSystemEventArgs(WatcherChangeTypes.Created, sRoot, "gone.docx"), False, "", 0, True))
        For Each sWatcher As String In {"watcherRecent", "watcherCloud"}
            ' Both watcher properties are non-public and Shared; a non-null value after the failed
            ' event shows the failure did not tear them down.
            Assert.NotNull(GetType(Initialize).GetProperty(sWatcher, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing))
        Next
    End Sub

    <Fact>
    Public Sub NewerCopyOpenedFromRecentItemsUpdatesItsOriginal()
        ' The original is backdated two minutes, and the sleep moves the copy's write time past it
        ' and past the one-second repeat window.
        Assert.True(Process("notes.docx", "old words", 2))
        Thread.Sleep(1100)
        File.WriteAllText(Path.Combine(sActive, "notes.docx"), "new words")
        ' The event names the copy in the active folder, and the test expects its newer text to be
        ' written back over the original in sRoot.
        Assert.True(Initialize.ProcessEvent(New FileSystemEventArgs(WatcherChangeTypes.Created, sActive, "notes.docx"), False, "", 0, True))
        Assert.Equal("new words", File.ReadAllText(Path.Combine(sRoot, "notes.docx")))
    End Sub

    <Fact>
    Public Sub MovedFileKeepsItsRecordThroughItsContent()
        ' The file is backdated, then renamed and moved; the asserts below require the same
        ' item_ID under the new name, no record under the old one, and only the new name in the
        ' copy folder.
        Assert.True(Process("draft.docx", "the same words", 2))
        Dim sID As String = Records("draft.docx").Single().item_ID
        Directory.CreateDirectory(Path.Combine(sRoot, "moved"))
        File.Move(Path.Combine(sRoot, "draft.docx"), Path.Combine(sRoot, "moved", "final.docx"))
        Assert.True(Initialize.ProcessEvent(New FileSystemEventArgs(WatcherChangeTypes.Created, Path.Combine(sRoot, "moved"), "final.docx"), False, "", 0, True))
        Assert.Equal(sID, Records("final.docx").Single().item_ID)
        Assert.Empty(Records("draft.docx"))
        Assert.Equal({"final.docx"}, Directory.GetFiles(sActive).Select(Function(s) Path.GetFileName(s)))
    End Sub

    <Fact>
    Public Sub RecentItemsFolderIsTrimmedToTheUsersMaximum()
        ' Ages of 3, 2 and 1 minutes make one.docx the oldest, so with a maximum of two it is the
        ' copy dropped when three.docx arrives.
        Assert.True(Process("one.docx", "1", 3))
        Assert.True(Process("two.docx", "2", 2))
        ' The idle pass lets go of the files that are no longer open; open ones are not trimmed.
        Initialize.ProcessColWatcherItems()
        Assert.True(Process("three.docx", "3", 1))
        ' Names are sorted before comparing, so the assert does not depend on the order the
        ' directory listing returns.
        Assert.Equal({"three.docx", "two.docx"}, Directory.GetFiles(sActive).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub UpdateCheckStartsTheUpdaterOnlyOnceItsDateHasCome()
        MakeInstalledProgram("PeldavanUpdater.exe")
        Dim tick As MethodInfo = GetType(Initialize).GetMethod("CheckForUpdatesTimer_Tick", BindingFlags.NonPublic Or BindingFlags.Static)
        Registry.SetValue(RootKey, "Update", Date.Now.AddDays(1).ToString)
        tick.Invoke(Nothing, {Nothing, EventArgs.Empty})
        Thread.Sleep(2000)
        Assert.False(File.Exists(InstalledProgramMarker("PeldavanUpdater.exe")))
        Registry.SetValue(RootKey, "Update", Date.Now.AddDays(-1).ToString)
        tick.Invoke(Nothing, {Nothing, EventArgs.Empty})
        Assert.True(WaitFor(Function() File.Exists(InstalledProgramMarker("PeldavanUpdater.exe")), 10))
    End Sub

    <Fact>
    Public Sub SecondCopyOnlyStartsTheHelpers()
        MakeInstalledProgram("FilePing.exe")
        Dim running() As Diagnostics.Process = {StartNamedProcess("FileStart"), StartNamedProcess("FileStart")}
        Try
            ' Main returns here; a first copy would stay in its message loop.
            Initialize.Main()
            Assert.True(WaitFor(Function() File.Exists(InstalledProgramMarker("FilePing.exe")), 10))
        Finally
            For Each p As Diagnostics.Process In running
                p.Kill()
            Next
        End Try
    End Sub
End Class
