' Keeps a cloud sync folder of recently used items and registers their related files as links.
' Items are copied in, the oldest files are evicted when a per-user maximum is reached, and
' deletions, history and links are reported through ItemFunctions calls that carry gblUser's email
' and password. AddToSyncFolder drives the path IsMaxFileUploadExceeded → GetDeleteCollection →
' DeleteTillBelowMax → DeleteItemFromAI, then CopyToSyncFolder → SetNewItemTagID →
' SetPropertyValue. Files are identified by a GUID kept in a Windows shell property, with a CRC32
' hex of the content as fallback, and failed tag writes are queued in colResetTagIDWatcher for a
' later retry. The Shared gbl fields must be filled before any of this runs.
Imports System.Security.AccessControl


''' <summary>
''' Every member is Shared, so the gbl fields act as process-wide state that all callers see and
''' overwrite.
''' </summary>
Public Class ProcessItems

    ''' <summary>
    ''' Supplies the credentials passed on each ItemFunctions call, plus UserID, max_numrecentitems,
    ''' max_num_link_items and cloudprovider read by the sync and scan code.
    ''' </summary>
    Public Shared gblUser As User
    Public Shared gblDeviceID As String = ""
    ''' <summary>
    ''' Default destination of AddToSyncFolder when no folder is passed, and the value written into
    ''' each link's Sync_Folder.
    ''' </summary>
    Public Shared gblCloudActiveItemsFolder As String = ""
    ''' <summary>
    ''' Parent of one subfolder per item, named after item_name; DeleteRIFromFolder, RenameRIFolder
    ''' and ScanFolderAddLinksToAI build paths as this folder &amp; "\" &amp; name.
    ''' </summary>
    Public Shared gblCloudRelatedItemsFolder As String = ""
    ''' <summary>
    ''' Holds the "~(1)"-prefixed copies made when a file cannot be read or hashed in place;
    ''' DeleteTempFile removes them afterwards.
    ''' </summary>
    Public Shared gblTempFolder As String = ""
    ''' <summary>
    ''' Extensions listed here are excluded from linking; CheckFileExtension loads it lazily through
    ''' GetExtensionFromDB the first time its k list is Nothing.
    ''' </summary>
    Public Shared gblExtensions As New GetExtensionsResult
    ''' <summary>
    ''' Upper bound in bytes on fl.Length for linked files; at 0 only empty files pass the size
    ''' check in ScanFolderAddLinksToAI.
    ''' </summary>
    Public Shared gblMaxSize As Long = 0
    Public Const cstLocalFile As String = "Local File"
    ''' <summary>
    ''' When True, SetPropertyValue returns False on a failed write without queueing a retry entry
    ''' in colResetTagIDWatcher.
    ''' </summary>
    Public Shared gblDontWatch As Boolean
