' Handles one file-system event for a file: it derives the local path, filters the file by
' extension, folder, size, name and a repeat-event window, builds an Item describing it, and
' reconciles it with any stored record found through its tag or CRC. After that it stores the
' item, may rename or copy files between the original location and the cloud active items folder,
' adds it to the sync folder, and starts watching it. Both folder watchers are torn down at entry
' and rebuilt in a Finally block, so the file moves made here raise no new events. The shared
' fields sFileName and LastTimeEventRaised carry debounce state from one call to the next.
Imports FileStart.FileSync.ProcessItems.Polling
Imports System.Management

Imports System.IO
Imports System.Threading
Imports System.Security.AccessControl
Imports System.IO.Packaging


Partial Module Initialize

    ''' <summary>
    ''' Returns False when the file is missing or rejected by a rule, or when its window is already
    ''' closed. Otherwise it returns True, including when a step failed and was only logged, and
    ''' when the file has no extension. e is read only when sFullFilePath is empty, and iHistoryItem
    ''' of 1 or more means a history item rather than a live event.
    ''' </summary>
    Public Function ProcessEvent(ByVal e As IO.FileSystemEventArgs, bRenameMode As Boolean, Optional ByVal sFullFilePath As String = "", Optional ByVal iHistoryItem As Integer = 0, Optional bFromScanRecentItems As Boolean = False) As Boolean
        Dim AllItemsResult As FileSync.GetAllItemsByNameResult
        Dim currItem As New FileSync.Item()

        ' Both watchers stay down while this method tags, copies and renames files. They are
        ' recreated in the Finally block of the Try that begins with the existence check below.
        DestroyCloudWatcher()
        DestroyRecentWatcher()
        ' The same iHistoryItem value later decides whether the sync-folder add, the notification
        ' bubble and the file watch run: each of them needs a value below 1.
        currItem.History = iHistoryItem

        Dim LocalFile As String = ""

        Try
            ' A caller-supplied full path wins over the event path. If deriving the path throws,
            ' LocalFile stays empty, so the existence check below returns False.
            If sFullFilePath.Length < 1 Then
                LocalFile = FileSync.ProcessItems.GetLocalPath(e.FullPath)
            Else
                LocalFile = sFullFilePath
            End If

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Try
            ' This Return, like every later one inside this Try, still runs the Finally block, so
            ' the watchers are rebuilt on every exit once this point is reached.
            If Not File.Exists(LocalFile) Then
                Return False
            End If

            If LocalFile.Length > 0 Then
                Dim sFileTypeFound As String = ""

                sFileTypeFound = IO.Path.GetExtension(LocalFile)

                ' A file without an extension skips all processing. Control falls through to the
                ' final Return True, not False.
                If sFileTypeFound.Length > 0 Then

                    'validate each new item for size, tempfile/tempfolder, duplicate events, and other rules
                    Dim FileInfo As New IO.FileInfo(LocalFile)
                    Dim sFL As String = ""

                    Try
                        ' sFL becomes the item's folder. When the folder contains gblBoxEditPath,
                        ' sFL is cleared, and both CheckSystemFolder and item_path then see an
                        ' empty string. The match compares against the upper-cased folder, so only
                        ' an upper-case gblBoxEditPath can match.
                        sFL = FileInfo.DirectoryName
                        If gblBoxEditPath <> vbNullString Then
                            If gblBoxEditPath.Length > 0 And sFL.ToUpper().Contains(gblBoxEditPath) Then
                                sFL = ""
                            End If
                        End If

                    Catch ex As Exception
                        WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                    End Try

                    '1 check the filetype, name not temp file and greater than 0 and less then 8 characters
                    Dim bValidFileType As Boolean = False
                    Try
                        ' The extension includes its dot, so ".docx" has length 5 and passes,
                        ' while an eight-character value such as ".abcdefg" is rejected before
                        ' CheckFileExtension runs.
                        If sFileTypeFound.Length < 1 Or sFileTypeFound.Length > 7 Then
                            Return False
                        Else
                            If sFileTypeFound.Length > 0 Then
                                ' The check receives both the extension and the file name, so the
                                ' name can also reject the file (for example as a temporary file).
                                bValidFileType = FileSync.ProcessItems.CheckFileExtension(sFileTypeFound, FileInfo.Name)
                            Else
                                bValidFileType = False
                            End If

                            If bValidFileType = False Then
                                Return False
                            End If
                        End If

                    Catch ex As Exception
                        WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                    End Try

                    'System folders are also excluded
                    If CheckSystemFolder(sFL) = False Then
                        ' sFL may be empty here because of the edit-path rule above, and
                        ' CheckSystemFolder decides what an empty folder means.
                        Return False
                    End If

                    Dim iDiffMilliseconds As Object
                    '3. ignore additional events for the same file if an event for it was raised shortly before
                    Try
                        ' Debounce for repeated events on the same file. sFileName holds the name
                        ' from the previous pass, and iDiffMilliseconds holds the difference in
                        ' milliseconds (TotalSeconds * 1000). For example, an event 0.6 s after the last
                        ' gives 600, which is under 1000 in production mode, so it is dropped. The
                        ' non-production window is 240000 ms, or four minutes. Every dropped event
                        ' moves LastTimeEventRaised forward, so a steady stream of events keeps
                        ' being dropped until there is a gap as long as the window.
                        If FileInfo.Name = sFileName AndAlso LastTimeEventRaised <> "#12:00:00 AM#" Then
                            Dim dtNew As DateTime = DateTime.Now
                            Dim dDiff As TimeSpan = DateTime.Now - LastTimeEventRaised
                            iDiffMilliseconds = dDiff.TotalSeconds * 1000
                            If bProductionMode Then
                                If iDiffMilliseconds < 1000 Then
                                    LastTimeEventRaised = DateTime.Now
                                    Return False
                                End If
                            Else
                                If iDiffMilliseconds < 240000 Then
                                    LastTimeEventRaised = DateTime.Now
                                    Return False
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                    End Try

                    ' This repeats the 1–7 length range, so everything below runs only for an
                    ' extension that passed the earlier test.
                    If sFileTypeFound.Length > 0 And sFileTypeFound.Length <= 7 Then
                        '1if the file didn't have an Item_ID stored in the Alternate Data Stream (title) check the database to see if the file exists there
                        'do this by checking the file path OR the combination: file name + file size + file created date + file modified date
                        '    	(this would still deal with potential conflict scenarios where a Dev asks to overwrite a new file with a previously uploaded one, as the old file would then no longer exist with same name + size)
                        '2if it's not in the db, add the item
                        '3follow the Move Item code to upload it to the Cloud Folder and watch the file
                        Try
                            ' currItem is filled from the opened file. item_path_details and
                            ' OpenedFilePath both start as the full path, and item_path starts as
                            ' the folder from sFL.
                            currItem.item_type = sFileTypeFound
                            currItem.Mime = FileSync.ProcessItems.GetMimeType(sFileTypeFound)
                            currItem.item_path_details = LocalFile
                            currItem.OpenedFilePath = LocalFile
                            currItem.item_path = sFL
                            ' sFileName is updated before the name check, so a name rejected on
                            ' the next line still becomes the reference name for the next event's
                            ' debounce. LastTimeEventRaised, however, only moves when an event is
                            ' dropped or fully processed.
                            sFileName = FileInfo.Name
                            If FileSync.ProcessItems.CheckFileNameIsValid(sFileName) = False Then
                                Return False
                            End If

                            ' A file under the Outlook temp path is tagged "Email File". Later
                            ' this label skips the open-window check and the folder link scan,
                            ' which run only for "Local File" items.
                            If gblOutlookTempPath.Length > 0 AndAlso FileInfo.FullName.Contains(gblOutlookTempPath) Then
                                currItem.item_desc = "Email File"
                            Else
                                currItem.item_desc = "Local File"
                            End If
                            currItem.item_name = sFileName

                            currItem.item_author = FileSync.ProcessItems.getowner(LocalFile)

                            ' A size equal to gblMaxSize is still accepted; only larger files are
                            ' dropped.
                            If FileInfo.Length > gblMaxSize Then
                                Return False
                            Else
                                currItem.item_size = FileInfo.Length
                            End If
                            ' Sync_Folder is always the cloud active items folder, whatever folder
                            ' the file came from.
                            currItem.Sync_Folder = gblCloudActiveItemsFolder


                        Catch ex As Exception
                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try

                        Try
                            Dim dtCreate As DateTime = FileInfo.CreationTime
                            ' A year below 1753 keeps the month, day and time but writes the
                            ' literal year 1960. For example, a creation time of 01/01/1601 10:00
                            ' AM becomes "01/01/1960 10:00:00.0000000 AM". The format uses a
                            ' 12-hour clock with an AM/PM marker.
                            If dtCreate.Year < 1753 Then
                                currItem.item_created_date = dtCreate.ToString("MM/dd/1960 hh:mm:ss.fffffff tt")
                            Else
                                currItem.item_created_date = dtCreate.ToString("MM/dd/yyyy hh:mm:ss.fffffff tt")
                            End If
                        Catch ex As Exception
                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try

                        Try
                            Dim dtMod As DateTime = FileInfo.LastWriteTime
                            ' The modified date follows the same 1753 rule and the same format as
                            ' the created date.
                            If dtMod.Year < 1753 Then
                                currItem.item_modified_date = dtMod.ToString("MM/dd/1960 hh:mm:ss.fffffff tt")
                            Else
                                currItem.item_modified_date = dtMod.ToString("MM/dd/yyyy hh:mm:ss.fffffff tt")
                            End If
                        Catch ex As Exception
                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try

                        ' TestItem holds the stored record matched to this file. sOrigFilePath
                        ' holds the original location used later for renaming and date-based
                        ' copying, and it stays empty when no original applies.
                        Dim TestItem As New FileSync.Item()
                        Dim sOrigFilePath As String = ""
                        Dim sRealTagID As String = ""
                        Dim sCRC As String = ""
                        ' sCRC is handed to the tag reader, and the code below treats an
                        ' 8-character sCRC as a usable CRC value.
                        sRealTagID = FileSync.ProcessItems.ReadfileTag(FileInfo, sCRC, True)
                        Try
                            ' A tag of 1 to 29 characters is passed to SetTempoItem as the third
                            ' argument. An empty or longer tag is first cleaned by ValidateTags
                            ' and passed as the second argument.
                            If sRealTagID.Length > 0 And sRealTagID.Length < 30 Then
                                TestItem = SetTempoItem(currItem, "", sRealTagID)
                            Else
                                sRealTagID = FileSync.ProcessItems.ValidateTags(sRealTagID)
                                TestItem = SetTempoItem(currItem, sRealTagID, "")
                            End If
                        Catch ex As Exception
                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try

                        Dim origItem As FileSync.Item = New FileSync.Item
                        '1Otherwise check database/sync folder to see if this item had been watched
                        Dim CheckSyncDirFull As Boolean = False
                        Try
                            ' Matching states "1" and "2" with a real item ID mean a stored record
                            ' was found. If its recorded file still exists, the tag of the
                            ' same-named copy in the cloud folder is compared with it; if not, the
                            ' event is treated as a rename.
                            If (TestItem.matching_bit = "1" Or TestItem.matching_bit = "2") And TestItem.item_ID <> "0" Then
                                Dim sSyncPath As String = gblCloudActiveItemsFolder & "\" & TestItem.item_name
                                Try
                                    If File.Exists(TestItem.item_path_details) Then
                                        CheckSyncDirFull = True
                                        ' FileInfSync points at the copy in the cloud active items
                                        ' folder, named after the stored record rather than the
                                        ' opened file.
                                        Dim FileInfSync As New IO.FileInfo(sSyncPath)
                                        Dim sSyncTagID As String = ""
                                        sSyncTagID = FileSync.ProcessItems.ReadfileTag(FileInfSync, sCRC, True)

                                        If sRealTagID.Length > 0 And sRealTagID.Length < 30 Then
                                            ' A short tag means a CRC-style value. An 8-character
                                            ' sCRC takes priority over the tag read
                                            ' from the cloud copy.
                                            If sCRC.Length = 8 Then
                                                currItem.CRC = sCRC
                                            Else
                                                currItem.CRC = sSyncTagID
                                            End If
                                            ' Clearing the short value skips the tag comparison
                                            ' below, so only a long, validated cloud tag can
                                            ' change the item's identity.
                                            sSyncTagID = ""
                                        Else
                                            sSyncTagID = FileSync.ProcessItems.ValidateTags(sSyncTagID)
                                        End If

                                        If sSyncTagID.Length > 0 Then
                                            sSyncTagID = sSyncTagID.Trim
                                            ' When the cloud copy carries the stored record's own
                                            ' tag, the record ID is dropped and a fresh tag is
                                            ' set, so the file is handled as a separate new item
                                            ' with no original path. A different tag instead
                                            ' updates the stored record from the old tag to the
                                            ' cloud tag. ItemTagID briefly holds the old tag so
                                            ' the update can find the row, and then takes the new
                                            ' one.
                                            If sSyncTagID.ToUpper = TestItem.ItemTagID.ToString.ToUpper Then
                                                sSyncTagID = ""
                                                currItem.item_ID = Nothing
                                                TestItem.item_ID = Nothing
                                                sSyncTagID = FileSync.ProcessItems.SetNewItemTagID(FileInfo, False, currItem, colResetTagIDWatcher, True, "")
                                                currItem.ItemTagID = sSyncTagID
                                                sOrigFilePath = ""
                                            Else
                                                currItem.NewItemTagID = sSyncTagID
                                                currItem.Device_ID = gblDeviceID
                                                currItem.ItemTagID = TestItem.ItemTagID
                                                UpdateItemTagIDInDB(currItem)
                                                currItem.ItemTagID = sSyncTagID
                                            End If
                                        End If
                                        FileInfSync = Nothing
                                    Else
                                        ' The recorded file is gone, so the file is taken to be
                                        ' the same item moved or renamed. The stored tag and CRC
                                        ' are kept, and bRenameMode reaches AddToSyncFolder.
                                        bRenameMode = True
                                        currItem.ItemTagID = TestItem.ItemTagID
                                        currItem.CRC = TestItem.CRC
                                    End If
                                Catch ex As Exception
                                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                End Try

                            ElseIf TestItem.matching_bit = "3" Then
                                Try
                                    Dim gotIt As Boolean
                                    currItem.CRC = TestItem.CRC
                                    GetAllItemsByCRCFromDB(currItem, AllItemsResult)
                                    If AllItemsResult.GetAllItemsByNameResult.Count > 0 Then
                                        For Each oMatchItem As FileSync.Item In AllItemsResult.GetAllItemsByNameResult
                                            gotIt = False
                                            Try
                                                For Each oCloudSetting As FileSync.CloudSettingRequest In gblCloudSettingList.GetUserCloudSettingsResult
                                                    If oMatchItem.Device_ID = oCloudSetting.Device_ID And oMatchItem.Device_ID = gblDeviceID Then
                                                        If oMatchItem.item_path <> oCloudSetting.Cloud_Upload_Folder Then
                                                            ' If the matched file still exists, this file is a
                                                            ' separate copy: the ID is reset to "0" and the CRC
                                                            ' cleared, and the search moves on to the next
                                                            ' setting or match.
                                                            If Not File.Exists(oMatchItem.item_path_details) Then
                                                                currItem.item_ID = oMatchItem.item_ID
                                                                TestItem.item_ID = oMatchItem.item_ID
                                                                TestItem.item_path_details = oMatchItem.item_path_details
                                                                TestItem.ItemTagID = oMatchItem.ItemTagID
                                                                TestItem.item_name = oMatchItem.item_name
                                                                bRenameMode = True
                                                                gotIt = True
                                                                Exit For
                                                            Else
                                                                TestItem.item_ID = "0"
                                                                currItem.CRC = ""
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                                If gotIt Then
                                                    Exit For
                                                End If
                                            Catch ex As Exception
                                                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                            End Try
                                        Next
                                    End If
                                Catch ex As Exception
                                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                End Try


                            ElseIf TestItem.item_ID = "0" Then
                                Try
                                    Dim FileInfSync As New IO.FileInfo(LocalFile)
                                    Dim sRealTagID2 As String = ""
                                    sCRC = ""
                                    sRealTagID2 = FileSync.ProcessItems.ReadfileTag(FileInfSync, sCRC, True)

                                    If sRealTagID.Length > 0 And sRealTagID.Length < 30 Then
                                        ' A second read of the tag equal to 18100800 leaves the
                                        ' CRC empty. Any other short tag becomes the CRC,
                                        ' preferring an 8-character sCRC.
                                        If sRealTagID2 = "18100800" Then
                                            currItem.CRC = ""
                                        Else
                                            If sCRC.Length = 8 Then
                                                currItem.CRC = sCRC
                                            Else
                                                currItem.CRC = sRealTagID2
                                            End If
                                        End If
                                        sRealTagID2 = ""
                                    Else
                                        sRealTagID2 = FileSync.ProcessItems.ValidateTags(sRealTagID2)
                                        If sRealTagID2.Length < 1 Then
                                            ' An empty long-form tag gets a new tag. Any other
                                            ' value is normalised through Guid parsing. For
                                            ' example, "{A0000000-0000-0000-0000-000000000001}"
                                            ' becomes "a0000000-0000-0000-0000-000000000001", and
                                            ' text that is not a GUID is replaced by a fresh
                                            ' random GUID.
                                            sRealTagID2 = FileSync.ProcessItems.SetNewItemTagID(FileInfo, False, currItem, colResetTagIDWatcher, False, "")
                                        Else
                                            Dim guidResult As System.Guid
                                            If System.Guid.TryParse(sRealTagID2, guidResult) Then
                                                sRealTagID2 = guidResult.ToString
                                            Else
                                                sRealTagID2 = System.Guid.NewGuid().ToString
                                            End If
                                        End If


                                        currItem.ItemTagID = sRealTagID2
                                    End If
                                    ' With no original path and no record ID, the later rename,
                                    ' tag-swap and copy-back steps have nothing to act on for this
                                    ' item.
                                    sOrigFilePath = ""
                                    currItem.item_ID = Nothing
                                    FileInfSync = Nothing
                                Catch ex As Exception
                                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                End Try

                            Else
                                Try
                                    ' For any other matching state, an empty tag gets a new one, a
                                    ' 1–29 character tag becomes the CRC, and a longer tag is
                                    ' normalised to GUID form as in the branch above.
                                    If sRealTagID.Length < 1 Then
                                        sRealTagID = FileSync.ProcessItems.SetNewItemTagID(FileInfo, False, currItem, colResetTagIDWatcher, False, "")
                                    Else
                                        If sRealTagID.Length > 0 And sRealTagID.Length < 30 Then
                                            currItem.CRC = sRealTagID
                                        Else
                                            Dim guidResult As System.Guid
                                            If System.Guid.TryParse(sRealTagID, guidResult) Then
                                                sRealTagID = guidResult.ToString
                                            Else
                                                sRealTagID = System.Guid.NewGuid().ToString
                                            End If
                                            currItem.ItemTagID = sRealTagID
                                        End If

                                    End If
                                Catch ex As Exception
                                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                End Try
                            End If
                        Catch ex As Exception
                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try


                        Dim bItemIDChanged As Boolean = False
                        Dim sLocalFilePath As String = ""
                        sLocalFilePath = currItem.item_path

                        ' Defaulting to "0" keeps the length tests below from failing on a missing
                        ' ID, and "0" is too short to pass them.
                        If TestItem.item_ID = Nothing Then
                            TestItem.item_ID = "0"
                        End If
                        ' Only IDs longer than 32 characters reconcile against the stored record,
                        ' and the inner test for more than 10 characters is always met here.
                        If TestItem.item_ID.ToString.Length > 32 Then

                            Try
                                ' The expression is read as (item_path =
                                ' gblCloudActiveItemsFolder) = False, which makes it an inequality
                                ' test. A file opened from the cloud folder takes the stored
                                ' record's path and tag, which maps it back to its original
                                ' location.
                                If currItem.item_path.ToString = gblCloudActiveItemsFolder = False Then
                                    If TestItem.item_path.ToString = gblCloudActiveItemsFolder = False Then
                                        If TestItem.item_path_details.ToString.ToUpper <> currItem.item_path_details.ToString.ToUpper Then
                                            'check if file exists, if so, set NewTagItemID - else, just set ItemTagID for active item
                                            If FileSync.ProcessItems.CheckFileExists(TestItem.item_path_details) = True Then
                                                bItemIDChanged = True
                                                sRealTagID = ""
                                            Else
                                                currItem.ItemTagID = TestItem.ItemTagID
                                            End If
                                        Else
                                            currItem.ItemTagID = TestItem.ItemTagID
                                        End If
                                    Else
                                        currItem.ItemTagID = TestItem.ItemTagID
                                    End If
                                Else
                                    currItem.ItemTagID = TestItem.ItemTagID
                                    currItem.item_path = TestItem.item_path
                                    currItem.item_path_details = TestItem.item_path_details
                                End If
                            Catch ex As Exception
                                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                            End Try

                            Try
                                If TestItem.item_ID.ToString.Length > 10 Then
                                    currItem.item_ID = TestItem.item_ID
                                    ' From here on, sOrigFilePath names the stored file's
                                    ' location, which drives the rename and copy steps below.
                                    ' old_FileName is recorded only when the names differ,
                                    ' ignoring case.
                                    sOrigFilePath = TestItem.item_path_details
                                    If TestItem.item_name.ToString.ToUpper <> currItem.item_name.ToString.ToUpper Then
                                        currItem.old_FileName = TestItem.item_name
                                    End If
                                    ' A file reopened from the cloud folder keeps the stored
                                    ' creation dates instead of the cloud copy's own dates.
                                    If currItem.item_path.ToString.ToUpper = gblCloudActiveItemsFolder.ToUpper Then
                                        currItem.item_created_date = TestItem.item_created_date
                                        currItem.sync_item_created_date = TestItem.sync_item_created_date
                                    End If
                                End If
                            Catch ex As Exception
                                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                            End Try

                        End If


                        Try
                            ' Reading index 0 throws when the cloud settings list is empty, and
                            ' the catch then skips tagging. A missing tag is created and stored on
                            ' the item. An existing tag is written back with the second argument
                            ' True.
                            If gblCloudSettingList.GetUserCloudSettingsResult(0).user_cloudsetting_id.ToString.Length > 10 Then
                                If currItem.ItemTagID Is Nothing Then
                                    currItem.ItemTagID = FileSync.ProcessItems.SetNewItemTagID(FileInfo, False, currItem, colResetTagIDWatcher, True, "")
                                Else
                                    FileSync.ProcessItems.SetNewItemTagID(FileInfo, True, currItem, colResetTagIDWatcher, True, currItem.ItemTagID)
                                End If
                            Else
                                If currItem.ItemTagID Is Nothing Then
                                    currItem.ItemTagID = FileSync.ProcessItems.SetNewItemTagID(FileInfo, False, currItem, colResetTagIDWatcher, True, "")
                                Else
                                    FileSync.ProcessItems.SetNewItemTagID(FileInfo, True, currItem, colResetTagIDWatcher, True, currItem.ItemTagID)
                                End If
                            End If

                        Catch ex As Exception
                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try


                        Try
                            ' The rename runs only for a stored item whose current file sits in
                            ' the cloud folder under a different name. The original file is
                            ' renamed to the new name in its own folder, and it is then
                            ' overwritten by the cloud copy if that copy is newer.
                            If TestItem.item_ID.ToString.Length > 10 Then
                                If TestItem.item_name.ToString.ToUpper <> currItem.item_name.ToString.ToUpper Then
                                    If currItem.item_path.ToString.ToUpper = gblCloudActiveItemsFolder.ToUpper Then
                                        Try
                                            If File.Exists(sOrigFilePath) Then
                                                currItem.item_path = TestItem.item_path
                                                currItem.item_path_details = TestItem.item_path & "\" & currItem.item_name
                                                Try
                                                    ' Rename here is the Visual Basic runtime file
                                                    ' rename. If it throws, the copy on the next lines
                                                    ' is skipped as well, and only a log line is
                                                    ' written.
                                                    Rename(sOrigFilePath, currItem.item_path_details)
                                                    Dim src As String = gblCloudActiveItemsFolder & "\" & currItem.item_name
                                                    If FileSync.ProcessItems.IsNewItemDateNewer(src, currItem.item_path_details) Then
                                                        IO.File.Copy(src, currItem.item_path_details, True)
                                                    End If
                                                Catch execRen As Exception
                                                    WriteLog("Original Path NOT Available: " & DateTime.Now.ToString & " " & TestItem.item_path_details)
                                                End Try
                                                Try
                                                    ' RenameRIFolder runs even when the file rename
                                                    ' above failed, using the same old and new paths.
                                                    FileSync.ProcessItems.RenameRIFolder(sOrigFilePath, currItem.item_path_details)
                                                Catch ex As Exception
                                                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                                End Try
                                            End If

                                        Catch ex As Exception
                                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                        End Try
                                    End If

                                End If
                            End If
                        Catch ex As Exception
                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try


                        Try
                            currItem.Device_ID = gblDeviceID

                            If bFromScanRecentItems = False Then
                                Try
                                    ' Timer_Delay is converted to Int16, so any value above 32767
                                    ' throws. The catch then skips the whole open-file test, and
                                    ' processing continues.
                                    Thread.Sleep(Convert.ToInt16(gblUser.Timer_Delay))
                                    ' A file that is no longer open, is not an Outlook temp file,
                                    ' and has no window open for it is dropped before being
                                    ' stored. Email files and files still open always go on.
                                    If IsFileStillOpen(LocalFile, "") = False Then
                                        If gblOutlookTempPath.Length = 0 OrElse FileInfo.FullName.Contains(gblOutlookTempPath) = False Then
                                            If IsWindowProcessStillOpen(FileInfo.Name) = False Then Return False
                                        End If
                                    End If
                                Catch ex As Exception
                                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                End Try
                            End If

                            Dim bResult As Boolean = AddItemToDB(currItem)
                            ' For a second copy, the row just stored is re-keyed: NewItemTagID
                            ' takes the current tag and item_ID takes the stored record's ID
                            ' before the update runs.
                            If bItemIDChanged Then
                                currItem.NewItemTagID = currItem.ItemTagID
                                currItem.item_ID = TestItem.item_ID
                                UpdateItemTagIDInDB(currItem)
                            End If
                        Catch exAddItem As Exception
                            WriteLog("Error: " & DateTime.Now.ToString & " " & exAddItem.Message & " -" & exAddItem.StackTrace.Substring(exAddItem.StackTrace.Length - 8, 8))
                        End Try

                        Try
                            If iHistoryItem < 1 Then
                                If gblCloudSettingList.GetUserCloudSettingsResult(0).user_cloudsetting_id.ToString.Length > 10 Then
                                    ' A missing tag forces the fifth argument to True. Otherwise
                                    ' that argument carries whether the ID changed.
                                    If currItem.ItemTagID Is Nothing Then
                                        FileSync.ProcessItems.AddToSyncFolder(gblUser.max_numrecentitems, currItem, colWatcher, colResetTagIDWatcher, True, bRenameMode, CheckSyncDirFull, "", False)
                                    Else
                                        FileSync.ProcessItems.AddToSyncFolder(gblUser.max_numrecentitems, currItem, colWatcher, colResetTagIDWatcher, bItemIDChanged, bRenameMode, CheckSyncDirFull, "", False)
                                    End If
                                End If
                            End If
                        Catch exManageSyncFolder As Exception
                            WriteLog("Error: " & DateTime.Now.ToString & " " & exManageSyncFolder.Message & " -" & exManageSyncFolder.StackTrace.Substring(exManageSyncFolder.StackTrace.Length - 8, 8))
                        End Try


                        ' History items get no notification bubble; only live events do.
                        If iHistoryItem < 1 Then
                            displaybubble(currItem)
                        End If

                        Try
                            If iHistoryItem < 1 Then
                                ' Watching is skipped for history items and whenever gblDontWatch
                                ' is set.
                                If gblDontWatch = False Then
                                    WatchFile(currItem)
                                End If
                            End If

                            Try
                                ' The folder link scan runs for history items too, and receives
                                ' iHistoryItem so it can tell them apart.
                                If currItem.item_desc = "Local File" Then
                                    FileSync.ProcessItems.ScanFolderAddLinksToAI(currItem, False, colWatcher, colResetTagIDWatcher, False, iHistoryItem)
                                End If
                            Catch ex As Exception
                                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                            End Try

                            Try
                                ' If the stored folder exists or was never set, the original and
                                ' the opened file are synced by date, with the newer one
                                ' overwriting the older. Otherwise a failure timestamp, in the
                                ' same format as the item dates, is stored through
                                ' UpdateFailedSyncBitInDB.
                                If IO.Directory.Exists(TestItem.item_path) Or TestItem.item_path Is Nothing Then
                                    If sOrigFilePath.Length > 0 Then
                                        ' A missing original leaves the opened file the only copy, and nothing
                                        ' is copied.
                                        If Not File.Exists(sOrigFilePath) AndAlso File.Exists(LocalFile) Then
                                            sOrigFilePath = LocalFile
                                        End If
                                        ' Both directions are tested, so when neither file is
                                        ' newer by IsNewItemDateNewer, no copy is made.
                                        If FileSync.ProcessItems.IsNewItemDateNewer(LocalFile, sOrigFilePath) Then
                                            Try
                                                IO.File.Copy(LocalFile, sOrigFilePath, True)
                                            Catch execRen As Exception
                                                WriteLog("Original Path NOT Available: " & DateTime.Now.ToString & " " & TestItem.item_path_details)
                                            End Try

                                        ElseIf FileSync.ProcessItems.IsNewItemDateNewer(sOrigFilePath, LocalFile) Then
                                            Try
                                                IO.File.Copy(sOrigFilePath, LocalFile, True)
                                            Catch execRen As Exception
                                                WriteLog("Original Path NOT Available: " & DateTime.Now.ToString & " " & TestItem.item_path_details)
                                            End Try
                                        End If
                                    End If
                                Else
                                    Try
                                        currItem.OrigFailSyncBit = Now.ToString("MM/dd/yyyy hh:mm:ss.fffffff tt")
                                    Catch ex As Exception
                                        WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                    End Try
                                    UpdateFailedSyncBitInDB(currItem)
                                End If
                            Catch ex As Exception
                                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                            End Try

                            TestItem = Nothing

                        Catch ex As Exception
                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try

                        ' Set only after a full pass. Together with sFileName from earlier, this
                        ' starts the debounce window for the next event on the same name.
                        LastTimeEventRaised = DateTime.Now
                    End If
                    FileInfo = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        Finally
            ' Rebuilding the cloud folder watcher and the recent items watcher here pairs with the
            ' teardown at entry, and it also happens after any error this method catches.
            currItem = Nothing
            WatchCloudSyncFolder(gblCloudActiveItemsFolder)
            WatchRecentItems()
        End Try
        Return True
    End Function

End Module
