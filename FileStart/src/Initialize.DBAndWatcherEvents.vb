' Wraps the FileSync service calls this module needs and routes file-system watcher events into
' processing. Most service wrappers pass the shared gblUser email and password, so gblUser has to
' be filled first, by GetUser or ProcessItems.InitializeUser. The Boolean wrappers log any
' exception with the last eight characters of its stack trace and return False. Each watcher
' handler either processes its event at once or, in production mode, hands it to SearchQueue.
' SearchQueue drops invalid files, names found in colWatcher and paths already waiting in FSWQueue
' before it enqueues a QueueObj. Outlook attachment events are first compared by content against
' earlier ones in colOutlookAttach.
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Threading
Imports Microsoft.Win32
Imports GalneBex

Partial Module Initialize

#Region "Private functions"

#Region "DB"

    ''' <summary>
    ''' Runs the name-based service lookup with the item's name emptied, so the name does not take
    ''' part in the match, and returns matches through coll.
    ''' </summary>
    Private Function GetAllItemsByCRCFromDB(ByVal oitem As FileSync.Item, ByRef coll As Object) As Boolean
        Try
            Dim bRet As Boolean
            ' The item's name is blanked only for the duration of the lookup and put back
            ' afterwards, even when the lookup throws, so the caller sees its item unchanged.
            Dim sItemName As String = oitem.item_name
            oitem.item_name = ""
            Try
                bRet = FileSync.ItemFunctions.GetAllItemsByName(gblUser.email, gblUser.password, oitem, coll)
            Finally
                oitem.item_name = sItemName
            End Try
            Return bRet
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        ' In a Boolean function Return Nothing yields False, so a thrown lookup reads to the
        ' caller as a failed one.
        Return Nothing
    End Function
    ''' <summary>
    ''' Passes the shared gblDeviceID and HistoryValue through unchanged, and the result set arrives
    ''' in coll.
    ''' </summary>
    Private Function GetAllHistoryItems(ByRef coll As Object, ByVal HistoryValue As Integer) As Boolean
        Try
            Return FileSync.ItemFunctions.GetAllHistoryItems(gblUser.email, gblUser.password, gblDeviceID, HistoryValue, coll)
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return Nothing
    End Function
    Private Function GetAllActiveItems(ByRef coll As Object, Optional ByVal bUseDeviceID As Boolean = False) As Boolean
        Try
            ' Sends the literal string "null" in the position where the history and link lookups
            ' send gblDeviceID.
            Return FileSync.ItemFunctions.GetAllActiveItems(gblUser.email, gblUser.password, "null", coll)
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Lists the link items that belong to the active item whose ID is sActiveItemID, scoped to
    ''' this device.
    ''' </summary>
    Private Function GetAllLinkItems(ByVal sActiveItemID As String, ByRef coll As Object) As Boolean
        Try
            Return FileSync.ItemFunctions.GetAllLinkItems(gblUser.email, gblUser.password, gblDeviceID, sActiveItemID, coll)
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return Nothing
    End Function
    Private Function AddItemToDB(ByVal item As FileSync.Item) As Boolean
        Try
            Dim bRet As Boolean
            ' Stamps the item with the user's current cloud provider, which GetUserCloudSettings
            ' copies from the first cloud setting, before it is recorded.
            item.storage_name = gblUser.cloudprovider
            bRet = FileSync.ItemFunctions.AddRecentItem(gblUser.email, gblUser.password, item)

            ' The user's recent-item limit is only ever raised here: an item reporting 25 against
            ' a stored 10 replaces it, while 5 leaves it as it is.
            Dim MaxRecentItems As Integer
            If Not item.MaxRecentItems Is Nothing Then
                MaxRecentItems = item.MaxRecentItems
                If MaxRecentItems > gblUser.max_numrecentitems Then
                    gblUser.max_numrecentitems = MaxRecentItems.ToString
                End If
            End If
            Return bRet
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Fetches this device's failed-sync data into col, retrying once on a name-resolution or
    ''' connection error before switching to the hourly availability check.
    ''' </summary>
    Private Function GetOrigFailSyncFromDB(ByVal deviceid As String, ByRef col As FileSync.GetOrigFailSyncResult) As Boolean
        Try
            Dim bRet As Boolean
            Dim errmsg As String = ""
            bRet = FileSync.ItemFunctions.GetOrigFailSync(gblUser.email, gblUser.password, deviceid, col, errmsg)

            ' IndexOf returning 0 means errmsg begins with the text, so only messages that start
            ' with either phrase trigger the single retry.
            If errmsg.IndexOf("The remote name could not be resolved") = 0 _
            Or errmsg.IndexOf("Unable to connect to the remote server") = 0 Then
                bRet = FileSync.ItemFunctions.GetOrigFailSync(gblUser.email, gblUser.password, deviceid, col, errmsg)
                If errmsg.IndexOf("The remote name could not be resolved") = 0 _
                Or errmsg.IndexOf("Unable to connect to the remote server") = 0 Then
                    ' When the timer is already running, nothing more happens and the failed
                    ' result is returned.
                    If Not CheckServiceAvail.Enabled Then
                        CheckServiceAvail.Interval = 3600000 '60 mins
                        CheckServiceAvail.Start()
                        Application.DoEvents()
                        ' Application.Run starts a message loop on the calling thread and does not
                        ' return until that loop ends, so the caller is held here while the timer
                        ' keeps firing.
                        Application.Run()
                    End If
                End If
            End If
            Return bRet
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends the item to the service to update its failed-sync flag.
    ''' </summary>
    Private Function UpdateFailedSyncBitInDB(ByVal item As FileSync.Item) As Boolean
        Try
            Return FileSync.ItemFunctions.UpdateFailSyncBit(gblUser.email, gblUser.password, item)
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sends the item to the service to update its tag ID.
    ''' </summary>
    Private Function UpdateItemTagIDInDB(ByVal item As FileSync.Item) As Boolean
        Try
            Return FileSync.ItemFunctions.UpdateItemTagIDInDB(gblUser.email, gblUser.password, item)
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return False
    End Function

    ''' <summary>
    ''' No Try block here, so any service exception reaches the caller.
    ''' </summary>
    Private Sub UpdateUserCloudSetting(ByVal cloudsetting As FileSync.CloudSettingRequest)
        FileSync.UserFunctions.UpdateUserCloudSetting(gblUser.email, gblUser.password, cloudsetting)
    End Sub
    ''' <summary>
    ''' Fills the shared Common.gblUserBillingList. Like UpdateUserCloudSetting, it lets exceptions
    ''' propagate.
    ''' </summary>
    Private Sub GetUserBillingSettings(ByVal email As String, ByVal pwd As String)
        FileSync.UserFunctions.GetUserBillingSettings(email, pwd, Common.gblUserBillingList)
    End Sub

    Private Function GetUserCloudSettings(ByVal email As String, ByVal pwd As String) As Boolean
        Try
            Dim bRtn As Boolean = False
            ' Fills the shared Common.gblCloudSettingList from the given credentials rather than
            ' from gblUser.
            bRtn = FileSync.UserFunctions.GetUserCloudSettings(email, _
                                                           pwd, Common.gblCloudSettingList)
            ' The first returned setting decides the provider. With no settings,
            ' gblUser.cloudprovider keeps its previous value.
            If gblCloudSettingList.GetUserCloudSettingsResult.Count > 0 Then
                gblUser.cloudprovider = gblCloudSettingList.GetUserCloudSettingsResult(0).Provider_Name
            End If

            Return bRtn
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the user record into gblUser, which the other wrappers read for credentials. A
    ''' service-side failure message comes back in sErrorMsg.
    ''' </summary>
    Private Function GetUser(ByVal email As String, ByVal pwd As String, ByRef sErrorMsg As String) As Boolean
        Try
            ' Step #2: Get the User class
            Return FileSync.UserFunctions.InitializeUser(email, pwd, gblUser, sErrorMsg)
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the current Windows account name, or an empty string if reading it throws.
    ''' </summary>
    Private Function GetProfile() As String
        Try
            Return Environment.UserName
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return ""
    End Function
    Private Function GetEmail(ByVal sProfile As String) As String
        Try
            Dim sBytes As String = "", sBytes2 As String = ""
            sBytes = ""
            sBytes2 = ""
            ' Reads value E1 under pubRegKey plus the profile name. A missing key or value returns
            ' Nothing, which leaves sBytes2 empty.
            sBytes = CType(My.Computer.Registry.GetValue(pubRegKey & sProfile, "E1", Nothing), String)
            If Not (My.Computer.Registry.GetValue(pubRegKey & sProfile, "E1", Nothing)) Is Nothing Then
                sBytes2 = sBytes
            End If
            ' Decoding is skipped for an empty value, so a missing entry yields an empty string.
            If sBytes2.Length > 0 Then
                sBytes2 = base64Decode(sBytes2)
            End If
            Return sBytes2
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return ""
    End Function
    Private Function GetPwd(ByVal sprofile As String) As String
        Try
            Dim sBytes As String = "", sBytes2 As String = ""
            sBytes = ""
            sBytes2 = ""
            ' Same registry lookup as GetEmail, but for value P1.
            sBytes = CType(My.Computer.Registry.GetValue(pubRegKey & sprofile, "P1", Nothing), String)
            If Not (My.Computer.Registry.GetValue(pubRegKey & sprofile, "P1", Nothing)) Is Nothing Then
                sBytes2 = sBytes
            End If

            ' Unlike GetEmail, the value is passed to base64Decode even when empty.
            sBytes2 = base64Decode(sBytes2)
            Return sBytes2

        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return ""
    End Function