#Region "Copying to Sync Folders"

    ''' <summary>
    ''' Calls Common.GetErrorLogPath and then Common.WriteBuildNum, in that order.
    ''' </summary>
    Public Shared Sub SetErrorLog()
        Common.GetErrorLogPath()
        Common.WriteBuildNum()
    End Sub

    ''' <summary>
    ''' Adds oItem2's file to a sync folder. If the folder is at its limit and the item is not
    ''' already there, it evicts older files first, then copies. With bDoNOTCopy it only resets
    ''' History on the server and trims a folder that is already over the limit. colWatcher lists
    ''' files being handled elsewhere, which eviction must leave alone. colResetTagIDWatcher is
    ''' passed by reference because the tag-writing code may create it or add entries to it.
    ''' </summary>
    Public Shared Sub AddToSyncFolder(ByVal iMaxAllowedFileCount As Integer, ByRef oItem2 As Item, ByVal colWatcher As Collection, ByRef colResetTagIDWatcher As Collection, Optional ByVal bResetID As Boolean = False, Optional ByVal bRenameMode As Boolean = False, Optional ByVal bResetTagID As Boolean = False, Optional ByVal sDestinationFolder As String = "", Optional ByVal bDoNOTCopy As Boolean = False)
        Try
            Dim AllFiles() As IO.FileInfo
            Dim sFolder As String = ""
            ' An empty sDestinationFolder means the active items folder; callers such as
            ' ScanFolderAddLinksToAI pass a per-item related-items folder instead.
            If sDestinationFolder.Length > 0 Then
                sFolder = sDestinationFolder
            Else
                sFolder = gblCloudActiveItemsFolder
            End If
            '### do not remove the last " \" for all destination folders, it will mess up logic below
            Dim iCurrentFiles As Integer = 0
            ' The comparison ignores case. An item whose own path already is the destination
            ' folder is neither copied nor counted, so nothing at all happens for it.
            If oItem2.item_path.ToString.ToUpper = sFolder.ToUpper Then
            Else
                Try
                    ' AllFiles is filled by reference only when the folder holds files, and it
                    ' comes back sorted oldest first. In copy mode the limit counts as hit at
                    ' equality, leaving room for the incoming file.
                    If IsMaxFileUploadExceeded(AllFiles, sFolder, iMaxAllowedFileCount, bDoNOTCopy) Then
                        Dim bIsInFolder As Boolean = False
                        ' If the item's file is already present under its current or previous
                        ' name, the copy replaces it rather than adding one. The count does not
                        ' grow, so no eviction is done in copy mode.
                        For Each fl As IO.FileInfo In AllFiles
                            If oItem2.old_FileName Is Nothing Then
                                If oItem2.item_name = fl.Name Then
                                    bIsInFolder = True
                                    Exit For
                                End If
                            Else
                                If oItem2.item_name = fl.Name Or oItem2.old_FileName = fl.Name Then
                                    bIsInFolder = True
                                    Exit For
                                End If
                            End If
                        Next
                        ' In bDoNOTCopy mode the item's History is cleared on the server in both
                        ' branches, whether or not the folder is over the limit.
                        If bDoNOTCopy Then
                            oItem2.History = 0
                            ItemFunctions.UpdateHistory(gblUser.email, gblUser.password, oItem2)
                        End If

                        ' Eviction runs when the file is new to the folder, or always in
                        ' bDoNOTCopy mode, where the folder is trimmed even if the item's file is
                        ' present.
                        If bIsInFolder = False Or bDoNOTCopy = True Then
                            '### delete
                            Dim CollToDelete As New Collection
                            CollToDelete = GetDeleteCollection(AllFiles, oItem2, iMaxAllowedFileCount, bDoNOTCopy)

                            ' The eviction pass receives gblCloudActiveItemsFolder and
                            ' max_numrecentitems rather than sFolder and iMaxAllowedFileCount; the
                            ' folder value only affects which DB entries are skipped in rename
                            ' mode.
                            DeleteTillBelowMax(CollToDelete, gblUser.max_numrecentitems, bRenameMode, gblCloudActiveItemsFolder, colWatcher, oItem2)
                        End If
                    Else
                        If bDoNOTCopy Then
                            oItem2.History = 0
                            ItemFunctions.UpdateHistory(gblUser.email, gblUser.password, oItem2)

                        End If

                    End If
                Catch ex As Exception
                    ' The log line holds the time, the message and the last 8 characters of the
                    ' stack trace; the same pattern is used by the handlers throughout this class.
                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try


                ' The copy sits outside the eviction Try, so it still runs when counting or
                ' eviction throws.
                If bDoNOTCopy = False Then
                    CopyToSyncFolder(oItem2, bResetID, sFolder, colResetTagIDWatcher, bResetTagID)
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Sub

    ''' <summary>
    ''' Walks allFiles oldest first and builds WatcherObj entries (Item plus FileInfo) for files to
    ''' evict, skipping the incoming item by name. It stops as soon as the remaining count is below
    ''' the limit in copy mode, or at the limit in bDoNOTCopy mode. Example: max 10, 10 files, copy
    ''' mode gives 10-1=9&lt;10, so one file is evicted. Example: max 10, 11 files, bDoNOTCopy gives
    ''' 11-1=10&lt;=10, so one file is evicted.
    ''' </summary>
    Public Shared Function GetDeleteCollection(ByVal allFiles() As IO.FileInfo, ByVal oItem2 As Item, ByVal iMaxAllowedFileCount As Integer, ByVal bDoNOTCopy As Boolean) As Collection
        Dim colDelete As New Collection
        Try
            For Each fl As IO.FileInfo In allFiles
                Try
                    Dim sFileName As String = fl.Name
                    ' This Item is a probe for the server lookups, keyed by file name, this device
                    ' and this user.
                    Dim oItem As New Item
                    Dim sTagID As String = ""
                    oItem.item_name = sFileName
                    oItem.Device_ID = gblDeviceID
                    oItem.user_id = gblUser.UserID
                    Try
                        Dim sCRC As String = ""
                        ' The third argument enables the CRC fallback, so sTagID may be a content
                        ' hash rather than a tag. sCRC is non-empty only in that case.
                        sTagID = ReadfileTag(fl, sCRC, True)
                        If sTagID.Length > 0 Then
                            ' Keeps only the first piece that parses as a GUID. A CRC hash is not
                            ' a GUID, so in that case the tag becomes empty while CRC still keeps
                            ' the hash.
                            sTagID = ValidateTags(sTagID)
                            sTagID = sTagID.Trim
                            oItem.ItemTagID = sTagID
                            ' Only an 8-character value from the fallback is kept as CRC; any
                            ' other length leaves CRC unset.
                            If sCRC.Length = 8 Then
                                oItem.CRC = sCRC
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                    ' The lookup fills oItem by reference. item_ID is set to 0 when the server
                    ' returns none, so later calls see a value instead of Nothing.
                    GetItemByNameFromDB(oItem)
                    If oItem.item_ID Is Nothing Then
                        oItem.item_ID = 0
                    End If
                    ' Name, device, user and tag are written again after the lookup, so the local
                    ' values win over whatever the server returned for these fields.
                    oItem.user_id = gblUser.UserID
                    oItem.item_name = sFileName
                    oItem.Device_ID = gblDeviceID
                    oItem.ItemTagID = sTagID

                    Dim oAllItems As New GetAllItemsByNameResult
                    ' The file becomes a candidate whether or not the server knows items by that
                    ' name. In the first branch Exit For adds it only once however many rows come
                    ' back.
                    GetAllItemsByNameFromDB(oItem, oAllItems)
                    If oAllItems.GetAllItemsByNameResult.Count > 0 Then
                        Try
                            For Each oDBItem As Item In oAllItems.GetAllItemsByNameResult
                                Try
                                    If oItem2.item_name <> oItem.item_name Then
                                        Dim oWatcher As New WatcherObj
                                        oWatcher.Item = oItem
                                        oWatcher.File = fl
                                        colDelete.Add(oWatcher)
                                        Exit For
                                    End If
                                Catch ex As Exception
                                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                End Try
                            Next
                        Catch ex As Exception
                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try
                    Else
                        Try
                            If oItem2.item_name <> oItem.item_name Then
                                Dim oWatcher As New WatcherObj
                                oWatcher.Item = oItem
                                oWatcher.File = fl
                                colDelete.Add(oWatcher)
                            End If
                        Catch ex As Exception
                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try
                    End If
                Catch ex As Exception
                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try

                ' Checked after every file, including ones that threw, so the collection never
                ' holds more entries than needed to reach the limit.
                If bDoNOTCopy = False Then
                    If allFiles.Count - colDelete.Count < iMaxAllowedFileCount Then
                        Exit For
                    End If
                Else
                    If allFiles.Count - colDelete.Count <= iMaxAllowedFileCount Then
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Return colDelete
    End Function

    ''' <summary>
    ''' Counts the files in sFolder and, when there are any, returns them by reference sorted oldest
    ''' first by LastWriteTime. Array.Sort(keys, items) reorders aryFiles in step with aryDates. A
    ''' missing folder counts as 0 files. Example with max 5 and 5 files: copy mode returns True
    ''' (5&gt;=5), bDoNOTCopy returns False (5&gt;5 is false). On any exception it returns False, so
    ''' no eviction happens.
    ''' </summary>
    Public Shared Function IsMaxFileUploadExceeded(ByRef AllFiles() As IO.FileInfo, ByVal sFolder As String, ByVal iMaxAllowedFiles As Integer, Optional ByVal bDoNOTCopy As Boolean = False) As Boolean
        Try
            Dim iFileCount As Integer = 0
            If IO.Directory.Exists(sFolder) Then
                iFileCount = IO.Directory.GetFiles(sFolder).Length
                If iFileCount > 0 Then
                    Dim di As New IO.DirectoryInfo(sFolder)
                    Dim aryFiles() As IO.FileInfo = di.GetFiles()
                    Dim iUpper As Integer = aryFiles.GetUpperBound(0)
                    Dim aryDates(iUpper) As Date
                    For i As Integer = 0 To iUpper
                        aryDates(i) = aryFiles(i).LastWriteTime
                    Next
                    '### sort files by last write time
                    Array.Sort(aryDates, aryFiles)
                    AllFiles = aryFiles
                End If
            End If

            If bDoNOTCopy Then
                If iFileCount > iMaxAllowedFiles Then
                    Return True
                End If
                Return False
            End If

            If iFileCount >= iMaxAllowedFiles Then
                Return True
            End If
            Return False
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes each candidate unless colWatcher holds it or it is the incoming item. Every server
    ''' row with the candidate's name is deleted and its related-items folder removed. Candidates
    ''' with no rows are deleted through their own WatcherObj.Item. A candidate whose rows include
    ''' an OrigFailSyncBit longer than 5 characters is skipped entirely. iFilesAddManually does not
    ''' affect the flow.
    ''' </summary>
    Public Shared Sub DeleteTillBelowMax(ByVal CollToDelete As Collection, ByVal iFilesAddManually As Integer, ByVal bRenameMode As Boolean, ByVal sFolder As String, ByVal colWatcher As Collection, ByVal oItem2 As Item)
        Try
            For i As Integer = 1 To CollToDelete.Count
                Try
                    Dim WatcherObj As WatcherObj = CollToDelete.Item(i)
                    '###Delete the oldest items
                    Dim oAllItems As New GetAllItemsByNameResult
                    Dim bIsInCollection As Boolean
                    Try
                        ' colWatcher entries are read late-bound, and their File member is
                        ' compared through item_name, so those entries hold item-like objects
                        ' rather than the FileInfo kept in CollToDelete.
                        If colWatcher.Count > 0 Then
                            bIsInCollection = False
                            For index2 = 1 To colWatcher.Count
                                Dim oWatcher = colWatcher.Item(index2)
                                If oWatcher.File.item_name = WatcherObj.File.Name Then
                                    bIsInCollection = True
                                    Exit For
                                End If
                            Next
                            If bIsInCollection Then Continue For
                        End If
                    Catch ex As Exception
                        WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                    End Try


                    ' The incoming item is never evicted. The name compare is case-sensitive,
                    ' unlike the folder compare in AddToSyncFolder.
                    If oItem2.item_name.ToString.Length > 0 AndAlso oItem2.item_name.ToString = WatcherObj.File.name Then
                        Continue For
                    Else
                        '###Get all items and sort by created date
                        GetAllItemsByNameFromDB(WatcherObj.Item, oAllItems)
                        If oAllItems.GetAllItemsByNameResult.Count > 0 Then
                            Dim iFailSyncCount As Integer = 0
                            Dim bMoreThanMax As Boolean = False
                            ' The first pass only inspects the rows. Example: an OrigFailSyncBit
                            ' of "123456" (6 characters) sets bMoreThanMax, and the GoTo below
                            ' skips every row of this candidate.
                            For index = 0 To oAllItems.GetAllItemsByNameResult.Count - 1
                                Dim oItem = oAllItems.GetAllItemsByNameResult(index)
                                Try
                                    If oItem.OrigFailSyncBit Is Nothing Then
                                    Else
                                        If oItem.OrigFailSyncBit.ToString.Length > 5 Then
                                            bMoreThanMax = True
                                        End If
                                    End If
                                Catch ex As Exception
                                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                End Try
                            Next
                            '###end loop

                            If bMoreThanMax Then
                                ' Jumps to the label at the end of the loop body, which moves on
                                ' to the next candidate without deleting anything.
                                GoTo goloop
                            End If

                            For index = 0 To oAllItems.GetAllItemsByNameResult.Count - 1
                                Try
                                    Dim oItem = oAllItems.GetAllItemsByNameResult(index)
                                    ' In rename mode only rows stored outside sFolder whose detail
                                    ' file still exists are deleted. DeleteItemFromAI gets the
                                    ' default bRenameMode False here, so the server item and the
                                    ' sync file really are removed.
                                    If bRenameMode Then
                                        If oItem.item_path <> sFolder Then
                                            If IO.File.Exists(oItem.item_path_details) Then
                                                DeleteItemFromAI(oItem, WatcherObj.File, iFailSyncCount)
                                                DeleteRIFromFolder(gblCloudRelatedItemsFolder & "\" & oItem.item_name)
                                            End If
                                        End If
                                    Else
                                        DeleteItemFromAI(oItem, WatcherObj.File, iFailSyncCount, bRenameMode)
                                        DeleteRIFromFolder(gblCloudRelatedItemsFolder & "\" & oItem.item_name)
                                    End If
                                Catch ex As Exception
                                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                End Try
                            Next
                            '###end loop 
                            Continue For
                        End If
                    End If


                    ' Reached only when the server returned no rows by this name. The candidate is
                    ' then deleted through its own probe Item, whose item_ID may be the 0 set in
                    ' GetDeleteCollection.
                    Try
                        DeleteItemFromAI(WatcherObj.Item, WatcherObj.File)
                        DeleteRIFromFolder(gblCloudRelatedItemsFolder & "\" & WatcherObj.Item.item_name)
                    Catch ex As Exception
                        WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                    End Try
                Catch ex As Exception
                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try
' Target of the GoTo for skipped candidates; reaching it only advances to the next candidate.
goloop:
            Next i
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Sub
    ''' <summary>
    ''' Removes an item's related-items folder and its contents. A failed first attempt is retried
    ''' once after clearing read-only on every file below it. An exception in the retry is not
    ''' caught here and reaches the caller.
    ''' </summary>
    Public Shared Sub DeleteRIFromFolder(ByVal sRIPath As String)
        Try
            '### If readonly is on, then reset the readonly off so we could delete the file
            If IO.Directory.Exists(sRIPath) Then
                IO.Directory.Delete(sRIPath, True)
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Dim aryFiles() As String = IO.Directory.GetFiles(sRIPath, "*", IO.SearchOption.AllDirectories)
            For Each sFile As String In aryFiles
                SetFileReadWrite(sFile, True)
            Next

            If IO.Directory.Exists(sRIPath) Then
                IO.Directory.Delete(sRIPath, True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' True clears ReadOnly, and only when it is set, because Xor toggles the bit; for example
    ''' Archive|ReadOnly becomes Archive. False replaces all attributes with ReadOnly alone, so
    ''' flags such as Hidden or Archive are lost.
    ''' </summary>
    Public Shared Sub SetFileReadWrite(ByVal sPath As String, ByVal bReadWriteOn As Boolean)
        Try
            Dim attributes As IO.FileAttributes = IO.File.GetAttributes(sPath)
            Dim file As New IO.FileInfo(sPath)

            If bReadWriteOn Then
                If file.IsReadOnly Then
                    IO.File.SetAttributes(sPath, attributes Xor IO.FileAttributes.ReadOnly)
                    attributes = 0
                End If
            Else
                IO.File.SetAttributes(file.FullName, IO.FileAttributes.ReadOnly)
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

        End Try
    End Sub

    ''' <summary>
    ''' Returns True when both files exist and the destination's LastWriteTime is earlier than the
    ''' source's. Equal or later times, a missing file, identical paths (compared without case) and
    ''' errors return False. An empty destination path falls through to the final Return True.
    ''' </summary>
    Public Shared Function IsNewItemDateNewer(ByVal sSourcePath As String, ByVal sDestinationPath As String) As Boolean
        Try
            If sSourcePath.ToUpper = sDestinationPath.ToUpper Then Return False
            Dim flSource As New IO.FileInfo(sSourcePath)
            If sDestinationPath.Length > 0 Then
                Dim flDestination As New IO.FileInfo(sDestinationPath)
                If flSource.Exists = False Then
                    Return False
                End If

                If flDestination.Exists Then
                    Dim dtMySelectedItem As Date = flSource.LastWriteTime
                    Dim dtCurrent As Date = flDestination.LastWriteTime
                    If dtCurrent < dtMySelectedItem Then
                        Return True
                    ElseIf dtCurrent = dtMySelectedItem Then
                        Return False
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                flSource = Nothing
            End If

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        End Try

        Return True
    End Function

#End Region

#Region "Delete Item"
    ''' <summary>
    ''' Asks the server to delete the item by ID for this device and returns its answer; an
    ''' exception is logged and gives False.
    ''' </summary>
    Public Shared Function DeleteItem(ByVal sActiveItemID As String) As Boolean
        Try
            Return ItemFunctions.DeleteItem(gblUser.email, gblUser.password, gblDeviceID, sActiveItemID)
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Retires a sync-folder file. If the item's original file exists and the sync copy fl is
    ''' newer, the copy is written back over the original first, so edits made in the sync folder
    ''' survive. Outside rename mode the server item is then deleted, and only on a True answer is
    ''' fl made writable and removed. deleteSuccess is not read, and no value is assigned to the
    ''' result.
    ''' </summary>
    Public Shared Function DeleteItemFromAI(ByVal oItem As Item, ByVal fl As IO.FileInfo, Optional ByVal deleteSuccess As Integer = 0, Optional ByVal bRenameMode As Boolean = False) As Integer
        Try
            If IO.File.Exists(oItem.item_path_details) Then
                If IsNewItemDateNewer(fl.FullName, oItem.item_path_details) Then
                    Try
                        IO.File.Copy(fl.FullName, oItem.item_path_details, True)
                    Catch ex As Exception
                        WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                    End Try
                Else
                End If
                If bRenameMode Then
                Else
                    Try
                        If DeleteItem(oItem.item_ID) Then
                            fl.IsReadOnly = False
                            If IO.File.Exists(fl.FullName) Then
                                IO.File.Delete(fl.FullName)
                            End If
                        End If
                    Catch ex As Exception
                        WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                    End Try
                End If
            Else
                ' With no original file left, no copy back is possible; the server delete and
                ' local delete run as in the branch above, without the existence check before
                ' Delete.
                If bRenameMode Then
                Else
                    Try
                        If DeleteItem(oItem.item_ID) Then
                            fl.IsReadOnly = False
                            IO.File.Delete(fl.FullName)
                        End If
                    Catch ex As Exception
                        WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                    End Try
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Function

#End Region
#Region "Get Items"

    ''' <summary>
    ''' Fills coll by reference with every server item sharing oitem's name; False on exception.
    ''' </summary>
    Public Shared Function GetAllItemsByNameFromDB(ByVal oitem As Item, ByRef coll As Object) As Boolean
        Try
            Return ItemFunctions.GetAllItemsByName(gblUser.email, gblUser.password, oitem, coll)
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Return False
    End Function


#End Region

#Region "Windows Shell"


    ''' <summary>
    ''' Canonical name of the shell property that holds the tag; every read and write of tags goes
    ''' through it.
    ''' </summary>
    Public Shared cstSystemKeyword = ""
    ''' <summary>
    ''' Reads the tag property through the Windows API Code Pack shell API. It returns True whenever
    ''' the read does not throw, even when the property is empty. sTag is changed only for a
    ''' non-empty value, so the caller's previous value stays otherwise. Any exception, such as a
    ''' locked or unsupported file, gives False.
    ''' </summary>
    Public Shared Function AccessFileTagForRead(ByVal sFileName As String, ByRef sTag As String) As Boolean
        Dim b As Boolean = False
        Dim sProp As String = String.Empty


        Try
            Dim prop As Microsoft.WindowsAPICodePack.Shell.PropertySystem.IShellProperty = _
                               Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(sFileName). _
                               Properties.GetProperty(cstSystemKeyword)
            sProp = If(prop.ValueAsObject Is Nothing, "", prop.FormatForDisplay(Microsoft.WindowsAPICodePack.Shell.PropertySystem.PropertyDescriptionFormatOptions.None))

            If sProp.Length > 0 Then
                sTag = sProp
            End If
            b = True

            prop = Nothing
        Catch ex As Exception

            b = False
        End Try

        Return b
    End Function

    ''' <summary>
    ''' Returns the file's tag. If reading in place fails or yields nothing, it reads a copy in
    ''' gblTempFolder named "~(1)" plus the file name, then deletes the copy. If there is still no
    ''' value and GetCRCValue is True, the CRC32 hex of the content is returned and also placed in
    ''' sCRC, which lets callers tell a hash from a real tag.
    ''' </summary>
    Public Shared Function ReadfileTag(ByVal oFile As System.IO.FileInfo, ByRef sCRC As String, Optional ByVal GetCRCValue As Boolean = True) As String
        Dim sValue As String = ""
        Dim bAccessed As Boolean = False
        bAccessed = AccessFileTagForRead(oFile.FullName, sValue)
        Try

            If bAccessed = False Or sValue.Length < 1 Then
                Dim fname As String = ""
                Dim destination As String = ""
                ' Names starting with "~(" are rejected by CheckFileNameIsValid, so such copies
                ' are never linked as items.
                Dim sAddToTempFile As String = "~(1)"
                Try

                    fname = oFile.Name
                    destination = sAddToTempFile & fname
                    destination = gblTempFolder & "\" & destination
                    IO.File.Copy(oFile.FullName, destination, True)
                    ' A 100 ms pause separates the copy from the shell read of it.
                    System.Threading.Thread.Sleep(100)
                    bAccessed = AccessFileTagForRead(destination, sValue)

                Catch ex As Exception
                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try
                '### delete temp file
                DeleteTempFile(destination, oFile)
            End If

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try


        Try
            If GetCRCValue AndAlso sValue.Length < 1 Then
                sValue = GetIDFromCRC(oFile)
                sCRC = sValue
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Return sValue
    End Function

    ''' <summary>
    ''' Hashes the file with CRC32 and renders each byte as two lowercase hex digits. IO.File.Open
    ''' with only a mode asks for read-write access with no sharing, so a read-only or in-use file
    ''' throws. The fallback then hashes a writable temp copy, and the Finally deletes that copy
    ''' before hash2 is returned. If both attempts fail the result is an empty string.
    ''' </summary>
    Public Shared Function GetIDFromCRC(ByVal oFile As IO.FileInfo)
        Dim ItemID As String = ""
        Dim crc As New CRC32()
        Dim hash As String = String.Empty
        Try
            Using fs As IO.FileStream = IO.File.Open(oFile.FullName, IO.FileMode.Open)
                For Each b As Byte In crc.ComputeHash(fs)
                    hash += b.ToString("x2").ToLower()
                Next
            End Using

            ItemID = hash
        Catch ex As Exception
            Dim fname As String = ""
            Dim destination As String = ""
            Dim sAddToTempFile As String = "~(1)"
            Try
                fname = oFile.Name
                destination = sAddToTempFile & fname
                destination = gblTempFolder & "\" & destination
                IO.File.Copy(oFile.FullName, destination, True)
                Try
                    Dim attributes As IO.FileAttributes = IO.File.GetAttributes(destination)
                    Dim file As New IO.FileInfo(destination)
                    If file.IsReadOnly Then
                        IO.File.SetAttributes(destination, attributes Xor IO.FileAttributes.ReadOnly)
                        attributes = 0
                    End If
                Catch ex1 As Exception
                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex1.Message & " -" & ex1.StackTrace.Substring(ex1.StackTrace.Length - 8, 8))
                End Try

                Dim crc2 As New CRC32()
                Dim hash2 As String = String.Empty
                Using fs2 As IO.FileStream = IO.File.Open(destination, IO.FileMode.Open)
                    For Each b As Byte In crc2.ComputeHash(fs2)
                        hash2 += b.ToString("x2").ToLower()
                    Next
                End Using

                Return hash2
            Catch ex2 As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex2.Message & " -" & ex2.StackTrace.Substring(ex2.StackTrace.Length - 8, 8))
            Finally
                DeleteTempFile(destination, oFile)
            End Try
        End Try

        Return ItemID
    End Function
    ''' <summary>
    ''' Clears read-only and deletes sTempFile, waits 500 ms, and calls itself again while the file is
    ''' still there. It repeats until the file is gone or an error is logged; deleting a file that
    ''' does not exist raises no error.
    ''' </summary>
    Public Shared Sub DeleteTempFile(ByVal sTempFile As String, ByVal oFile As IO.FileInfo)
        Try

            Dim flTempFile As New IO.FileInfo(sTempFile)
            If flTempFile.IsReadOnly Then
                Try

                    Dim attributes As IO.FileAttributes = IO.File.GetAttributes(sTempFile)
                    IO.File.SetAttributes(sTempFile, attributes Xor IO.FileAttributes.ReadOnly)
                    attributes = 0
                    System.Threading.Thread.Sleep(500)

                Catch ex As Exception
                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try
            End If
            IO.File.Delete(sTempFile)

            System.Threading.Thread.Sleep(500)

            If CheckFileExists(sTempFile) Then
                DeleteTempFile(sTempFile, oFile)
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Sub

    Public Shared Function GetExtensionFromDB() As Boolean
        Try
            Return ItemFunctions.GetExtensions(gblUser.email, gblUser.password, gblExtensions)
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Return False
    End Function

    Public Shared Function GetItemByNameFromDB(ByRef oitem As Item) As Boolean
        Try
            Return ItemFunctions.GetItemByName(gblUser.email, gblUser.password, oitem)
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Return False
    End Function


    Public Shared Function ValidateTags(ByVal sTags As String) As String
        Try
            Dim SplitedTag As New ArrayList()
            SplitedTag.AddRange(sTags.Split(CChar(";")))
            Dim sValue As String = ""
            sTags = ""
            For Each sValue In SplitedTag
                Try
                    Dim g As New Guid(sValue)
                    sTags = sValue
                    Exit For
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Return sTags
    End Function

    ''' <summary>
    ''' Copies oItem2's source file (item_path_details) into sCopyToFolder under item_name, then
    ''' stamps the copy's tag. An existing target is overwritten only when the source is newer or
    ''' bResetID is set. A missing target first has a file under old_FileName renamed, together with
    ''' its related-items folder, and is then overwritten with the source. Returns True when a
    ''' rename or copy succeeded.
    ''' </summary>
    Public Shared Function CopyToSyncFolder(ByVal oItem2 As Item, ByVal bResetID As Boolean, ByVal sCopyToFolder As String, ByRef colResetTagIDWatcher As Collection, Optional ByVal bResetTagID As Boolean = False) As Boolean
        CopyToSyncFolder = False
        Try
            Dim sPath As String = ""
            sPath = sCopyToFolder & "\" & oItem2.item_name

            Dim bIsNewerItem As Boolean = False
            Try
                If IO.File.Exists(sPath) Then
                    Dim fl2 As New IO.FileInfo(sPath)

                    Try
                        Dim creationTime As Date = fl2.CreationTime
                        ' Years before 1753 are written with the literal year 1960, keeping month,
                        ' day and time; a 1601 creation time becomes 1960. In these patterns "/"
                        ' is the current culture's date separator and tt its AM/PM designator.
                        If creationTime.Year < 1753 Then
                            oItem2.sync_item_created_date = creationTime.ToString("MM/dd/1960 hh:mm:ss.fffffff tt")
                        Else
                            oItem2.sync_item_created_date = creationTime.ToString("MM/dd/yyyy hh:mm:ss.fffffff tt")
                        End If
                    Catch ex As Exception
                        WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                    End Try

                    If IsNewItemDateNewer(oItem2.item_path_details, sPath) Then
                        bIsNewerItem = True
                    ElseIf bResetID = True Then
                        bIsNewerItem = True
                    Else
                        bIsNewerItem = False
                    End If
                    fl2 = Nothing
                Else
                    Try
                        ' The rename only happens when the old-name file exists. bIsNewerItem is
                        ' set to True either way, so the source is always copied over the renamed
                        ' or absent target afterwards.
                        If oItem2.old_FileName IsNot Nothing AndAlso oItem2.old_FileName.ToString.Length > 0 AndAlso IO.File.Exists(sCopyToFolder & "\" & oItem2.old_FileName) Then
                            Rename(sCopyToFolder & "\" & oItem2.old_FileName, sCopyToFolder & "\" & oItem2.item_name)
                            CopyToSyncFolder = True

                            Try
                                '### rename related item folders
                                RenameRIFolder(sCopyToFolder & "\" & oItem2.old_FileName, sCopyToFolder & "\" & oItem2.item_name)
                            Catch ex As Exception
                                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                            End Try
                        End If
                    Catch ex As Exception
                        WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                    End Try

                    bIsNewerItem = True
                End If
            Catch ex As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try


            Try
                If bIsNewerItem Then
                    IO.File.Copy(oItem2.item_path_details, sPath, True)
                    CopyToSyncFolder = True
                End If
            Catch ex As Exception
                ' The retry makes the target writable if read-only, copies once more and
                ' afterwards sets ReadOnly alone back on the target, replacing any other attribute
                ' flags.
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                'coz file is in use, so wait and keep trying.
                Dim bIsReadOnly As Boolean = False
                Try

                    Dim attributes As IO.FileAttributes = IO.File.GetAttributes(sPath)
                    Dim file As New IO.FileInfo(sPath)
                    If file.IsReadOnly Then
                        bIsReadOnly = True
                        IO.File.SetAttributes(sPath, attributes Xor IO.FileAttributes.ReadOnly)
                    End If
                    attributes = 0
                Catch ex1 As Exception
                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex1.Message)
                End Try

                Try
                    '### eventually copy file
                    IO.File.Copy(oItem2.item_path_details, sPath, True)
                    CopyToSyncFolder = True
                Catch ex2 As Exception
                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex2.Message & " -" & ex2.StackTrace.Substring(ex2.StackTrace.Length - 8, 8))
                End Try
                If bIsReadOnly Then
                    IO.File.SetAttributes(sPath, IO.FileAttributes.ReadOnly)
                End If
            End Try
            Try
                ' The creation date is read again from the final file, so after a fresh copy it
                ' reflects the new file rather than the earlier value.
                Dim file2 As New IO.FileInfo(sPath)
                Try

                    Dim creationTime As Date = file2.CreationTime
                    If creationTime.Year < 1753 Then
                        oItem2.sync_item_created_date = creationTime.ToString("MM/dd/1960 hh:mm:ss.fffffff tt")
                    Else
                        oItem2.sync_item_created_date = creationTime.ToString("MM/dd/yyyy hh:mm:ss.fffffff tt")
                    End If
                Catch ex As Exception
                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try
                ' With bResetTagID the tag comes from the newest queued retry entry for this file
                ' name, if any. The loop walks the 1-based Collection from Count down and leaves
                ' at 0. A match also forces bResetID True, so SetNewItemTagID replaces GUIDs in
                ' the file with that queued value.
                If bResetTagID Then

                    Dim sPrevTagID As String = ""
                    For m As Integer = colResetTagIDWatcher.Count To 0 Step -1
                        If m = 0 Then Exit For
                        Dim oWatcher As WatcherObj = colResetTagIDWatcher.Item(m)
                        If oWatcher.File.Name = oItem2.item_name Then
                            sPrevTagID = oWatcher.Value
                            bResetID = bResetTagID
                            Exit For
                        End If
                    Next
                    SetNewItemTagID(file2, False, oItem2, colResetTagIDWatcher, bResetID, sPrevTagID)
                Else
                    SetNewItemTagID(file2, False, oItem2, colResetTagIDWatcher, bResetID, oItem2.ItemTagID)
                End If

                file2 = Nothing
            Catch ex As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

            End Try

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Function

    ''' <summary>
    ''' Registers files of a folder as links of oitem. boolFromAIFolder picks the item's
    ''' related-items folder, otherwise the item's own folder. Files are taken newest first, and
    ''' invalid names, the item itself, hidden files, excluded extensions and files over gblMaxSize
    ''' are skipped. Up to max_num_link_items links are added, each with a resolved tag. With
    ''' iHistory &lt; 1 and the item's own folder, each file is also copied into the related-items
    ''' subfolder, which is created first.
    ''' </summary>
    Public Shared Sub ScanFolderAddLinksToAI(ByVal oitem As Item, ByVal boolFromAIFolder As Boolean, ByVal colwatcher As Collection, ByRef colResetTagIDWatcher As Collection, Optional ByVal bDontCreateRIFolder As Boolean = False, Optional ByVal iHistory As Integer = 1)

        If oitem.item_path.ToString.Length < 1 Then
            '### desktop can add files not connected to item
            Exit Sub
        End If

        Dim sfolder As String = ""
        ' Items living in the active items folder are not scanned from their own path.
        If boolFromAIFolder = False Then
            If oitem.item_path.ToString = gblCloudActiveItemsFolder Then
                Exit Sub
            End If
        End If
        Dim sCloudItemsFolder As String = ""
        Try
            sCloudItemsFolder = gblCloudRelatedItemsFolder & "\" & oitem.item_name
            If boolFromAIFolder = False Then
                sfolder = oitem.item_path
            Else
                sfolder = sCloudItemsFolder
            End If
            If iHistory < 1 Then
                If IO.Directory.Exists(sCloudItemsFolder) = False Then
                    IO.Directory.CreateDirectory(sCloudItemsFolder)
                End If

            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Try
            If IO.Directory.Exists(sfolder) Then
                Dim x As Integer = 0
                Dim iMaxNum As Integer = gblUser.max_num_link_items
                Dim di As New IO.DirectoryInfo(sfolder)
                ' Sorting newest first means the link limit keeps the most recently written files.
                Dim aryFi As List(Of IO.FileInfo) = (From fi In di.GetFiles() Order By fi.LastWriteTime Descending Select fi).ToList
                For Each fl As IO.FileInfo In aryFi

                    Dim lnk2 As New Item
                    With lnk2
                        .History = iHistory
                        If (CheckFileNameIsValid(fl.Name)) Then
                            If fl.Name = oitem.item_name Then
                                '## dont create the same related item as the one that is being linked.
                                Continue For
                            End If
                            If IsHiddenFile(fl) Then Continue For
                            ' For a shortcut this resolves to the target; when the shell call
                            ' throws, the path comes back unchanged. The extension, and so the
                            ' type and MIME checks, come from the resolved path, while the size
                            ' check uses the file in the folder.
                            .item_path_details = GetLocalPath(fl.FullName)
                            '###basicly only add when filetype is valid.
                            Dim ext As String = IO.Path.GetExtension(.item_path_details)
                            If ext.Length > 0 Then
                                If CheckFileExtension(ext, fl.Name) Then
                                    If fl.Length <= gblMaxSize Then
                                        ' x counts every accepted file before its tag work, so
                                        ' failures further down still use up the limit.
                                        x = x + 1

                                        .item_name = fl.Name
                                        .item_path = fl.DirectoryName
                                        Try
                                            .item_type = ext
                                            .Mime = GetMimeType(ext)
                                            .item_desc = cstLocalFile
                                            .item_author = getowner(fl.FullName)
                                            .item_size = fl.Length
                                            .Sync_Folder = gblCloudActiveItemsFolder
                                            .AIParentFile = oitem.item_name
                                        Catch ex As Exception
                                            ' if error occurred that is okay, silently skip over (do not exit), just move ahead to the next file
                                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                        End Try
                                        Try
                                            .item_created_date = fl.CreationTime.ToString("MM/dd/yyyy hh:mm:ss.fffffff tt")
                                        Catch ex As Exception
                                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                        End Try

                                        Try
                                            .item_modified_date = fl.LastWriteTime.ToString("MM/dd/yyyy hh:mm:ss.fffffff tt")
                                        Catch ex As Exception
                                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                        End Try
                                        Dim sCRC As String = ""
                                        Dim sTagID As String = ""

                                        ' CRC fallback is on here. A value of 1 to 29 characters
                                        ' takes this branch, which includes the 8-character
                                        ' hashes. A 36-character GUID from Guid.ToString goes to
                                        ' the Else branch below.
                                        sTagID = ReadfileTag(fl, sCRC)
                                        If sTagID.Length > 0 And sTagID.Length < 30 Then    '## should be 27+ which is serial+serial+3,but something could wrong
                                            If sTagID = "18100800" Then      'if record is linked from same cloud files item which gets created when erasing cloud file writing.
                                                .CRC = ""
                                            Else
                                                ' CRC becomes the fallback hash when one was
                                                ' produced, otherwise the short tag value itself.
                                                If sCRC.Length = 8 Then
                                                    .CRC = sCRC
                                                Else
                                                    .CRC = sTagID
                                                End If

                                            End If
                                            Try
                                                ' A file already tracked in colwatcher takes its tag
                                                ' from the newest matching watcher entry instead of
                                                ' consulting the server.
                                                If (SearchFileInCollection(fl.Name, colwatcher) = False) Then
                                                    Try

                                                        Dim oTitem As New Item
                                                        With oTitem
                                                            .item_name = lnk2.item_name
                                                            .Device_ID = gblDeviceID
                                                            .CRC = lnk2.CRC
                                                            .item_path = lnk2.item_path
                                                        End With
                                                        ' The probe is matched by name, device, CRC and
                                                        ' path, and the lookup fills matching_bit,
                                                        ' item_path_details and ItemTagID by reference.
                                                        GetItemByNameFromDB(oTitem)
                                                        '### this code fixes something in sync server, so that if file is not there, but item is there with tagid, then dont pass the tagid from item to file
                                                        If oTitem.matching_bit = "3" AndAlso _
                                                            IO.File.Exists(oTitem.item_path_details) Then
                                                            lnk2.CRC = ""      ' so that it doesnt search by CRC
                                                            oTitem.ItemTagID = ""
                                                        End If

                                                        Dim sItemTagID As String = ""
                                                        If (oTitem.ItemTagID Is Nothing) = False Then
                                                            ' A server tag longer than 10 characters is written
                                                            ' back into the file as the reset value. Anything
                                                            ' shorter passes "" with bResetID True, so each GUID
                                                            ' in the file is replaced with a new one.
                                                            If oTitem.ItemTagID.ToString.Length > 10 Then
                                                                sItemTagID = oTitem.ItemTagID
                                                                .ItemTagID = sItemTagID
                                                            End If
                                                            ' The tag is stamped on fl but with oitem, the
                                                            ' parent, as the item, so the database update in
                                                            ' SetPropertyValue concerns the parent when its ID
                                                            ' qualifies.
                                                            .ItemTagID = SetNewItemTagID(fl, False, oitem, colResetTagIDWatcher, True, sItemTagID)
                                                        Else
                                                            .ItemTagID = SetNewItemTagID(fl, False, oitem, colResetTagIDWatcher, True, "")
                                                        End If

                                                    Catch ex As Exception
                                                        WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                                    End Try
                                                Else

                                                    For m As Integer = colwatcher.Count To 0 Step -1
                                                        If m = 0 Then Exit For
                                                        Dim oWatcher As Object = colwatcher.Item(m)
                                                        If fl.Name = oWatcher.File.item_name Then
                                                            .ItemTagID = oWatcher.File.itemtagid
                                                            Exit For
                                                        End If
                                                    Next


                                                End If
                                            Catch ex As Exception
                                                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                            End Try
                                        Else
                                            ' Reached by GUID-length tags, empty values and values
                                            ' of 30 or more characters. Here matching_bit "1" as
                                            ' well as "3" clears the CRC and server tag when the
                                            ' server's detail file exists.
                                            Try
                                                Dim oTitem As New Item
                                                With oTitem
                                                    .item_name = lnk2.item_name
                                                    .Device_ID = gblDeviceID
                                                    .CRC = lnk2.CRC
                                                    .ItemTagID = sTagID
                                                    .item_path = lnk2.item_path
                                                End With
                                                GetItemByNameFromDB(oTitem)
                                                '### this code fixes something in sync server, so that if file is not there, but item is there with tagid, then dont pass the tagid from item to file
                                                If (oTitem.matching_bit = "1" Or _
                                                oTitem.matching_bit = "3") AndAlso _
                                                    IO.File.Exists(oTitem.item_path_details) Then
                                                    lnk2.CRC = ""      ' so that it doesnt search by CRC
                                                    oTitem.ItemTagID = ""
                                                End If

                                                Dim sItemTagID As String = ""
                                                ' When the server gives no tag at all, the file's
                                                ' own tag is kept as read.
                                                If (oTitem.ItemTagID Is Nothing) = False Then
                                                    If oTitem.ItemTagID.ToString.Length > 10 Then
                                                        sItemTagID = oTitem.ItemTagID
                                                        .ItemTagID = sItemTagID
                                                    End If
                                                    .ItemTagID = SetNewItemTagID(fl, False, oitem, colResetTagIDWatcher, True, sItemTagID)
                                                Else
                                                    .ItemTagID = sTagID
                                                End If

                                            Catch ex As Exception
                                                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                                            End Try


                                        End If

                                        .Device_ID = gblDeviceID
                                        .storage_name = gblUser.cloudprovider

                                        ' The copy into the per-item related folder passes iMaxNum
                                        ' as the cap, so that folder is trimmed with the same
                                        ' limit as the link count.
                                        If boolFromAIFolder = False Then
                                            If iHistory < 1 Then
                                                AddToSyncFolder(iMaxNum, lnk2, colwatcher, colResetTagIDWatcher, False, False, False, sCloudItemsFolder, False)
                                            End If
                                        End If

                                        AddLinktoDb(lnk2, oitem)
                                        ' Example: with iMaxNum 3 the loop leaves after the third
                                        ' accepted link. With iMaxNum 0 the first accepted file is
                                        ' still linked, since 0 < 1 exits only after it.
                                        If (iMaxNum = x) Or (iMaxNum < x) Then
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End With
                Next
            End If

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub
    ''' <summary>
    ''' Attaches oLinkitem under oitem.item_ID on the server; False on exception.
    ''' </summary>
    Public Shared Function AddLinktoDb(ByVal oLinkitem As Item, ByVal oitem As Item) As Boolean
        Try
            Return ItemFunctions.AddLinkItem(gblUser.email, gblUser.password, oitem.item_ID, oLinkitem)
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Late-bound match on File.item_name, the same shape as in DeleteTillBelowMax; compared
    ''' case-sensitively.
    ''' </summary>
    Public Shared Function SearchFileInCollection(ByVal sFileName As String, ByVal colwatcher As Collection) As Boolean
        Try
            For Each oWatcher In colwatcher
                If oWatcher.File.item_name = sFileName Then
                    Return True
                End If
            Next
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Uses WScript.Shell's shortcut object to read a .lnk target. On any exception the original
    ''' path is returned, so non-shortcut files keep their own path.
    ''' </summary>
    Public Shared Function GetLocalPath(ByVal sLink As String) As String
        Try
            Dim objShell As IWshRuntimeLibrary.WshShell = DirectCast(CreateObject("WScript.Shell"), IWshRuntimeLibrary.WshShell)
            Dim objLink As IWshRuntimeLibrary.WshShortcut = DirectCast(objShell.CreateShortcut(sLink), IWshRuntimeLibrary.WshShortcut)

            Dim sPath As String = ""
            sPath = objLink.TargetPath
            objShell = Nothing
            objLink = Nothing
            Return sPath
        Catch ex As Exception
            Return sLink
        End Try

    End Function

    ''' <summary>
    ''' Checks only the first two characters, case-sensitively. Names shorter than two characters
    ''' make Substring throw, which is logged and treated as valid; "a" is valid.
    ''' </summary>
    Public Shared Function CheckFileNameIsValid(ByVal sName As String) As Boolean
        Dim sfileName As String = ""
        Try
            '### filet starting with "~$"  or ".~" or working files  "~("      are invalid files

            sfileName = sName.Substring(0, 2)
            Select Case sfileName
                Case "~$"
                    Return False
                Case ".~"
                    Return False
                Case "~("
                    Return False
                Case ".d"  '## dropbox deleted item
                    Return False
            End Select
            Return True
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return True
        End Try

    End Function


    ''' <summary>
    ''' Returns the owner account name after the last backslash; "DOMAIN\name" gives "name". With no
    ''' backslash LastIndexOf is -1, so the whole name is returned. Errors give "".
    ''' </summary>
    Public Shared Function getowner(ByVal sFilePath As String) As String
        Try
            Dim fiTarget As IO.FileInfo = New IO.FileInfo(sFilePath)
            Dim fileAcl As FileSecurity = fiTarget.GetAccessControl()
            Dim ownerAccount = DirectCast(fileAcl.GetOwner(GetType(System.Security.Principal.NTAccount)), System.Security.Principal.NTAccount)
            fiTarget = Nothing
            fileAcl = Nothing
            Dim index As Integer = 0
            index = (ownerAccount.ToString.LastIndexOf("\"))
            Return ownerAccount.ToString.Substring(index + 1)
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Errors reading attributes count as not hidden, so such a file stays in the scan.
    ''' </summary>
    Public Shared Function IsHiddenFile(ByVal sFile As IO.FileInfo) As Boolean
        Try
            If (sFile.Attributes And IO.FileAttributes.Hidden) <> 0 Then
                Return True
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return False
    End Function

    ''' <summary>
    ''' ext includes the dot and is compared without case against gblExtensions. A match means
    ''' excluded (False). Extensions over 8 characters are rejected, so ".markdown" (9) is excluded.
    ''' Errors also give False, so the file is not linked.
    ''' </summary>
    Public Shared Function CheckFileExtension(ByVal ext As String, ByVal sFile As String) As Boolean
        Try
            ext = ext.ToUpper
            If ext.Length > 8 Then Return False
            ' If the load fails and k is still Nothing, the For Each throws and the Catch returns
            ' False.
            If gblExtensions.k Is Nothing Then
                GetExtensionFromDB()
            End If
            Dim sExtDB As String = ""
            For Each x As Extension In gblExtensions.k

                sExtDB = x.Ext.ToString.ToUpper
                If sExtDB = ext Then
                    Return False '### do not add if match
                End If
            Next
            Return True

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False    'if there is no valid file then do not add to the database.
        End Try

    End Function
    ''' <summary>
    ''' Reads "Content Type" from HKEY_CLASSES_ROOT\&lt;ext&gt;. Returns "application/unknown" when
    ''' the key or value is absent, and "" on an exception.
    ''' </summary>
    Public Shared Function GetMimeType(ByVal Ext As String)
        Try
            Dim mimeType As String = "application/unknown"
            Using regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(Ext)
                If regKey IsNot Nothing AndAlso regKey.GetValue("Content Type") IsNot Nothing Then
                    mimeType = regKey.GetValue("Content Type").ToString()

                End If
            End Using
            Return mimeType
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Moves a related-items folder from the old file name to the new one. Any folder already under
    ''' the new name is deleted first, since RenameDirectory throws when the target exists.
    ''' </summary>
    Public Shared Sub RenameRIFolder(ByVal sOldFileName As String, ByVal sNewFileName As String)
        Try
            Dim sOldItemName As String = ""
            Dim fl2 As New IO.FileInfo(sOldFileName)
            Dim fl3 As New IO.FileInfo(sNewFileName)
            If IO.Directory.Exists(gblCloudRelatedItemsFolder & "\" & fl3.Name) Then

                '####delete the folder
                IO.Directory.Delete(gblCloudRelatedItemsFolder & "\" & fl3.Name, True)

            End If

            sOldItemName = gblCloudRelatedItemsFolder & "\" & fl2.Name

            If IO.Directory.Exists(sOldItemName) Then
                FileIO.FileSystem.RenameDirectory(sOldItemName, fl3.Name)
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Sub

#End Region

#Region "FileTag"

    ''' <summary>
    ''' Ensures the file carries a GUID tag and returns the ID the caller should store: sResetTagID
    ''' when given, else a fresh GUID. Non-GUID pieces of the current value are kept. GUID pieces
    ''' are replaced when bResetID is set, and a GUID is appended when none exists. Example: "x;y"
    ''' with no reset gives "x;y;&lt;new guid&gt;". If sResetTagID is already present the file is
    ''' left untouched. bSetTagIDResult reports the outcome of the last write.
    ''' </summary>
    Public Shared Function SetNewItemTagID(ByVal ofile As IO.FileInfo, ByRef bSetTagIDResult As Boolean, ByVal oItem As Item, ByRef colResetTagIDWatcher As Collection, Optional ByVal bResetID As Boolean = False, Optional ByVal sResetTagID As String = "") As String
        Dim sCurrentTagIDInFile As String = ""
        Dim sTagIDToSearch As String = ""
        Dim sNewTagID As String = ""
        Dim sGuidTagID As String = String.Empty
        Dim bIsPresent As Boolean = False
        Try
            ' False goes to the ByRef sCRC slot, and GetCRCValue keeps its default True, so a file
            ' without a tag yields its CRC hash here, which then counts as a non-GUID piece.
            sCurrentTagIDInFile = ReadfileTag(ofile, False)
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Try

            sGuidTagID = Guid.NewGuid().ToString

            If sResetTagID.Length > 0 Then
                sTagIDToSearch = sResetTagID
            Else
                sTagIDToSearch = sGuidTagID
            End If
            Try
                If sCurrentTagIDInFile.Length > 0 Then
                    Dim SplitedTag As New ArrayList()
                    SplitedTag.AddRange(sCurrentTagIDInFile.Split(CChar(";")))
                    Dim sValue As String = ""
                    Dim sGoodValue As String = ""
                    Dim bIsGuidPresent As Boolean = False
                    For Each sValue In SplitedTag
                        Dim sIndTagID As String = ""
                        sIndTagID = sValue
                        Try
                            Dim g As New Guid(sValue)
                            bIsGuidPresent = True
                            ' The compare trims the piece but not sResetTagID. With an empty
                            ' sResetTagID it never matches, since a GUID-parsed piece is never
                            ' empty.
                            If sValue.Trim = sResetTagID Then  '### if it is not present then it returns empty as resettTagID. we should not overwrite in DB with empty string,bcoz item will also have resetTagID
                                bIsPresent = True
                            End If
                            ' When bResetID is set with no reset value, each GUID piece gets its
                            ' own new GUID, and sTagIDToSearch ends as the last one generated.
                            If bResetID Then
                                If sResetTagID.Length > 0 Then
                                    sTagIDToSearch = sResetTagID
                                    sIndTagID = sTagIDToSearch

                                Else
                                    sIndTagID = Guid.NewGuid().ToString
                                    sTagIDToSearch = sIndTagID

                                End If
                            End If

                        Catch ex As Exception

                        End Try
                        If sGoodValue.Length < 1 Then
                            sGoodValue = sIndTagID.Trim
                        Else
                            sGoodValue = sGoodValue & ";" & sIndTagID.Trim
                        End If

                    Next

                    ' Both reset modes build the same result: keep the rebuilt list when it had a
                    ' GUID, else append sTagIDToSearch.
                    If bResetID = False Then
                        If bIsGuidPresent Then
                            sNewTagID = sGoodValue
                        Else
                            sNewTagID = sGoodValue & ";" & sTagIDToSearch
                        End If
                    Else
                        If bIsGuidPresent Then
                            sNewTagID = sGoodValue
                        Else
                            sNewTagID = sGoodValue & ";" & sTagIDToSearch
                        End If
                    End If
                Else
                    sNewTagID = sTagIDToSearch
                End If
            Catch ex As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try


            If bIsPresent = False Then


                ' The property is first set to empty and then to the new value. The empty write is
                ' never queued for retry because SetPropertyValue queues only non-empty values.
                Try
                    Dim oFFile As New IO.FileInfo(ofile.FullName)
                    Dim prop As Microsoft.WindowsAPICodePack.Shell.PropertySystem.IShellProperty = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(oFFile.FullName).Properties.GetProperty(cstSystemKeyword)
                    bSetTagIDResult = SetPropertyValue(String.Empty, prop, oFFile, sTagIDToSearch, oItem, colResetTagIDWatcher)
                    prop = Nothing
                    oFFile = Nothing
                Catch ex As Exception
                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try
                Dim oFile2 As New IO.FileInfo(ofile.FullName)
                Try
                    Dim prop As Microsoft.WindowsAPICodePack.Shell.PropertySystem.IShellProperty = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(oFile2.FullName).Properties.GetProperty(cstSystemKeyword)
                    bSetTagIDResult = SetPropertyValue(sNewTagID, prop, oFile2, sTagIDToSearch, oItem, colResetTagIDWatcher)
                    prop = Nothing
                Catch ex As Exception
                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try

                ' On failure a read-only file is made writable for one more try, then set to
                ' ReadOnly alone, which drops any other attribute flags.
                If bSetTagIDResult = False Then
                    If ofile.IsReadOnly Then
                        Dim attributes As IO.FileAttributes = IO.File.GetAttributes(oFile2.FullName)
                        IO.File.SetAttributes(oFile2.FullName, attributes Xor IO.FileAttributes.ReadOnly)
                        Dim oFile3 As New IO.FileInfo(ofile.FullName)
                        Dim prop As Microsoft.WindowsAPICodePack.Shell.PropertySystem.IShellProperty = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(oFile3.FullName).Properties.GetProperty(cstSystemKeyword)
                        bSetTagIDResult = SetPropertyValue(sNewTagID, prop, oFile3, sTagIDToSearch, oItem, colResetTagIDWatcher)
                        IO.File.SetAttributes(oFile3.FullName, IO.FileAttributes.ReadOnly)
                        attributes = 0
                        prop = Nothing
                        oFile3 = Nothing
                    End If
                End If

                oFile2 = Nothing
            Else
                bSetTagIDResult = True
            End If

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Return sTagIDToSearch    ' return current guid ID
    End Function
    ''' <summary>
    ''' Any exception from the existence check counts as absent, which also ends DeleteTempFile's
    ''' repeat loop.
    ''' </summary>
    Public Shared Function CheckFileExists(ByVal path As String) As Boolean
        Try
            If IO.File.Exists(path) = True Then
                Return True
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Server update with the user's credentials; an exception gives False and is not logged.
    ''' </summary>
    Public Shared Function UpdateItemInDB(ByVal item As Item) As Boolean
        Try

            Return ItemFunctions.UpdateItem(gblUser.email, gblUser.password, item)
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Writes value to the shell property as a ";"-split array with empty parts removed, or as one
    ''' string, depending on the property's type. It then stamps the item's modified date and
    ''' updates it on the server when item_ID is longer than 35 characters; a 36-character GUID
    ''' qualifies, the 0 from GetDeleteCollection does not. A failed write of a non-empty value is
    ''' queued once per file name for a later retry.
    ''' </summary>
    Public Shared Function SetPropertyValue(ByVal value As String, ByVal prop As Microsoft.WindowsAPICodePack.Shell.PropertySystem.IShellProperty, ByVal oFile As IO.FileInfo, ByVal sNewTagID As String, ByVal oItem As Item, ByRef colResetTagIDWatcher As Collection) As Boolean
        Try

            If prop.ValueType Is GetType(String()) Then

                Dim aryValues() As String = value.Split(New Char() {CChar(";")}, StringSplitOptions.RemoveEmptyEntries)
                TryCast(prop, Microsoft.WindowsAPICodePack.Shell.PropertySystem.ShellProperty(Of String())).Value = aryValues

            End If
            If prop.ValueType Is GetType(String) Then

                TryCast(prop, Microsoft.WindowsAPICodePack.Shell.PropertySystem.ShellProperty(Of String)).Value = value

            End If
            SetPropertyValue = True
            Try
                oItem.item_modified_date = oFile.LastWriteTime.ToString("MM/dd/yyyy hh:mm:ss.fffffff tt")
            Catch ex As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try

            Try
                If oItem.item_ID IsNot Nothing AndAlso oItem.item_ID.ToString.Length > 35 Then
                    UpdateItemInDB(oItem)
                End If
            Catch ex As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try
        Catch ex As Exception
            If gblDontWatch Then Return False
            If value.Length > 0 Then
                If SearchFileInResetCollection(oFile, colResetTagIDWatcher) = False Then


                    Dim oWatcher As New WatcherObj
                    oWatcher.File = oFile
                    oWatcher.Value = sNewTagID
                    oWatcher.Prop = prop
                    oWatcher.Item = oItem
                    ' The collection is ByRef, so one created here is seen by the caller and by
                    ' CopyToSyncFolder's later retry lookup.
                    If (colResetTagIDWatcher Is Nothing) Then
                        colResetTagIDWatcher = New Collection
                    End If
                    colResetTagIDWatcher.Add(oWatcher)
                End If
            End If


            Return False
        End Try


    End Function

    ''' <summary>
    ''' Matches on file name only, not full path, so same-named files in different folders share one
    ''' retry entry. A Nothing collection jumps past the loop and returns False.
    ''' </summary>
    Public Shared Function SearchFileInResetCollection(ByVal oFile As IO.FileInfo, ByVal colResetTagIDWatcher As Collection) As Boolean
        Try
            If (colResetTagIDWatcher Is Nothing) Then Exit Try
            For Each oWatcher As WatcherObj In colResetTagIDWatcher
                If oWatcher.File.Name = oFile.Name Then
                    Return True
                End If
            Next
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Return False
    End Function
#End Region

End Class
