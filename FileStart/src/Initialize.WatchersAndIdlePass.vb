Imports System.IO

''' <summary>
''' What ProcessEvent's queue entry does with its event: a file the user opened, or a file in the
''' active items folder.
''' </summary>
Public Enum ProcessType
    ProcessEvent
    ProcessActiveItemsFolderEvent
End Enum

Partial Module Initialize

    ''' <summary>
    ''' Shortcuts written after this time are picked up by the next scan of the recent items.
    ''' </summary>
    Private dtLastRecentScan As Date = Date.Now

#Region "Watchers"

    ''' <summary>
    ''' Sets the engine's folders and limits, then starts watching the recent items, the active
    ''' items folder and Outlook's attachments folder. False when no active items folder is stored.
    ''' </summary>
    Friend Function StartWatch() As Boolean
        Try
            ' PVPATH is stored base64-encoded by the web-pane control when the cloud folder is found.
            ' Its "\" become the system's separator, as a watcher needs them.
            gblCloudActiveItemsFolder = base64Decode(CStr(My.Computer.Registry.GetValue(pubRegKey & GetProfile(), "PVPATH", ""))).Replace("\"c, Path.DirectorySeparatorChar)
            If gblCloudActiveItemsFolder.Length < 1 Then Return False
            gblCloudRelatedItemsFolder = gblCloudActiveItemsFolder & "\(Related Items)"
            Directory.CreateDirectory(gblCloudRelatedItemsFolder)
            gblTempFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Peldavan\Peldavan\temp"
            Directory.CreateDirectory(gblTempFolder)
            gblOutlookTempPath = GetOutlookTempPath().Replace("\"c, Path.DirectorySeparatorChar)
            gblBoxEditPath = CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Box\Box Edit", "Path", "")).ToUpper
            gblMaxSize = 104857600 '100 MB

            WatchRecentItems()
            WatchCloudSyncFolder(gblCloudActiveItemsFolder)
            If gblOutlookTempPath.Length > 0 Then
                Outlwatcher = New FileSystemWatcher(gblOutlookTempPath)
                Outlwatcher.EnableRaisingEvents = True
            End If
            Return True
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The shortcuts Windows writes for opened files (SpecialFolder.Recent on Windows).
    ''' </summary>
    Private Function GetRecentFolder() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Windows", "Recent")
    End Function

    Friend Sub WatchRecentItems()
        Try
            If watcherRecent IsNot Nothing Then Exit Sub
            watcherRecent = New FileSystemWatcher(GetRecentFolder(), "*.lnk")
            watcherRecent.EnableRaisingEvents = True
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

    ''' <summary>
    ''' Watches the files directly in the active items folder; the related items below it are not.
    ''' </summary>
    Friend Sub WatchCloudSyncFolder(ByVal sFolder As String)
        Try
            If watcherCloud IsNot Nothing Then Exit Sub
            watcherCloud = New FileSystemWatcher(sFolder)
            watcherCloud.EnableRaisingEvents = True
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

    Friend Sub DestroyRecentWatcher()
        If watcherRecent IsNot Nothing Then
            watcherRecent.Dispose()
            watcherRecent = Nothing
        End If
    End Sub

    Friend Sub DestroyCloudWatcher()
        If watcherCloud IsNot Nothing Then
            watcherCloud.Dispose()
            watcherCloud = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Keeps an opened file under watch, in the first free of the 15 slots, until the idle pass
    ''' finds it closed. A file already watched, or a sixteenth file, is not added.
    ''' </summary>
    Friend Sub WatchFile(ByVal oItem As FileSync.Item)
        Try
            If SearchFileInCollection(oItem.item_name, colWatcher) Then Exit Sub
            Dim oWatcher As New FileSystemWatcher(oItem.item_path, oItem.item_name)
            If watcher1 Is Nothing Then
                watcher1 = oWatcher
            ElseIf watcher2 Is Nothing Then
                watcher2 = oWatcher
            ElseIf watcher3 Is Nothing Then
                watcher3 = oWatcher
            ElseIf watcher4 Is Nothing Then
                watcher4 = oWatcher
            ElseIf watcher5 Is Nothing Then
                watcher5 = oWatcher
            ElseIf watcher6 Is Nothing Then
                watcher6 = oWatcher
            ElseIf watcher7 Is Nothing Then
                watcher7 = oWatcher
            ElseIf watcher8 Is Nothing Then
                watcher8 = oWatcher
            ElseIf watcher9 Is Nothing Then
                watcher9 = oWatcher
            ElseIf watcher10 Is Nothing Then
                watcher10 = oWatcher
            ElseIf watcher11 Is Nothing Then
                watcher11 = oWatcher
            ElseIf watcher12 Is Nothing Then
                watcher12 = oWatcher
            ElseIf watcher13 Is Nothing Then
                watcher13 = oWatcher
            ElseIf watcher14 Is Nothing Then
                watcher14 = oWatcher
            ElseIf watcher15 Is Nothing Then
                watcher15 = oWatcher
            Else
                oWatcher.Dispose()
                Exit Sub
            End If
            Dim oEntry As New WatcherObj
            oEntry.File = oItem
            oEntry.watcher = oWatcher
            colWatcher.Add(oEntry)
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

    ''' <summary>
    ''' True while another program holds the file open without sharing it.
    ''' </summary>
    Friend Function IsFileStillOpen(ByVal sPath As String, ByVal sProcessName As String) As Boolean
        Try
            Using fs As New FileStream(sPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
        Catch ex As IOException
            Return File.Exists(sPath)
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' True while a program shows a window whose title names the file.
    ''' </summary>
    Friend Function IsWindowProcessStillOpen(ByVal sFileName As String) As Boolean
        Try
            For Each p As Process In Process.GetProcesses()
                If p.MainWindowTitle.Contains(sFileName) Then Return True
            Next
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return False
    End Function

#End Region

#Region "Idle pass"

    ''' <summary>
    ''' Processes the shortcuts in the recent items that no event brought in: on the first scan the
    ''' user's maximum of the newest ones, later those written since the last scan. A file that is
    ''' already watched was brought in by its event and is skipped.
    ''' </summary>
    Friend Sub ScanRecentItems(ByVal bFirstScan As Boolean)
        Try
            Dim dtScan As Date = Date.Now
            Dim aryLinks As List(Of FileInfo) = (From fi In New DirectoryInfo(GetRecentFolder()).GetFiles("*.lnk") Order By fi.LastWriteTime Descending Select fi).ToList
            If bFirstScan Then
                aryLinks = aryLinks.Take(CInt(gblUser.max_numrecentitems)).ToList
            Else
                aryLinks = aryLinks.Where(Function(fi) fi.LastWriteTime >= dtLastRecentScan).ToList
            End If
            dtLastRecentScan = dtScan
            For Each fi As FileInfo In aryLinks
                If SearchFileInCollection(Path.GetFileName(FileSync.ProcessItems.GetLocalPath(fi.FullName)), colWatcher) Then Continue For
                ProcessEvent(New FileSystemEventArgs(WatcherChangeTypes.Created, fi.DirectoryName, fi.Name), False, "", 0, True)
            Next
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

    ''' <summary>
    ''' Retries the copies to an original path that failed: once the original folder is back, the
    ''' newer of the two files is copied over the other and the failure flag is cleared.
    ''' </summary>
    Friend Sub ProcessOrigFailSyncItems()
        Try
            Dim res As New FileSync.GetOrigFailSyncResult
            If Not GetOrigFailSyncFromDB(gblDeviceID, res) Then Exit Sub
            For Each oItem As FileSync.Item In res.GetOrigFailSyncResult
                Try
                    If Not Directory.Exists(oItem.item_path) Then Continue For
                    Dim sActivePath As String = gblCloudActiveItemsFolder & "\" & oItem.item_name
                    If FileSync.ProcessItems.IsNewItemDateNewer(sActivePath, oItem.item_path_details) Or Not File.Exists(oItem.item_path_details) Then
                        File.Copy(sActivePath, oItem.item_path_details, True)
                    ElseIf FileSync.ProcessItems.IsNewItemDateNewer(oItem.item_path_details, sActivePath) Then
                        File.Copy(oItem.item_path_details, sActivePath, True)
                    End If
                    oItem.OrigFailSyncBit = ""
                    UpdateFailedSyncBitInDB(oItem)
                Catch ex As Exception
                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try
            Next
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

    ''' <summary>
    ''' Writes again the tag ids whose writing failed; an entry leaves the list once written.
    ''' </summary>
    Friend Sub ProcessResetTagID()
        Try
            For i As Integer = colResetTagIDWatcher.Count To 1 Step -1
                Dim oEntry As FileSync.WatcherObj = colResetTagIDWatcher(i)
                Dim bWritten As Boolean = False
                If File.Exists(oEntry.File.FullName) Then
                    FileSync.ProcessItems.SetNewItemTagID(oEntry.File, bWritten, oEntry.Item, colResetTagIDWatcher, True, oEntry.Value)
                End If
                If bWritten Or Not File.Exists(oEntry.File.FullName) Then colResetTagIDWatcher.Remove(i)
            Next
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

    ''' <summary>
    ''' A watched file that is closed is synced a last time and no longer watched. One whose tag id
    ''' still waits to be written stays watched.
    ''' </summary>
    Friend Sub ProcessColWatcherItems()
        Try
            For i As Integer = colWatcher.Count To 1 Step -1
                Dim oItem As FileSync.Item = colWatcher(i).File
                If SearchFileInResetCollection(New FileInfo(oItem.item_path_details)) Then Continue For
                If IsFileStillOpen(oItem.item_path_details, "") Or IsWindowProcessStillOpen(oItem.item_name) Then Continue For
                TimerStopWatcher(oItem)
                StopMonitoringFile(oItem)
            Next
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Starts the updater when the Update date has come.
    ''' </summary>
    Private Sub CheckForUpdatesTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles CheckForUpdatesTimer.Tick
        Try
            If IsItTimeToUpdate() AndAlso Process.GetProcessesByName("PeldavanUpdater").Length = 0 Then
                Dim sPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Peldavan\Peldavan\PeldavanUpdater.exe"
                If File.Exists(sPath) Then
                    Process.Start(sPath)
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

End Module
