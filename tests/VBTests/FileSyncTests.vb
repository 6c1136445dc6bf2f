Imports FileSync

Public Class FileSyncTests
    Private ReadOnly sEmail As String
    Private ReadOnly sRoot As String
    Private ReadOnly sActive As String

    ''' <summary>
    ''' A signed-in account and the shared values ProcessItems works with, set as FileStart sets them.
    ''' </summary>
    Public Sub New()
        ' xUnit builds a new instance for each test, so each test gets its own account, root
        ' folder and active folder.
        sEmail = NewAccount()
        Dim oUser As User = Nothing
        ' Sign-in must succeed here, because the user it hands back is what ProcessItems.gblUser
        ' holds for every test below.
        Assert.True(UserFunctions.InitializeUser(sEmail, "secret12", oUser, ""))
        sRoot = NewFolder()
        ' The active folder is sRoot\Cloud\(Recent Items); the related-items folder set below sits
        ' inside it but is not created.
        sActive = Path.Combine(sRoot, "Cloud", "(Recent Items)")
        Directory.CreateDirectory(sActive)
        Directory.CreateDirectory(Path.Combine(sRoot, "temp"))
        ProcessItems.gblUser = oUser
        ProcessItems.gblDeviceID = "device-1"
        ProcessItems.gblCloudActiveItemsFolder = sActive
        ProcessItems.gblCloudRelatedItemsFolder = Path.Combine(sActive, "(Related Items)")
        ProcessItems.gblTempFolder = Path.Combine(sRoot, "temp")
        ProcessItems.cstSystemKeyword = "System.Keywords"
        ProcessItems.gblMaxSize = 1000000
        ' With this empty result, CheckFileExtension passes ".mp3", as the first assertion in
        ' SavedFilterReachesTheExtensionCheck shows.
        ProcessItems.gblExtensions = New GetExtensionsResult
    End Sub

    <Fact>
    Public Sub SignedUpAccountSignsInWithItsIdentityAndSettings()
        ' The fragment turns Debug on and sets max_numrecentitems to 7; sign-in must carry both
        ' values through.
        PutSettings(sEmail, """Debug"":true,""max_numrecentitems"":7")
        Dim oUser As User = Nothing
        Dim sError As String = ""
        Try
            Assert.True(UserFunctions.InitializeUser(sEmail, "secret12", oUser, sError))
            Assert.Same(Common.gblUser, oUser)
            Assert.Equal(sEmail, oUser.email)
            Assert.Equal("Ann", oUser.firstName)
            Assert.True(Guid.Parse(oUser.UserID) <> Guid.Empty)
            Assert.Equal(7, oUser.max_numrecentitems)
            ' Debug true from the settings ends up as the number 1 under RootKey.
            Assert.Equal(1, Registry.GetValue(RootKey, "Debug", Nothing))

            ' RemoveDebugRegistry deletes through "SOFTWARE\Peldavan\", which Mono keeps apart from
            ' the key SetDebugRegistry writes to within a process.
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\Peldavan\")
                key.SetValue("Debug", 1)
            End Using
            ' With Debug now false, the next sign-in must remove the value that was written just
            ' above.
            PutSettings(sEmail, """Debug"":false")
            Assert.True(UserFunctions.InitializeUser(sEmail, "secret12", oUser, sError))
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\")
                Assert.Null(key.GetValue("Debug"))
            End Using
        Finally
            SetDebug(False)
        End Try
    End Sub

    <Fact>
    Public Sub WrongPasswordGivesFalseAndTheServicesMessage()
        Dim oUser As User = Nothing
        Dim sError As String = ""
        Assert.False(UserFunctions.InitializeUser(sEmail, "wrong-one", oUser, sError))
        ' The failed sign-in leaves the service's message, which includes 401, in sError.
        Assert.Contains("401", sError)
        ' On failure the user argument stays Nothing.
        Assert.Null(oUser)
    End Sub

    ''' <summary>Characters that are markup in the XML credentials header.</summary>
    <Fact>
    Public Sub CredentialsWithMarkupCharactersSignIn()
        ' The "o&" prefix puts an ampersand into the email while keeping it unique to this test's
        ' account.
        Dim sMarkup As String = "o&" & sEmail
        Assert.True(UserFunctions.SignUpUser("Ann", "Lee", sMarkup, "Tom&Jerry<1>", "Dropbox", New User))
        Assert.True(UserFunctions.GetUserCloudSettings(sMarkup, "Tom&Jerry<1>", New GetUserCloudSettingsResult))
    End Sub

    <Fact>
    Public Sub OrigFailSyncLeavesNoMessageOfAnEarlierFailure()
        ' sError starts out holding an earlier failure's message; a successful call must reset it
        ' to "".
        Dim sError As String = "Unable to connect to the remote server"
        Assert.True(ItemFunctions.GetOrigFailSync(sEmail, "secret12", "device-1", New GetOrigFailSyncResult, sError))
        Assert.Equal("", sError)
    End Sub

    <Fact>
    Public Sub SavedFilterReachesTheExtensionCheck()
        Assert.True(ProcessItems.CheckFileExtension(".mp3", "song.mp3"))
        ProcessItems.gblExtensions = New GetExtensionsResult
        ' The request ticks music and custom types and names XYZ; afterwards .mp3 and .xyz are
        ' refused, .docx passes, and the eight-letter extension is refused.
        Assert.True(UserFunctions.AddUserExtensions(sEmail, "secret12", New UserExtensionsRequest With {.MusicExt = "1", .CustomExt = "1", .Extension1 = "XYZ"}))

        Assert.False(ProcessItems.CheckFileExtension(".mp3", "song.mp3"))
        Assert.False(ProcessItems.CheckFileExtension(".xyz", "data.xyz"))
        Assert.True(ProcessItems.CheckFileExtension(".docx", "report.docx"))
        Assert.False(ProcessItems.CheckFileExtension(".abcdefgh", "long.abcdefgh"))
    End Sub

    <Fact>
    Public Sub FolderLimitCountsTheIncomingFileOnlyWhenCopying()
        NewFile(sActive, "b.txt", "b", 10)
        NewFile(sActive, "a.txt", "a", 20)
        Dim aFiles() As FileInfo = Nothing
        ' With two files in the folder and a limit of 2, the call without the fourth argument
        ' reports the limit as exceeded and fills aFiles with a.txt then b.txt.
        Assert.True(ProcessItems.IsMaxFileUploadExceeded(aFiles, sActive, 2))
        Assert.Equal({"a.txt", "b.txt"}, aFiles.Select(Function(f) f.Name))
        ' With the fourth argument True, a limit of 2 is not exceeded but a limit of 1 is; a limit
        ' of 3 is not exceeded without it.
        Assert.False(ProcessItems.IsMaxFileUploadExceeded(aFiles, sActive, 2, True))
        Assert.True(ProcessItems.IsMaxFileUploadExceeded(aFiles, sActive, 1, True))
        Assert.False(ProcessItems.IsMaxFileUploadExceeded(aFiles, sActive, 3))
    End Sub

    <Fact>
    Public Sub WorkingAndDeletedFileNamesAreRefused()
        ' Each of these names must be refused, while an ordinary name and a one-character name
        ' pass.
        For Each sName As String In {"~$report.docx", ".~lock.odt", "~(1)report.docx", ".dropbox"}
            Assert.False(ProcessItems.CheckFileNameIsValid(sName), sName)
        Next
        Assert.True(ProcessItems.CheckFileNameIsValid("report.docx"))
        Assert.True(ProcessItems.CheckFileNameIsValid("a"))
    End Sub

    <Fact>
    Public Sub TagListGivesItsFirstGuid()
        Dim sGuid As String = Guid.NewGuid().ToString()
        ' "1a2b3c4d" does not parse as a GUID, so the first entry that does is returned, and a
        ' list that holds none gives "".
        Assert.Equal(sGuid, ProcessItems.ValidateTags("1a2b3c4d;" & sGuid & ";other"))
        Assert.Equal("", ProcessItems.ValidateTags("1a2b3c4d;other"))
    End Sub

    <Fact>
    Public Sub UntaggedFileGivesItsCrc32()
        Dim sCRC As String = ""
        ' 3610a686 is the CRC-32 of "hello" in lowercase hex; with no tag on the file, the same
        ' value is both returned and written to sCRC.
        Assert.Equal("3610a686", ProcessItems.ReadfileTag(New FileInfo(NewFile(sRoot, "hello.txt", "hello")), sCRC))
        Assert.Equal("3610a686", sCRC)
    End Sub
End Class
