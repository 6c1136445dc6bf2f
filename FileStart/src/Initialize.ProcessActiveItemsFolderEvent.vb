' Handles one file event from a watched folder. It builds a FileSync.Item describing the file,
' looks up any existing record by the tag or CRC embedded in the file, and decides the item's
' identity. It then saves the item and reconciles the file with the copy at its recorded original
' path. Module state is shared with other handlers: sFileName and LastTimeEventRaised debounce
' repeated events for the same name, and gblCloudActiveItemsFolder, gblDeviceID and the watcher
' collections feed the FileSync.ProcessItems calls. Order matters, because the lookup result
' olditem sets sOrigFilePath, shortfiledate and bHaveCloudMatch, and the save, link scan and
' reconcile steps read them later. Most stages sit in their own Try block that logs and lets the
' next stage run.
Imports System.Diagnostics
Imports System.Deployment.Application
Imports System.Threading.Timer

Imports System.IO
Imports System.IO.Path

Imports System.Runtime.InteropServices

Imports System.Data.SqlClient
Imports System.Data.Odbc

Imports System.Security.AccessControl
Imports System.Security.AccessControl.FileSystemRights
Imports System.Security.AccessControl.AccessControlType
Imports System.Security.Principal
Imports System.Security.Permissions


Imports Peldavan.FileSystem.Synchronization
Imports FileSync
Imports GalneBex

