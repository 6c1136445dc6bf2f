' Helpers for the file-sync module: registry-backed alert notifications, deletion of an item's
' linked entries, filtering of file-system events by extension, and building item copies for
' database lookup. displaybubble reads the per-user "Alert" value through GetAlertFromRegistry and
' only then calls SetBubbleValueRegistry to store the item name. Both registry helpers address the
' key formed by pubRegKey plus the current Windows user name. Every method catches its own
' exceptions and writes them to the common log instead of rethrowing them.
Imports System.IO
Imports System.Security.Permissions
Imports FileSync
Imports Microsoft.Win32
Partial Module Initialize

    Public Sub displaybubble(oitem As FileSync.Item)
        Try
            ' A missing "Alert" value, or one that Convert.ToBoolean cannot parse, leaves this
            ' False, so no bubble value is written.
            If GetAlertFromRegistry() Then
                SetBubbleValueRegistry(CType(oitem.item_name, String))
            End If
        Catch ex As Exception
            Common.WriteLog("error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

    Private Sub SetBubbleValueRegistry(ByVal sValue As String)
        Try
            Dim subkey As Microsoft.Win32.RegistryKey
            Dim strUserName = ""
            strUserName = Environment.UserName
            ' Opened writable because a per-user child key may need to be created under it.
            subkey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)
            Try

                If subkey Is Nothing Then
                    Using softwareKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\", True)
                        subkey = softwareKey.CreateSubKey("Peldavan")
                    End Using
                End If

                ' The per-user key is created before the write so that SetValue on pubRegKey plus
                ' the user name has a key to land in. Close releases the handle, since only the
                ' path is used afterwards.
                subkey.CreateSubKey(strUserName).Close()

                My.Computer.Registry.SetValue(pubRegKey & strUserName, "Bubble", sValue)
            Catch ex As Exception
                Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            End Try
            subkey.Close()

        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

        End Try
    End Sub

    Private Function GetAlertFromRegistry() As Boolean
        Try
            Dim strUserName = ""
            Dim sValue As String
            strUserName = Environment.UserName
            Dim sGetValue = ""
            ' A missing value comes back as Nothing rather than throwing. The function then falls
            ' through and returns the Boolean default, False.
            sValue = CType(My.Computer.Registry.GetValue(pubRegKey & strUserName, "Alert", Nothing), String)
            If sValue IsNot Nothing Then
                Return Convert.ToBoolean(sValue)
            End If
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

        End Try
    End Function

    Private Function DeleteAllRelatedItems(oitem As FileSync.Item) As Boolean
        Try
            ' Uses the global login credentials and device ID, so they must be set before this is
            ' called.
            Return ItemFunctions.DeleteAllLinkItems(gblUser.email, gblUser.password, gblDeviceID, oitem.item_ID)
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        ' Nothing converts to False in a Boolean function, so a failed delete reports False.
        Return Nothing
    End Function


    Private Function CheckValidFile(ByVal e As FileSystemEventArgs) As Boolean
        Try
            Dim itemLocalPath = ""
            Dim myitem As IO.FileInfo
            itemLocalPath = FileSync.ProcessItems.GetLocalPath(e.FullPath)
            ' Events for paths that no longer exist on disk are rejected first. Examples are
            ' deleted files and paths that GetLocalPath cannot resolve.
            If Not File.Exists(itemLocalPath) Then
                Return False
            End If
            If itemLocalPath.Length > 0 Then
                myitem = New IO.FileInfo(itemLocalPath)
                Dim bExtentionExist As Boolean = False
                Try
                    ' Extension includes the dot. ".docx" has length 5 and passes this check. A
                    ' name with no extension gives length 0, and ".backup01" gives length 9, so
                    ' both are rejected.
                    If myitem.Extension.Length < 1 Or myitem.Extension.Length > 7 Then
                        Return False
                    End If
                    If myitem.Extension.Length > 0 Then
                        bExtentionExist = FileSync.ProcessItems.CheckFileExtension(myitem.Extension, myitem.Name)
                    Else
                        bExtentionExist = False
                    End If
                    If bExtentionExist = False Then
                        Return False
                    End If
                Catch ex As Exception
                    Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))

                End Try
            End If
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            Return False

        End Try
        Return True
    End Function

    Private Function SetTempoItem(oitem As Item, sItemTagID As String, sCRC As String) As Item
        ' A new item is filled instead of the caller's object, so oitem itself is not touched
        ' here.
        Dim oTempItem = New Item
        Try
            With oTempItem
                .item_ID = oitem.item_ID
                .item_name = oitem.item_name
                .item_created_date = oitem.item_created_date
                .sync_item_created_date = oitem.sync_item_created_date
                .item_modified_date = oitem.item_modified_date
                .item_size = oitem.item_size
                ' The device ID comes from the global setting, not from oitem.
                .Device_ID = gblDeviceID
                .ItemTagID = sItemTagID
                .CRC = sCRC
                .item_path = oitem.item_path
            End With
            ' The copy is passed to the name-based database lookup, and whatever that call sets on
            ' it is returned. If the lookup throws, the copy is returned as filled above.
            FileSync.ProcessItems.GetItemByNameFromDB(oTempItem)
        Catch ex As Exception

        End Try
        Return oTempItem
    End Function

End Module
