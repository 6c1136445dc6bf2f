' Reconciles the cloud database with the active-items and related-items folders on disk, and
' refreshes or drops a single watched item. ProcessOrphanedDB drives the cleanup in a fixed order:
' ProcessOrphanedRIFolders first deletes related-item folders that have no active file of the same
' name, then each active item from the database either has its parent link cleared or is deleted
' along with its related-item folder, and last ProcessOrphanedHistoryItems flags records whose
' files are gone. A related-item folder is tied to an active file only by sharing its file name.
' TimerStopWatcher and StopMonitoringFile work on the shared watcher collections colWatcher and
' colResetTagIDWatcher. Failures are caught and logged through WriteLog.
Imports System
Imports System.IO
Imports System.IO.Directory
Imports System.IO.Path
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.Reflection
Imports System.Runtime.InteropServices


Imports FileSync
Imports FileSync.Exceptions
Imports FileSync.Constants
Imports System.IO.File

Partial Module Initialize

    ''' <summary>
    ''' Runs three passes in order: related-item folders, then active items, then history records.
    ''' If there are no active items, Exit Try skips the rest of the active items pass.
    ''' </summary>
    Public Sub ProcessOrphanedDB()

    'Delete Orphaned RI Folders
        ProcessOrphanedRIFolders()

        ' Starts as Nothing and is passed to IsMaxFileUploadExceeded; if it is still Nothing when
        ' the loop runs, hasItem stays False for every item, so each one takes the delete path
        ' below.
        Dim lstAIFiles As FileInfo() = Nothing

    'Get All AI Items (max allowed by plan)
    Try

        Dim res As New GetAllActiveItemsResult
        GetAllActiveItems(res, True)

        If res.GetAllActiveItemsResult.Count < 1 Then Exit Try

        'Check if Maximum File upload size is exceeded
        FileSync.ProcessItems.IsMaxFileUploadExceeded(lstAIFiles, gblCloudActiveItemsFolder, gblUser.max_numrecentitems, False)

        For Each oItem As Item In res.GetAllActiveItemsResult
            ' A Try for each item, so one failing item is logged and the loop moves on to the
            ' next.
            Try

                    'If AI File exists in AI Folder
                    Dim hasItem As Boolean = False
                If lstAIFiles IsNot Nothing Then
                    For Each oFile As FileInfo In lstAIFiles
                        Try

                            ' An item counts as present only when its item_name equals a listed
                            ' file name.
                            If oItem.item_name = oFile.Name Then
                                hasItem = True
                                Exit For
                            End If
                        Catch ex As Exception
                            ' Log lines carry the time, the message and the last eight characters
                            ' of the stack trace.
                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                        End Try
                    Next
                End If

                'AI File exists in Folder and still has a parent file set.  Update database.
                If hasItem Then
                    ' The file is checked again on disk, and only items still pointing at a parent
                    ' are written back, with the parent cleared and History reset to 0.
                    If File.Exists(gblCloudActiveItemsFolder & "\" & oItem.item_name) AndAlso oItem.AIParentFile.ToString.Length > 0 Then
                        oItem.AIParentFile = ""
                        oItem.History = 0
                        FileSync.ItemFunctions.UpdateHistory(gblUser.email, gblUser.password, oItem)
                        FileSync.ItemFunctions.UpdateAIParentFile(gblUser.email, gblUser.password, oItem)
                    End If
                End If

                'If AI File does not exists in AI Folder, remove it and delete its RI folder

                If Not hasItem Then
                    ' Built for the path where the file would be, even though no listed file
                    ' matched.
                    Dim finfo As System.IO.FileInfo = New System.IO.FileInfo(gblCloudActiveItemsFolder & "\" & oItem.item_name)

                    ' Points item_path_details at the active-items folder location before the item
                    ' goes to DeleteItemFromAI.
                    oItem.item_path_details = gblCloudActiveItemsFolder & "\" & oItem.item_name
                    FileSync.ProcessItems.DeleteItemFromAI(oItem, finfo, 0, False)
                    Try

                        Dim RIParentRootFolderPath As String = "'"
                        ' The related-item folder carries the active file's name, so an item
                        ' "Plan.xlsx" maps to gblCloudRelatedItemsFolder\Plan.xlsx. A failure here
                        ' is logged after the item deletion has already run.
                        RIParentRootFolderPath = gblCloudRelatedItemsFolder & "\" & oItem.item_name
                        FileSync.ProcessItems.DeleteRIFromFolder(RIParentRootFolderPath)

                    Catch ex As Exception
                            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                    End Try

                End If

            Catch ex As Exception
                    WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                End Try
            Next
        Catch ex As Exception
                WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        ' Called outside the Try, so the history pass runs even when there are no active items or
        ' the active pass fails.
        ProcessOrphanedHistoryItems()

    End Sub


    ''' <summary>
    ''' Sets History to 1 on each record still at 0 whose file no longer exists. A record with no
    ''' parent is looked for in the active-items folder, and one with a parent is looked for inside
    ''' the related-item folder named after that parent. One Try wraps the whole loop, so an
    ''' exception stops the remaining records.
    ''' </summary>
    Private Sub ProcessOrphanedHistoryItems()
        Dim res As New GetAllHistoryItemsResult
        Try
            GetAllHistoryItems(res, 0)

            For Each hItem As Item In res.GetAllHistoryItemsResult

                If hItem.History = 0 Then
                    If hItem.AIParentFile.ToString.Length < 1 Then

                        If Not File.Exists(gblCloudActiveItemsFolder & "\" & hItem.item_name) Then
                            hItem.History = 1
                            FileSync.ItemFunctions.UpdateHistory(gblUser.email, gblUser.password, hItem)
                        End If
                    Else
                        ' With AIParentFile "Report.docx" and item_name "notes.txt", the path
                        ' checked is gblCloudRelatedItemsFolder\Report.docx\notes.txt.
                        If Not File.Exists(gblCloudRelatedItemsFolder & "\" & hItem.AIParentFile & "\" & hItem.item_name) Then
                            hItem.History = 1
                            FileSync.ItemFunctions.UpdateHistory(gblUser.email, gblUser.password, hItem)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Sub

    ''' <summary>
    ''' Deletes each subfolder of the related-items folder whose name matches no file in the
    ''' active-items folder. This works only from disk and never queries the database. A missing
    ''' folder makes GetFiles or GetDirectories throw, which is logged, and then no folder is
    ''' processed.
    ''' </summary>
    Private Sub ProcessOrphanedRIFolders()

        Dim dirListAI As FileInfo() = Nothing
        Dim dirListRI As DirectoryInfo() = Nothing

        'Get List of Cloud Items AI files 
        Try

            Dim di As New IO.DirectoryInfo(gblCloudActiveItemsFolder)
            dirListAI = di.GetFiles()
            Dim di2 As New IO.DirectoryInfo(gblCloudRelatedItemsFolder)
            ' Only subdirectories are listed, so loose files at the top of the related-items
            ' folder are never considered.
            dirListRI = di2.GetDirectories()

            'Loop through RI folders, check if "master" AI file exists, if not delete RI folder
            For Each fiRI As DirectoryInfo In dirListRI
                Dim hasMatch As Boolean = False
                Dim int As Integer = 0

                For Each foFile As FileInfo In dirListAI
                    Try

                        ' A folder "Plan.xlsx" is kept while a file "Plan.xlsx" exists in the
                        ' active-items folder.
                        If fiRI.Name = foFile.Name Then
                            hasMatch = True
                            Exit For
                        End If
                    Catch ex As Exception
                        WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                    End Try
                Next

                If Not hasMatch Then
                    'Delete RI folders that do not have counterpart in AI folder

                    Dim RIParentRootFolderPath As String = ""
                    RIParentRootFolderPath = gblCloudRelatedItemsFolder & "\" & fiRI.Name

                    FileSync.ProcessItems.DeleteRIFromFolder(RIParentRootFolderPath)
                End If
            Next

        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes an item after its watcher is removed. It re-tags the item and re-adds it to sync,
    ''' rescans "Local File" items, records the modified time and size, then saves the item with
    ''' this device's ID. Each stage has its own Try, so a failure is logged and the later stages
    ''' still run.
    ''' </summary>
    Private Sub TimerStopWatcher(ByVal oitem As Item)

        Try
            DeleteWatcher(oitem)
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Dim tag As String = ""
        Try
            ' Re-tagging runs only when the first cloud setting's id is longer than 10 characters.
            ' An empty settings list throws, and that is logged, which skips this stage.
            If gblCloudSettingList.GetUserCloudSettingsResult(0).user_cloudsetting_id.ToString.Length > 10 Then

                Dim finfo As New IO.FileInfo(oitem.item_path_details)
                FileSync.ProcessItems.SetNewItemTagID(finfo, False, oitem, colResetTagIDWatcher, False, oitem.ItemTagID)

                tag = FileSync.ProcessItems.ReadfileTag(finfo, True, True)
                ' The tag is kept as the CRC only when it has 1 to 29 characters.
                If tag.Length > 0 And tag.Length < 30 Then oitem.CRC = tag
                FileSync.ProcessItems.AddToSyncFolder(gblUser.max_numrecentitems, oitem, colWatcher, colResetTagIDWatcher, True, False, False, "", False)
                finfo = Nothing
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Try
            'This part is for system / drive items like My Computer or Downloads or Media folders
            If oitem.item_desc = "Local File" Then
                FileSync.ProcessItems.ScanFolderAddLinksToAI(oitem, False, colWatcher, colResetTagIDWatcher, True, 1)
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Try
            'Update DB to new location
            If oitem.OpenedFilePath <> oitem.item_path_details Then

                Dim finfo As New IO.FileInfo(oitem.OpenedFilePath)
                Dim rDate As DateTime = finfo.LastWriteTime
                ' Stored as month/day/year with a 12-hour clock, seven fractional-second digits
                ' and an AM/PM designator.
                oitem.item_modified_date = rDate.ToString("MM/dd/yyyy hh:mm:ss.fffffff tt")
                If finfo.Length > gblMaxSize Then
                    ' Exit Sub skips AddItemToDB, so a file larger than gblMaxSize is not saved,
                    ' even though its new modified date is already set on the object.
                    Exit Sub
                Else
                    oitem.item_size = finfo.Length
                    finfo = Nothing
                End If
            Else
                Dim finfo As New IO.FileInfo(oitem.item_path_details)
                Dim rDate As DateTime = finfo.LastWriteTime
                oitem.item_modified_date = rDate.ToString("MM/dd/yyyy hh:mm:ss.fffffff tt")
                If finfo.Length > gblMaxSize Then
                    Exit Sub
                Else
                    oitem.item_size = finfo.Length
                    finfo = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Try
            'Update Local Cloud DB Date Modified
            oitem.Device_ID = gblDeviceID
            ' Still runs if reading the file failed above, saving whatever date and size the item
            ' already held.
            AddItemToDB(oitem)
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Sub


    ''' <summary>
    ''' Removes the watcher entry whose file name matches oFile, scanning from the last index down.
    ''' </summary>
    Private Sub StopMonitoringFile(ByVal oFile As Item)
        Try

            'Remove from Collection
            For i = colWatcher.Count To 0 Step -1
                ' Indexes run from Count down to 1; with Count 3 the loop reads 3, 2 and 1, and
                ' stops when i reaches 0 without reading it.
                If i = 0 Then Exit For
                Dim collItem = colWatcher(i)
                If collItem.File.item_name = oFile.item_name Then
                    ' DeleteWatcher is given the item passed in, not the collection entry.
                    DeleteWatcher(oFile)
                    colWatcher.Remove(i)
                    ' Only the first match found from the end is removed.
                    Exit For
                End If
            Next
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

    End Sub


End Module
