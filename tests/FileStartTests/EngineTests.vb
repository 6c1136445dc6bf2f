Imports System.Threading
Imports FileSync.Common

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' FileStart's engine started once by its own Main, as the program starts: stored credentials, the
''' active items folder stored by the web-pane control (PVPATH, written as the control writes it), balloons
''' on, Outlook's attachments folder and the install folder with stand-ins for FileWeb and FilePing.
''' </summary>
Public Class EngineFixture
    Implements IDisposable
    Public ReadOnly Email As String = NewAccount()
    Public ReadOnly Root As String = NewFolder()
    Public ReadOnly Active As String = Path.Combine(Root, "Dropbox", "(Recent Items)")
    Public ReadOnly Outlook As String = Path.Combine(Root, "Outlook")
    ''' <summary>
    ''' OpenFile writes shortcuts into this folder to stand for a file the user opened.
    ''' </summary>
    Public ReadOnly Recent As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Windows", "Recent")

    Public Sub New()
        Directory.CreateDirectory(Outlook)
        Directory.CreateDirectory(Recent)
        ' Shortcuts left by earlier runs are deleted, so the engine's first scan does not bring in
        ' files from them.
        For Each sOld As String In Directory.GetFiles(Recent, "peldavan-test-*")
            File.Delete(sOld)
        Next
        MakeInstalledProgram("Fileweb.exe")
        MakeInstalledProgram("FilePing.exe")
        ' Email and password are stored as Base64 of their UTF-8 bytes.
        Registry.SetValue(UserKey, "E1", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(Email)))
        Registry.SetValue(UserKey, "P1", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("secret12")))
        Registry.SetValue(UserKey, "PVPATH", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(Path.Combine(Root, "Dropbox") & "\(Recent Items)")))
        Registry.SetValue(UserKey, "Alert", "True")
        Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\15.0\Outlook\Security", "OutlookSecureTempFolder", Root & "\Outlook")

        ' Main runs on a background thread, so it cannot keep the test process alive, and in an
        ' STA, as a Windows Forms message loop requires. FSWQueue being set is taken as the sign
        ' that the engine is up; WaitFor allows 60 s.
        Dim oMain As New Thread(AddressOf Initialize.Main)
        oMain.IsBackground = True
        oMain.SetApartmentState(ApartmentState.STA)
        oMain.Start()
        Assert.True(WaitFor(Function() Initialize.FSWQueue IsNot Nothing), "the engine did not start")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The stop flag comes first so the worker can leave its loop; the join waits up to 60 s
        ' before the watchers and their collections are cleared.
        Initialize.gblnStopThreads = True
        Initialize.oWorkerThread.Join(60000)
        Initialize.DestroyCloudWatcher()
        Initialize.DestroyRecentWatcher()
        Initialize.colWatcher.Clear()
        Initialize.colResetTagIDWatcher.Clear()
        RemoveInstalledPrograms()
        ' Setting Alert back to False turns balloons off for whatever runs next.
        Registry.SetValue(UserKey, "Alert", "False")
    End Sub
End Class