Partial Module Initialize

    ''' <summary>
    ''' e supplies the path only when sFullFilePath is left at its default empty value. An explicit
    ''' path overrides the event. bFromCopy is accepted but not read in this body.
    ''' </summary>
    Public Sub ProcessActiveItemsFolderEvent(ByVal e As System.IO.FileSystemEventArgs, ByVal bFromCopy As Boolean, Optional ByVal sFullFilePath As String = "")
        Try
            Dim item As New FileSync.Item
            Dim item_path As String = ""
            ' When True, the file already has a matched copy, so the link scan and the date
            ' reconcile are skipped. Control then takes the rename path near the end instead.
            Dim bHaveCloudMatch As Boolean = False
            ' These two dates are compared in the reconcile step. dtUpdatedDate is this file's
            ' write time and dtOrigUpdatedDate is the original copy's write time.
            Dim dtUpdatedDate As Date
            Dim dtOrigUpdatedDate As Date

            Try
                ' An empty sFullFilePath means the event's own path is resolved through
                ' GetLocalPath. Any other value is used as given.
                If sFullFilePath.Length < 1 Then
                    item_path = FileSync.ProcessItems.GetLocalPath(e.FullPath)
                Else
                    item_path = sFullFilePath
                End If

            Catch ex As Exception
                WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try

            ' File.Exists returns False for an empty or Nothing path, so a failed path lookup
            ' above also ends here. When this exits, LastTimeEventRaised is not updated.
            If Not System.IO.File.Exists(item_path) Then Exit Sub

            If item_path.Length > 0 Then
                Dim fi As System.IO.FileInfo = New IO.FileInfo(item_path)

                Dim bHaveValidExtension As Boolean = False
                Try
                    ' The extension length includes the dot, so ".docx" counts as 5. Files with no
                    ' extension, or with more than six characters after the dot, are dropped
                    ' before the extension check runs.
                    If fi.Extension.Length < 1 Or fi.Extension.Length > 7 Then Exit Sub

                    If fi.Extension.Length > 0 Then
                        bHaveValidExtension = FileSync.ProcessItems.CheckFileExtension(fi.Extension, fi.Name)
                    Else
                        bHaveValidExtension = False
                    End If

                    ' An exception inside this Try is logged and processing continues, because
                    ' only the explicit Exit Sub statements end the method.
                    If Not bHaveValidExtension Then Exit Sub
                Catch ex As Exception
                    WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try

                Try
                    ' Debounce for repeated events on the same name. sFileName holds the name from
                    ' the previous event, set further down. When the gap since LastTimeEventRaised
                    ' is under the limit, the timestamp is moved forward and the event is dropped.
                    ' For example, events at 10:00:00.000 and 10:00:00.400 in production mode are
                    ' 400 ms apart, which is under 1000, so the second event is skipped and the
                    ' window slides forward from it.
                    If fi.Name = sFileName Then
                        ' The debounce applies only once LastTimeEventRaised differs from this
                        ' literal. Before that, every event for the name is processed.
                        If Not LastTimeEventRaised = "#12:00:00 AM#" Then
                            Dim dateTimeEventRaised As System.DateTime = System.DateTime.Now
                            Dim timeSpan As System.TimeSpan = (System.DateTime.Now - LastTimeEventRaised)
                            Dim TotalMilliSeconds As Object = timeSpan.TotalMilliseconds
                            If bProductionMode Then
                                If TotalMilliSeconds < 1000 Then
                                    LastTimeEventRaised = System.DateTime.Now
                                    Exit Sub
                                End If
                            Else
                                ' Outside production mode the window is 240000 ms, which is four
                                ' minutes. A rapid save burst therefore yields one processed
                                ' event, as long as the gaps between events stay under that limit.
                                If TotalMilliSeconds < 240000 Then
                                    LastTimeEventRaised = System.DateTime.Now
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If

                Catch ex As Exception
                    WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try

                Try
                    item.item_name = fi.Name
                    ' This assignment is stored before the name check below, so a rejected name
                    ' still becomes the debounce key for the next event.
                    sFileName = fi.Name
                    If Not FileSync.ProcessItems.CheckFileNameIsValid(sFileName) Then Exit Sub
                    item.Sync_Folder = fi.DirectoryName
                    item.item_type = System.IO.Path.GetExtension(item_path)
                    item.Mime = FileSync.ProcessItems.GetMimeType(item.item_type)
                    item.item_desc = "Local File"
                    ' The owner is read from the file itself. item_desc is fixed to "Local File"
                    ' for every item built here.
                    item.item_author = FileSync.ProcessItems.getowner(item_path)

                    ' Files larger than Common.gblMaxSize end the method before any record is
                    ' written. item_size is only set for files within the cap.
                    If fi.Length > Common.gblMaxSize Then
                        'dont process it
                        Exit Sub
                    Else
                        item.item_size = fi.Length
                    End If

                Catch ex As Exception
                    WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try

                Try
                    Dim dtCreate As Date = fi.CreationTime
                    ' Years before 1753 are replaced by 1754 in the text, and month, day and time
                    ' are kept. For example, a creation time of 05/03/1601 02:10:00 PM becomes
                    ' "05/03/1754 02:10:00.0000000 PM". The hh and tt pattern gives a 12-hour
                    ' clock with an AM or PM marker.
                    If dtCreate.Year < 1753 Then
                        item.item_created_date = dtCreate.ToString("MM/dd/1754 hh:mm:ss.fffffff tt")
                    Else
                        item.item_created_date = dtCreate.ToString("MM/dd/yyyy hh:mm:ss.fffffff tt")
                    End If
                Catch ex As Exception
                    WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try

                Try
                    Dim dtMod As Date = fi.LastWriteTime
                    ' The modified date uses the same year floor as the created date. This keeps
                    ' the two stored dates in the same text format, which the reconcile step
                    ' compares against.
                    If dtMod.Year < 1753 Then
                        item.item_modified_date = dtMod.ToString("MM/dd/1754 hh:mm:ss.fffffff tt")
                    Else
                        item.item_modified_date = dtMod.ToString("MM/dd/yyyy hh:mm:ss.fffffff tt")
                    End If
                    ' The formatted string is converted back to a Date and compared with
                    ' dtOrigUpdatedDate during the reconcile step.
                    dtUpdatedDate = item.item_modified_date
                Catch ex As Exception
                    WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try

                Dim directoryname As String = ""
                Try
                    directoryname = fi.DirectoryName
                    ' item_path keeps only the folder and item_path_details keeps the full file
                    ' path. Later steps may replace both with the recorded original location.
                    item.item_path = directoryname
                    item.item_path_details = item_path
                Catch ex As Exception
                    WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try

                Dim sOrigFilePath As String = ""
                Dim olditem As New FileSync.Item
                Dim tagid As String = ""
                Dim sCRC As String = ""
                ' The tag is read from the file itself. sCRC starts empty and is checked for
                ' length 8 afterward, so any CRC found with the tag arrives through it.
                tagid = FileSync.ProcessItems.ReadfileTag(fi, sCRC, True)
                ' Tags shorter than 30 characters take the short-tag path, and an 8-character
                ' sCRC is preferred as the CRC. A GUID string is 36 characters, so GUID
                ' tags and empty results go through ValidateTags instead.
                If tagid.Length > 0 And tagid.Length < 30 Then
                    If sCRC.Length = 8 Then
                        item.CRC = sCRC
                    Else
                        item.CRC = tagid
                    End If
                Else
                    ' Long or empty results are normalised by ValidateTags. The result can still
                    ' be empty, and the later branches treat an empty tag as a request for a new
                    ' one.
                    tagid = FileSync.ProcessItems.ValidateTags(tagid)
                End If

                Dim shortfiledate As String = ""
                Try
                    ' The record lookup runs only while item_ID is unset. Short tags are passed in
                    ' SetTempoItem's third argument and GUID-style tags in its second. The
                    ' returned olditem supplies the original full path, the recorded modified date
                    ' and the matching_bit that picks a branch below.
                    If item.item_ID Is Nothing Then
                        If tagid.Length > 0 And tagid.Length < 30 Then
                            olditem = SetTempoItem(item, "", tagid)
                        Else
                            olditem = SetTempoItem(item, tagid, "")
                        End If
                        sOrigFilePath = olditem.item_path_details
                        shortfiledate = olditem.item_modified_date
                        ' Only ids longer than 10 characters are adopted. A placeholder such as
                        ' "0" has length 1, so it leaves item_ID untouched.
                        If olditem.item_ID.ToString.Length > 10 Then
                            item.item_ID = olditem.item_ID
                        End If
                    End If

                Catch ex As Exception
                    WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try

                Dim newitem As New FileSync.Item

                Try
                    ' Matching bits 1 and 2 with a real id mean a record exists. The active-folder
                    ' copy is checked under the recorded name, origactivepath.
                    If (olditem.matching_bit = "1" Or olditem.matching_bit = "2") And olditem.item_ID <> "0" Then
                        Dim origactivepath As String = Common.gblCloudActiveItemsFolder & "\" & olditem.item_name

                        Try
                            ' Existence is tested on the recorded full path, but the tag is then
                            ' read from the copy in the cloud active items folder under the old
                            ' name.
                            If System.IO.File.Exists(olditem.item_path_details) Then
                                'have local copy in same folder - look at date and tagid in both
                                Dim newfi As New System.IO.FileInfo(origactivepath)
                                Dim origtagID As String = ""
                                sCRC = ""
                                origtagID = FileSync.ProcessItems.ReadfileTag(newfi, sCRC, True)
                                ' This branch is chosen by the length of the current file's tag,
                                ' not the active copy's tag. Clearing origtagID below skips the
                                ' tag comparison entirely.
                                If tagid.Length > 0 And tagid.Length < 30 Then
                                    If sCRC.Length = 8 Then
                                        item.CRC = sCRC
                                    Else
                                        item.CRC = origtagID
                                    End If

                                    item.ItemTagID = ""
                                    origtagID = ""
                                    ' A name change with a short tag sets bHaveCloudMatch. That
                                    ' routes the event to the rename handling at the end instead
                                    ' of a link scan.
                                    If olditem.item_name <> item.item_name Then
                                        'only rename in local active folder (and DB) and rescan folders to create new links
                                        bHaveCloudMatch = True 'being lazy and setting this flag to both sides will pass the date option
                                    End If
                                Else
                                    origtagID = FileSync.ProcessItems.ValidateTags(origtagID)
                                End If

                                If origtagID.Length > 0 Then
                                    origtagID = origtagID.Trim
                                    ' The active copy carries the same tag as the record. The ids
                                    ' are cleared, a new tag is written to this file, and sOrigFilePath
                                    ' is emptied so no reconcile copy follows.
                                    If origtagID.ToUpper = olditem.ItemTagID.ToString.ToUpper Then
                                        'we already have item in Active Items folder and its in the DB and has tag, its the same as the passed in one - do nothing, stil matched in Cloud Active Items folder
                                        origtagID = ""
                                        item.item_ID = Nothing
                                        olditem.item_ID = Nothing
                                        ' A fresh tag is written to this file and stored on item,
                                        ' so the saved record describes a separate item from the
                                        ' one already in the active folder.
                                        origtagID = FileSync.ProcessItems.SetNewItemTagID(fi, False, item, colResetTagIDWatcher, True, "")
                                        item.ItemTagID = origtagID

                                        sOrigFilePath = ""

                                    Else
                                        'need to replace tag id on local item (it exist in ActiveItemsFolder in DB) and rethink things
                                        item.NewItemTagID = origtagID
                                        item.Device_ID = gblDeviceID
                                        item.ItemTagID = olditem.ItemTagID
                                        UpdateItemTagIDInDB(item)
                                        item.ItemTagID = origtagID
                                    End If
                                End If

                                newfi = Nothing

                                ' A differing name still counts as a cloud match here, even after
                                ' a tag change. The later rename logic then handles the new name.
                                If olditem.item_name <> item.item_name Then
                                    'item not found in Cloud Active Items folder, set old name to passed in name so we can process adding link
                                    bHaveCloudMatch = True
                                End If

                            Else
                                'not found so set old path to passed in + create link
                                bHaveCloudMatch = True
                                ' No file is at the recorded path, so this item keeps the recorded
                                ' tag. Setting bHaveCloudMatch skips the reconcile copy.
                                item.ItemTagID = olditem.ItemTagID
                            End If

                        Catch ex As Exception
                            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try

                    ElseIf olditem.matching_bit = "3" Then
                        'item aleady exist (from an earlier cache item processed BEFORE THIS UPDATED FILE) and this updated file has a matching Cloud Active Item with different name
                        Dim bNeedNewItemID As Boolean = False
                        Try
                            'first test to see if the item with differenct item_name actually exist (process it to the cloud active items folder just hasnt happened yet
                            If System.IO.File.Exists(olditem.item_path_details) Then
                                If olditem.item_name = item.item_name Then
                                    bNeedNewItemID = False
                                Else
                                    'add crc and tagid to newitem
                                    item.CRC = ""
                                    ' Emptying sOrigFilePath and shortfiledate detaches this file
                                    ' from the old record, so the reconcile step has nothing to
                                    ' copy. item_ID set to "" stops the old id being reused.
                                    sOrigFilePath = ""
                                    shortfiledate = ""
                                    item.item_ID = ""
                                    item.ItemTagID = System.Guid.NewGuid.ToString
                                    bNeedNewItemID = True
                                End If
                            Else
                                bNeedNewItemID = False
                            End If

                        Catch ex As Exception
                            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try

                        ' When a new id is needed, nothing more is set here. bHaveCloudMatch stays
                        ' False, so the link scan below runs for the new item.
                        If bNeedNewItemID Then

                        Else
                            Try
                                item.CRC = olditem.CRC
                                item.ItemTagID = olditem.ItemTagID
                                bHaveCloudMatch = True
                            Catch ex As Exception
                                WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                            End Try
                        End If

                    ElseIf olditem.matching_bit = "4" Then
                        '4 = local active items folder matching bit does not exist - set tagid and CRC
                        Try
                            ' Matching bit 4 copies the record's CRC and tag onto the item and
                            ' marks a cloud match, the same as the else part of the bit 3 branch.
                            item.CRC = olditem.CRC
                            item.ItemTagID = olditem.ItemTagID
                            bHaveCloudMatch = True
                        Catch ex As Exception
                            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try

                    ElseIf olditem.item_ID = "0" Then
                        'not in DB but local active items folder
                        Try
                            Dim newfi As New System.IO.FileInfo(item_path)
                            Dim origtagID As String = ""
                            sCRC = ""
                            origtagID = FileSync.ProcessItems.ReadfileTag(newfi, sCRC, True)
                            If tagid.Length > 0 And tagid.Length < 30 Then
                                Try
                                    ' With a short tag, a new tag is written to the file. The CRC
                                    ' comes from sCRC when it has 8 characters, and otherwise from
                                    ' the short tag text that was read.
                                    tagid = FileSync.ProcessItems.SetNewItemTagID(fi, False, item, colResetTagIDWatcher, False, "")
                                Catch ex As Exception
                                    WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                End Try
                                If sCRC.Length = 8 Then
                                    item.CRC = sCRC
                                Else
                                    item.CRC = origtagID
                                End If
                                item.ItemTagID = tagid
                                origtagID = ""
                                bHaveCloudMatch = True
                            Else
                                origtagID = FileSync.ProcessItems.ValidateTags(origtagID)
                                If origtagID.Length < 1 Then
                                    origtagID = FileSync.ProcessItems.SetNewItemTagID(fi, False, item, colResetTagIDWatcher, False, "")
                                Else
                                    Try
                                        ' Passing the tag through the Guid constructor normalises
                                        ' it. A 32-hex-digit string without dashes comes back in
                                        ' the 36-character dashed form, and an unparseable string
                                        ' throws and is replaced by a fresh GUID.
                                        origtagID = New Guid(origtagID).ToString
                                    Catch ex As Exception
                                        origtagID = Guid.NewGuid.ToString
                                    End Try
                                End If

                                item.ItemTagID = origtagID
                            End If

                            ' Clearing sOrigFilePath means the reconcile step does nothing for this
                            ' file.
                            sOrigFilePath = ""
                            ' Both ids are cleared, so AddItemToDB treats the item as new. olditem
                            ' no longer carries the placeholder "0".
                            item.item_ID = Nothing
                            olditem.item_ID = Nothing

                            newfi = Nothing

                        Catch ex As Exception
                            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try

                    Else
                        'not in DB or LOCAL ACTIVE ITEMS FOLDER
                        'add crc and tagid to newitem
                        Try
                            ' A file matched nowhere keeps a tag it already has, after the same
                            ' Guid normalisation as above, or gets a new one written.
                            ' bHaveCloudMatch stays False, so the link scan and reconcile steps
                            ' both run.
                            If tagid.Length < 1 Then
                                tagid = FileSync.ProcessItems.SetNewItemTagID(fi, False, item, colResetTagIDWatcher, False, "")
                            Else
                                Try
                                    tagid = New Guid(tagid).ToString
                                Catch ex As Exception
                                    tagid = Guid.NewGuid.ToString
                                End Try
                            End If
                            item.ItemTagID = tagid
                        Catch ex As Exception
                            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try
                    End If

                Catch ex As Exception
                    WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try

                Try
                    ' When the event came from the cloud active items folder, the stored location
                    ' is switched to the recorded original folder. For example, an old item_path
                    ' of "C:\Docs" gets a "\" suffix, which gives "C:\Docs\report.txt", while
                    ' "C:\Docs\" is used as is.
                    If item.item_path.ToString.ToUpper = gblCloudActiveItemsFolder.ToUpper Then
                        'make sure diectory is set to universal
                        If Not olditem Is Nothing Then
                            If Not olditem.item_path Is Nothing Then
                                If olditem.item_path.ToString.Length > 0 Then
                                    item.item_path = olditem.item_path
                                    Dim suffix As String = ""
                                    If olditem.item_path.ToString.Substring(olditem.item_path.ToString.Length - 1, 1) = "\" Then
                                        suffix = ""
                                    Else
                                        suffix = "\"
                                    End If

                                    item.item_path_details = olditem.item_path & suffix & item.item_name
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try

                ' The device id is stamped just before saving. It is the last field AddItemToDB
                ' sees, after all the branch decisions above.
                item.Device_ID = gblDeviceID

                ' The save runs on every path that reaches this line, with whatever identity the
                ' branches chose. displaybubble then receives the same item.
                Dim success As Boolean = AddItemToDB(item)
                displaybubble(item)

                Try
                    ' Links are created by scanning folders only when no cloud match was found.
                    ' Matched items are handled by the rename logic below.
                    If Not bHaveCloudMatch Then
                        'now add links to AI
                        FileSync.ProcessItems.ScanFolderAddLinksToAI(item, True, colWatcher, colResetTagIDWatcher, False, 1)

                    End If
                Catch ex As Exception
                    WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try
                'have a possible problem passing in name vs item.item_name this may be called from active_items update to fix possible issue
                'this is only an issue if changing names of same file to something that already exist, so not to worry for now 12_10_2013

                'if old item has an OrigFailSyncBit, than check to see if this file vs. old file is newer, if so, remove Fail bit

                'if file is not in active items folder (has not been sync, it will match file in actie items, rename it to new name and copy it to old path
                'lets figure out the if this deleted item we are getting vs that actice items is the same or newer
                'if file is in the AI folder than do anything

                'beta bugfix 1_22_2014 - not copying properly
                Try
                    If Not bHaveCloudMatch Then
                        ' Directory.Exists returns False for Nothing, so the Or lets a record with
                        ' no folder reach the sOrigFilePath check. A recorded folder that is
                        ' missing goes to the failed-sync branch instead.
                        If System.IO.Directory.Exists(olditem.item_path) Or olditem.item_path Is Nothing Then
                            ' sOrigFilePath holds olditem.item_path_details from the lookup, the
                            ' recorded full path of the original copy. An empty
                            ' value skips this whole reconcile step, which is why the branches
                            ' above clear it.
                            If sOrigFilePath.Length > 0 Then
                                Dim oldfi As New System.IO.FileInfo(sOrigFilePath)
                                Dim oldfifiledate As String = ""
                                Dim bOriginalMissing As Boolean = False
                                ' When the original exists, its write time becomes the comparison
                                ' value. A pending failed-sync date on the record replaces
                                ' shortfiledate, so the comparison uses the date stored at the
                                ' time of the failure.
                                If System.IO.File.Exists(sOrigFilePath) Then
                                    oldfifiledate = oldfi.LastWriteTime.ToString("MM/dd/yyyy hh:mm:ss.fffffff tt")
                                    dtOrigUpdatedDate = oldfifiledate
                                    'have local copy in same folder - look at date and tagid in both
                                    If Not olditem.OrigFailSyncBit Is Nothing Then
                                        If olditem.OrigFailSyncBit.ToString.Length > 0 Then
                                            shortfiledate = olditem.origfailedsyncbitmodifieddate
                                        End If
                                    End If

                                Else
                                    ' A missing original reuses shortfiledate as its date. The two
                                    ' values then compare equal and control goes to the "same
                                    ' file" branch, which restores the original from this file.
                                    oldfifiledate = shortfiledate
                                    bOriginalMissing = True
                                End If

                                ' Differing text dates and differing parsed dates are treated as a
                                ' conflict. A copy is made beside the original instead of
                                ' overwriting either file.
                                If Not shortfiledate = oldfifiledate Then
                                    If Not dtOrigUpdatedDate = dtUpdatedDate Then
                                        If Not olditem.item_path.ToString.ToUpper = gblCloudActiveItemsFolder.ToUpper Then
                                            'make copy of this item and rename old item to new name
                                            Dim newcopyfilename As String = ""
                                            Dim newcopypath As String = ""
                                            Dim newcopysuffix As String = ""
                                            Dim fiOrig As New System.IO.FileInfo(sOrigFilePath)
                                            If Not fiOrig.IsReadOnly Then
                                                newcopypath = olditem.item_path
                                                ' The conflict copy name is built from the original
                                                ' name. For example, "C:\Docs\report.txt" becomes
                                                ' "C:\Docs\report (Copy).txt", with a "\" separator
                                                ' added only if the folder lacks one.
                                                newcopyfilename = System.IO.Path.GetFileNameWithoutExtension(sOrigFilePath)
                                                newcopysuffix = System.IO.Path.GetExtension(sOrigFilePath)
                                                newcopyfilename = newcopyfilename & " (Copy)" & newcopysuffix

                                                Dim sLB As String = ""
                                                If olditem.item_path.ToString.Substring(olditem.item_path.ToString.Length - 1, 1) = "\" Then
                                                    sLB = ""
                                                Else
                                                    sLB = "\"
                                                End If
                                                newcopyfilename = newcopypath & sLB & newcopyfilename
                                                Try
                                                    Dim itempath As String = gblCloudActiveItemsFolder & "\" & olditem.item_name
                                                    ' The content comes from the active-folder copy
                                                    ' under the old name, not from the file that raised
                                                    ' this event. The copy then gets a new GUID tag so
                                                    ' it is tracked as its own item.
                                                    System.IO.File.Copy(itempath, newcopyfilename, True)

                                                    FileSync.ProcessItems.SetNewItemTagID(New System.IO.FileInfo(newcopyfilename), False, item, colResetTagIDWatcher, True, Guid.NewGuid.ToString)
                                                Catch ex As Exception
                                                    WriteLog("Error 1: " & Date.Now.ToString & " " & ex.Message)
                                                End Try
                                            End If

                                        End If
                                    End If

                                Else
                                    'we reached this point where we think they are the same file
                                    If bOriginalMissing Then
                                        Try
                                            If olditem.item_path <> gblCloudActiveItemsFolder Then
                                                ' The original is restored from this file unless the
                                                ' record points at the active folder itself. On
                                                ' failure, the copy is retried between two
                                                ' SetFileReadWrite calls, first with True and then
                                                ' with False.
                                                System.IO.File.Copy(item_path, sOrigFilePath, True)
                                            End If

                                        Catch ex As Exception
                                            WriteLog("Error 2: " & Date.Now.ToString & " " & ex.Message)
                                            FileSync.ProcessItems.SetFileReadWrite(sOrigFilePath, True)
                                            System.IO.File.Copy(item_path, sOrigFilePath, True)
                                            FileSync.ProcessItems.SetFileReadWrite(sOrigFilePath, False)
                                        End Try

                                    Else
                                        ' Neither file is missing here, so the newer file
                                        ' overwrites the older one, in either direction. When
                                        ' IsNewItemDateNewer is False both ways, nothing is
                                        ' copied.
                                        If FileSync.ProcessItems.IsNewItemDateNewer(item_path, sOrigFilePath) Then
                                            Try
                                                System.IO.File.Copy(item_path, sOrigFilePath, True)
                                            Catch ex As Exception
                                                WriteLog("Error 3: " & Date.Now.ToString & " " & ex.Message)
                                                FileSync.ProcessItems.SetFileReadWrite(sOrigFilePath, True)
                                                System.IO.File.Copy(item_path, sOrigFilePath, True)
                                                FileSync.ProcessItems.SetFileReadWrite(sOrigFilePath, False)
                                            End Try

                                        ElseIf FileSync.ProcessItems.IsNewItemDateNewer(sOrigFilePath, item_path) Then
                                            Try
                                                System.IO.File.Copy(sOrigFilePath, item_path, True)
                                            Catch ex As Exception
                                                WriteLog("Error 4: " & Date.Now.ToString & " " & ex.Message)
                                                FileSync.ProcessItems.SetFileReadWrite(item_path, True)
                                                System.IO.File.Copy(sOrigFilePath, item_path, True)
                                                FileSync.ProcessItems.SetFileReadWrite(item_path, False)
                                            End Try
                                        End If
                                    End If
                                End If

                                oldfi = Nothing
                            End If
                        Else
                            ' The recorded folder is gone. The item is flagged with a timestamp in
                            ' OrigFailSyncBit, and its modified date is reset to the recorded one
                            ' before UpdateFailedSyncBitInDB stores the flag.
                            WriteLog("Original Path NOT Available: " & Date.Now.ToString & " " & olditem.item_path_details)
                            Try
                                item.OrigFailSyncBit = Now.ToString("MM/dd/yyyy hh:mm:ss.fffffff tt")
                            Catch ex As Exception
                                WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                            End Try

                            If Not item.OrigFailSyncBit Is Nothing Then
                                item.item_modified_date = shortfiledate
                            End If

                            UpdateFailedSyncBitInDB(item)
                        End If
                    Else
                        ' A cloud match reaches this branch. The rename only happens when the
                        ' event came from the active folder and the recorded original still
                        ' exists.
                        If directoryname.ToUpper = gblCloudActiveItemsFolder.ToUpper Then
                            If System.IO.File.Exists(sOrigFilePath) Then
                                'lets rename name and item path to this one
                                Dim activepath As String = gblCloudActiveItemsFolder & "\" & item.item_name
                                Try
                                    ' Rename moves the original file to the new name at the stored
                                    ' location. The active copy then overwrites it only if the
                                    ' active copy is newer, and the catch path copies without that
                                    ' date check.
                                    Rename(sOrigFilePath, item.item_path_details)
                                    If FileSync.ProcessItems.IsNewItemDateNewer(activepath, item.item_path_details) Then
                                        System.IO.File.Copy(activepath, item.item_path_details, True)
                                    End If

                                Catch ex As Exception
                                    WriteLog("Original Path NOT Available: " & Date.Now.ToString & " " & olditem.item_path_details)
                                    FileSync.ProcessItems.SetFileReadWrite(item.item_path_details, True)
                                    System.IO.File.Copy(activepath, item.item_path_details, True)

                                    FileSync.ProcessItems.SetFileReadWrite(item.item_path_details, False)
                                End Try

                                'Try changing name of RI folder
                                Try
                                    ' The RI folder is renamed from the old full path to the new
                                    ' one, in a separate Try, so its failure does not undo the
                                    ' file rename above.
                                    FileSync.ProcessItems.RenameRIFolder(sOrigFilePath, item.item_path_details)
                                Catch ex As Exception
                                    WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                End Try

                            ElseIf olditem.matching_bit = "0" Then
                                WriteLog("Original Path NOT Available: " & Date.Now.ToString & " " & olditem.item_path_details)
                                Try
                                    item.OrigFailSyncBit = Now.ToString("MM/dd/yyyy hh:mm:ss.fffffff tt")
                                Catch ex As Exception
                                    WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                End Try

                                'fix missing old name - should be updated item path also
                                item.old_FileName = sOrigFilePath
                                UpdateFailedSyncBitInDB(item)


                            End If
                        End If

                    End If

                    ' References are released here at the end of the reconcile block.
                    olditem = Nothing
                    newitem = Nothing
                    item = Nothing
                Catch ex As Exception
                    WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try

                fi = Nothing
            End If

            ' The debounce timestamp advances only when processing reaches this point. The early
            ' exits for a missing file, bad extension, bad name or size skip it.
            LastTimeEventRaised = System.DateTime.Now

        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Sub

End Module