#End Region


#Region "FileLizeERMNavigation"

#Region "Sync folder"
    ''' <summary>
    ''' Watcher errors on the sync folder are only logged. The watcher itself is left untouched.
    ''' </summary>
    Private Sub OnErrorSyncFolder(ByVal source As Object, ByVal e As ErrorEventArgs) Handles watcherCloud.Error
        WriteLog("Watcher-OnErrorSync: " & Date.Now.ToString & " " & e.ToString)
    End Sub
    ''' <summary>
    ''' Created and Changed events in the sync folder share one path. In production they are queued
    ''' as ProcessActiveItemsFolderEvent, otherwise they are handled synchronously on the watcher's
    ''' callback.
    ''' </summary>
    Private Sub OnCreatedSyncFolder(ByVal source As Object, ByVal e As FileSystemEventArgs) Handles watcherCloud.Created, watcherCloud.Changed
        If bProductionMode Then
            SearchQueue(e, ProcessType.ProcessActiveItemsFolderEvent)
        Else
            ProcessActiveItemsFolderEvent(e, False, "")
        End If
    End Sub

    Private Sub OnRenameSyncFolder(ByVal source As Object, ByVal e As FileSystemEventArgs) Handles watcherCloud.Renamed
        If bProductionMode Then
            SearchQueue(e, ProcessType.ProcessActiveItemsFolderEvent)
        Else
            ProcessActiveItemsFolderEvent(e, False, "")
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Events from the recent-items watcher are tagged ProcessEvent, unlike the sync folder's
    ''' ProcessActiveItemsFolderEvent.
    ''' </summary>
    Private Sub OnCreated(ByVal source As Object, ByVal e As FileSystemEventArgs) Handles watcherRecent.Created
        If bProductionMode Then
            SearchQueue(e, ProcessType.ProcessEvent)
        Else
            ProcessEvent(e, False, "", 0, False)
        End If

    End Sub

    Private Sub OnChanged(ByVal source As Object, ByVal e As FileSystemEventArgs) Handles watcherRecent.Changed
        If bProductionMode Then
            SearchQueue(e, ProcessType.ProcessEvent)
        Else
            ProcessEvent(e, False, "", 0, False)
        End If
    End Sub

    Private Sub OnRenamed(ByVal source As Object, ByVal e As FileSystemEventArgs) Handles watcherRecent.Renamed
        If bProductionMode Then
            SearchQueue(e, ProcessType.ProcessEvent)
        Else
            ProcessEvent(e, False, "", 0, False)
        End If
    End Sub

    ''' <summary>
    ''' Treats two files as identical when GetIDFromCRC gives both the same ID, so equal content
    ''' under different names still matches.
    ''' </summary>
    Private Function AreFilesIdentical(ByVal path1 As String, ByVal fName1 As String, ByVal path2 As String, ByVal fName2 As String) As Boolean
        Try
            Dim fi1 As New System.IO.FileInfo(path1)
            Dim fi2 As New System.IO.FileInfo(path2)


            Dim sHash1 As String = ""
            Dim sHash2 As String = ""

            sHash1 = FileSync.ProcessItems.GetIDFromCRC(fi1)
            sHash2 = FileSync.ProcessItems.GetIDFromCRC(fi2)

            If sHash1 = sHash2 Then
                Return True
            End If
            ' If an exception is logged, control falls off the end and the function returns the
            ' Boolean default, False.
            Return False
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Function
    Private Sub OutlOnCreated(ByVal source As Object, ByVal e As FileSystemEventArgs) Handles Outlwatcher.Created
        If bProductionMode Then
            ' The first attachment is always recorded. Later ones are compared by content with
            ' every recorded event until one matches.
            If colOutlookAttach.Count = 0 Then
                colOutlookAttach.Add(e, Nothing, Nothing, Nothing)
            Else
                Dim bIsIdentical As Boolean = False
                For Each attach As FileSystemEventArgs In colOutlookAttach
                    Try
                        If AreFilesIdentical(e.FullPath, e.Name, attach.FullPath, attach.Name) Then
                            bIsIdentical = True
                            Exit For
                        End If
                    Catch ex As Exception
                        WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                    End Try
                Next
                ' A duplicate by content is dropped entirely: not recorded again and not queued.
                If bIsIdentical Then
                    Exit Sub
                Else
                    colOutlookAttach.Add(e, Nothing, Nothing, Nothing)
                End If
            End If
            SearchQueue(e, ProcessType.ProcessEvent)
        Else
            ProcessEvent(e, False, "", 0, False)
        End If
    End Sub

    Private Sub OnError(ByVal source As Object, ByVal e As ErrorEventArgs) Handles watcherRecent.Error, Outlwatcher.Error
        WriteLog("Watcher-OnError: " & Date.Now.ToString & " " & e.ToString)
    End Sub

    ''' <summary>
    ''' Wraps the event and its process type in a QueueObj and enqueues it only when it passes every
    ''' filter.
    ''' </summary>
    Private Sub SearchQueue(ByVal e As FileSystemEventArgs, ByVal type As ProcessType)
        Dim bNotQueued As Boolean = False
        Dim objqueue As New QueueObj

        objqueue.e = e
        objqueue.Proctype = type
        Try

            If CheckValidFile(e) = False Then
                Return
            End If
            ' Events arriving before FSWQueue exists are discarded.
            If FSWQueue Is Nothing Then
                Return
            End If

            If FSWQueue.Count = 0 Then
                Dim ofile As New FileInfo(FileSync.ProcessItems.GetLocalPath(e.FullPath))
                ' The colWatcher check uses only the file name, whereas the queue check below
                ' compares full local paths.
                If SearchFileInCollection(ofile.Name, colWatcher) = True Then
                    ' Exit Try jumps straight to the cleanup after the Try block.
                    Exit Try
                Else
                    FSWQueue.Enqueue(objqueue)
                End If
                Exit Try
            Else
                ' bNotQueued ends True only when no queued entry has the same local path. A match
                ' sets it False and stops the scan, and the event is then not queued.
                For Each item As QueueObj In FSWQueue
                    bNotQueued = True
                    Try
                        Dim sName As String = FileSync.ProcessItems.GetLocalPath(e.FullPath)
                        Dim sName_Queue As String = FileSync.ProcessItems.GetLocalPath(item.e.Fullpath)
                        If sName_Queue = sName Then
                            bNotQueued = False
                            Exit For
                        End If
                    Catch ex As Exception
                        WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
                    End Try
                Next
            End If
            ' Reached only when the queue was non-empty and no entry shared the path. The same
            ' colWatcher filter then applies.
            If bNotQueued = True Then
                Dim ofile As New FileInfo(FileSync.ProcessItems.GetLocalPath(e.FullPath))
                If SearchFileInCollection(ofile.Name, colWatcher) = True Then
                Else
                    FSWQueue.Enqueue(objqueue)
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        objqueue = Nothing
    End Sub
#End Region

#End Region

End Module