''' <summary>
''' xUnit builds one fixture for the whole class, so every test shares one running engine; each test
''' uses a random file name so their records and copies do not collide.
''' </summary>
Public Class EngineTests
    Implements IClassFixture(Of EngineFixture)
    Private ReadOnly f As EngineFixture

    Public Sub New(ByVal fixture As EngineFixture)
        f = fixture
    End Sub

    ''' <summary>
    ''' Makes a file and the shortcut Windows writes when it is opened; waits for its copy.
    ''' </summary>
    Private Function OpenFile(ByVal sText As String) As String
        ' Format "N" gives 32 hex digits without hyphens, and the first 8 make the name unique;
        ' the file is backdated one minute.
        Dim sFile As String = NewFile(f.Root, "report-" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".docx", sText, 1)
        MakeShortcut(Path.Combine(f.Recent, "peldavan-test-" & Path.GetFileName(sFile) & ".lnk"), sFile)
        Assert.True(WaitFor(Function() File.Exists(Path.Combine(f.Active, Path.GetFileName(sFile)))), "no copy in (Recent Items)")
        Return sFile
    End Function

    Private Function FindItem(ByVal oItem As FileSync.Item) As FileSync.Item
        ' The lookup fills the item it is given, so the same object is returned with the service's
        ' fields.
        Assert.True(FileSync.ItemFunctions.GetItemByName(f.Email, "secret12", oItem))
        Return oItem
    End Function

    <Fact>
    Public Sub StartSignsInWithStoredCredentialsAndLaunchesTheHelpers()
        Assert.Equal(f.Email, gblUser.email)
        Assert.Equal("Ann", gblUser.firstName)
        Assert.Equal("Dropbox", gblCloudSettingList.GetUserCloudSettingsResult(0).Provider_Name)
        Assert.Equal(f.Active, gblCloudActiveItemsFolder)
        ' Both markers exist only once Main has launched both scripts.
        Assert.True(WaitFor(Function() File.Exists(InstalledProgramMarker("Fileweb.exe")) AndAlso File.Exists(InstalledProgramMarker("FilePing.exe"))))
    End Sub

    <Fact>
    Public Sub OpenedFileIsRecordedTaggedCopiedAndAnnounced()
        Dim sFile As String = OpenFile("Quarterly numbers")
        Dim sName As String = Path.GetFileName(sFile)
        ' The engine announces a file by writing its name to the Bubble value, so matching the
        ' name shows the balloon was raised for this file.
        Assert.True(WaitFor(Function() sName.Equals(Registry.GetValue(UserKey, "Bubble", Nothing))), "no balloon value")
        Dim oItem As FileSync.Item = FindItem(New FileSync.Item With {.item_name = sName, .item_path = f.Root})
        Assert.Equal("2", oItem.matching_bit)
        Assert.Equal(sFile, oItem.item_path_details)
        ' The tag is read from the copy in the active folder, validated and trimmed; it must equal
        ' the record's ItemTagID, which ties the copy to its record.
        Dim sTag As String = FileSync.ProcessItems.ValidateTags(FileSync.ProcessItems.ReadfileTag(New FileInfo(Path.Combine(f.Active, sName)), "")).Trim
        Assert.Equal(oItem.ItemTagID, sTag)
    End Sub

    <Fact>
    Public Sub FileHeldOpenIsBroughtInByItsEventAndNotAgainByTheScan()
        Dim sFile As String = NewFile(f.Root, "held-" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".docx", "open in an editor")
        Dim sName As String = Path.GetFileName(sFile)
        ' The FileStream keeps the file open for the whole test, and FileShare.ReadWrite still
        ' lets the engine read and copy it.
        Using fs As New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            ' Moved in whole within its file system, the shortcut raises one event: Mono raises a new file's Created and
            ' Changed on two threads at once.
            Dim sLink As String = Path.Combine(Path.GetDirectoryName(f.Recent), "peldavan-test-" & sName & ".lnk")
            MakeShortcut(sLink, sFile)
            File.Move(sLink, Path.Combine(f.Recent, Path.GetFileName(sLink)))
            Assert.True(WaitFor(Function() sName.Equals(Registry.GetValue(UserKey, "Bubble", Nothing))), "not announced")
            ' Bubble is cleared, then after 12 s it must not name the file again, which would mean
            ' the scan brought the file in a second time.
            Registry.SetValue(UserKey, "Bubble", "")
            Thread.Sleep(12000)
            Assert.NotEqual(sName, Registry.GetValue(UserKey, "Bubble", Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub NewerCopyInRecentItemsReplacesItsOlderOriginal()
        Dim sFile As String = OpenFile("first draft")
        ' The engine stops watching while it works, so a save it misses is saved again, as a user would.
        Dim bUpdated As Boolean = False
        ' Four tries, each a 1.5 s pause and up to 15 s of waiting, bound the test at about 66 s.
        For i As Integer = 1 To 4
            Thread.Sleep(1500)
            File.WriteAllText(Path.Combine(f.Active, Path.GetFileName(sFile)), "edited in the cloud folder")
            bUpdated = WaitFor(Function() File.ReadAllText(sFile) = "edited in the cloud folder", 15)
            If bUpdated Then Exit For
        Next
        Assert.True(bUpdated, "the original was not updated")
    End Sub

    <Fact>
    Public Sub OutlookAttachmentWithTheContentOfAnEarlierOneIsDropped()
        Dim sName As String = "invoice-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The first attachment must be copied before the duplicate is written, so the earlier
        ' content is already recorded when the duplicate arrives.
        File.WriteAllText(Path.Combine(f.Outlook, sName & ".pdf"), "same attachment")
        Assert.True(WaitFor(Function() File.Exists(Path.Combine(f.Active, sName & ".pdf"))), "the first attachment was not processed")
        File.WriteAllText(Path.Combine(f.Outlook, sName & " (2).pdf"), "same attachment")
        ' Items that come from the attachments folder are recorded with the description "Email
        ' File".
        Assert.Equal("Email File", FindItem(New FileSync.Item With {.item_name = sName & ".pdf"}).item_desc)
        ' The duplicate is given 8 s; afterwards it must have no copy and its record must have a
        ' matching_bit of "0".
        Thread.Sleep(8000)
        Assert.False(File.Exists(Path.Combine(f.Active, sName & " (2).pdf")))
        Assert.Equal("0", FindItem(New FileSync.Item With {.item_name = sName & " (2).pdf"}).matching_bit)
    End Sub

    <Fact>
    Public Sub IdlePassRemovesAnActiveItemWhoseFileIsGone()
        ' The item is added straight to the service and no file with its name is ever created, so
        ' the engine's idle pass finds it active with nothing on disk.
        Dim oGhost As New FileSync.Item With {.item_name = "ghost-" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".docx", .item_path = f.Root, .History = 0}
        Assert.True(FileSync.ItemFunctions.AddRecentItem(f.Email, "secret12", oGhost))
        Dim IsActive = Function()
                           Dim res As New FileSync.GetAllActiveItemsResult
                           FileSync.ItemFunctions.GetAllActiveItems(f.Email, "secret12", "null", res)
                           Return res.GetAllActiveItemsResult.Any(Function(i) i.item_ID = oGhost.item_ID)
                       End Function
        Assert.True(IsActive())
        ' The engine is given up to 60 s to drop the item from the active list, after which its
        ' History must read 1.
        Assert.True(WaitFor(Function() Not IsActive()), "the item stayed active")
        Assert.Equal(1, FindItem(New FileSync.Item With {.item_name = oGhost.item_name}).History)
    End Sub
End Class
