' Lets a user choose which file types are synced: all files, or built-in music, movie and photo
' categories plus up to 20 custom extensions kept in a list view, and whether alerts are on. On
' load it fetches the user's stored extensions through UserFunctions, using the credentials set by
' Initialize, and shows them in the radio buttons, check boxes and list. OK builds a
' UserExtensionsRequest from those controls and sends it with AddUserExtensions. It then writes
' the alert choice to the current user's registry and closes only if the save succeeded. Errors
' are written with Common.WriteLog instead of being shown, so a failed step leaves the controls as
' they were.
Imports Microsoft.Win32
Imports FileSync

Public Class frmFilter
    ''' <summary>
    ''' Holds the extensions fetched for the user. The load handler fetches only while its result is
    ''' still Nothing, so showing the same form instance again reuses what was fetched.
    ''' </summary>
    Dim gblExtensions As New GetUserExtensionsResult()

    Public gblUser As New User


    Public Sub Initialize(ByVal user As Object)
        ' Initialize has to run before the form loads, or the fetch uses an empty User. An
        ' argument that is not a User makes CType throw here.
        gblUser = CType(user, User)
    End Sub

    Private Sub frmFilter_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            'Load all values again here
            'Check if there are extensions
            If gblExtensions.GetUserExtensionsResult Is Nothing Then
                ' If the fetch leaves the result as Nothing, the Length test in the next block
                ' throws, is logged, and the form keeps its designer defaults.
                GetExtensionFromDB()
            End If
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length() - 8, 8))
        End Try

        Try
            'If there are extensions that are not built in default,
            'default to doNotSyncCertain
            If gblExtensions.GetUserExtensionsResult.Length > 0 Then
                RadioBtnSyncAll.Checked = False
                RadioBtnSyncCertain.Checked = True
                chkMusic.Enabled = True
                chkMovie.Enabled = True
                chkPhoto.Enabled = True
                chkOther.Enabled = True

                'Now check each extension if it is default or custom
                Dim ext As Extension

                ' Type "User" entries are listed in upper case and tick chkOther, whose handler
                ' enables the list and its buttons. Audio, Video and Image only tick their
                ' category, and any other type is ignored.
                For Each ext In gblExtensions.GetUserExtensionsResult
                    Select Case ext.Type
                        Case "User"
                            LVCustom.Items.Add(ext.Ext.ToString().ToUpper)
                            chkOther.Checked = True
                        Case "Audio"
                            chkMusic.Checked = True
                        Case "Video"
                            chkMovie.Checked = True
                        Case "Image"
                            chkPhoto.Checked = True
                    End Select
                Next

            End If
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length() - 8, 8))
        End Try

        Try
            'resize column
            LVCustom_ColumnClick(Nothing, Nothing)
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length() - 8, 8))
        End Try

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub RadioBtnSyncCertain_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioBtnSyncCertain.CheckedChanged
        ' Only the checked state is acted on. Unchecking happens when the other radio button is
        ' checked, and that button's handler sets GroupBox1.
        If RadioBtnSyncCertain.Checked = True Then
            GroupBox1.Enabled = True
        End If

    End Sub

    Private Sub RadioBtnSyncAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioBtnSyncAll.CheckedChanged
        ' Disabling the group box leaves the category boxes ticked, but OK ignores them when "sync
        ' all" is chosen.
        If RadioBtnSyncAll.Checked = True Then
            GroupBox1.Enabled = False
        End If
    End Sub

    Private Sub chkOther_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOther.CheckedChanged
        Try
            ' The custom list and its add and remove buttons are usable only while "other" is
            ' ticked.
            If chkOther.Checked = True Then
                LVCustom.Enabled = True
                btnAdd.Enabled = True
                btnRemove.Enabled = True
            Else
                LVCustom.Enabled = False
                btnAdd.Enabled = False
                btnRemove.Enabled = False
            End If
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length() - 8, 8))
        End Try
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim frmAdd As New frmAddType

        Try
            If frmAdd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                'Let's retrieve the collection here
                For Each obj In frmAdd.oColl
                    ' The count is tested before each add, so the list never passes 20. Example:
                    ' with 18 listed and 5 new unique entries, two are added, the third sees 20,
                    ' the message is shown and the rest are dropped.
                    If LVCustom.Items.Count = 20 Then
                        MsgBox("You can add up to 20 extensions", MsgBoxStyle.OkOnly, "Peldavan")
                        LVCustom_ColumnClick(Nothing, Nothing)
                        Exit For
                    End If

                    ' Entries already listed are skipped. SearchLV compares text exactly and is
                    ' case-sensitive.
                    If SearchLV(obj) = False Then
                        LVCustom.Items.Add(obj)
                    End If
                Next

                'resize column
                LVCustom_ColumnClick(Nothing, Nothing)

            End If
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length() - 8, 8))
        End Try
    End Sub

    Private Function SearchLV(ByVal item As String) As Boolean
        Try
            ' Returns True on the first item whose text equals the argument, otherwise False, also
            ' when the loop throws.
            For Each oItem In LVCustom.Items
                If CType(oItem, ListViewItem).Text = item Then
                    Return True
                End If
            Next
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length() - 8, 8))
        End Try
        Return False
    End Function

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        Try
            ' Only the first selected item is removed. With nothing selected, SelectedItems(0)
            ' throws, the error is logged and the list is unchanged.
            LVCustom.Items.Remove(LVCustom.SelectedItems(0))
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length() - 8, 8))
        End Try
    End Sub

    Private Function GetExtensionFromDB() As Boolean
        Try
            ' The load handler reads the outcome from gblExtensions, not from this return value.
            ' If the call returns False, the function falls through and returns the Boolean
            ' default, False.
            If UserFunctions.GetUserExtensions(gblUser.email, gblUser.password, gblExtensions) Then
                Return True
            End If
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length() - 8, 8))
            Return False
        End Try
    End Function

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim bSaved As Boolean = False
        Try
            'First let's save the user extensions
            Dim oColl As New Microsoft.VisualBasic.Collection
            Dim oReq As New UserExtensionsRequest
            Dim bCheckedAtLeast As Boolean = False

            ' "Sync all" sends only AllExt. The category flags and custom extensions stay at their
            ' defaults even if they are still ticked.
            If RadioBtnSyncAll.Checked = True Then
                oReq.AllExt = "1"
            ElseIf RadioBtnSyncCertain.Checked = True Then
                'Check if user has checked at least in any check boxes or has a custom ext
                If chkMusic.Checked = True Then
                    oReq.MusicExt = "1"
                    bCheckedAtLeast = True
                End If

                If chkMovie.Checked = True Then
                    oReq.MovieExt = "1"
                    bCheckedAtLeast = True
                End If

                If chkPhoto.Checked = True Then
                    oReq.PhotoExt = "1"
                    bCheckedAtLeast = True
                End If

                If chkOther.Checked = True Then
                    oReq.CustomExt = "1"
                    bCheckedAtLeast = True

                    Try
                        ' Items are copied in list order to Extension1 to Extension20. With fewer
                        ' than 20 items, the first missing index throws and the empty catch ends
                        ' the copying. Example: three items fill Extension1 to Extension3,
                        ' Items(3) throws, and Extension4 to Extension20 keep their defaults.
                        If LVCustom.Items.Count > 0 Then
                            oReq.Extension1 = LVCustom.Items(0).Text
                            oReq.Extension2 = LVCustom.Items(1).Text
                            oReq.Extension3 = LVCustom.Items(2).Text
                            oReq.Extension4 = LVCustom.Items(3).Text
                            oReq.Extension5 = LVCustom.Items(4).Text
                            oReq.Extension6 = LVCustom.Items(5).Text
                            oReq.Extension7 = LVCustom.Items(6).Text
                            oReq.Extension8 = LVCustom.Items(7).Text
                            oReq.Extension9 = LVCustom.Items(8).Text
                            oReq.Extension10 = LVCustom.Items(9).Text
                            oReq.Extension11 = LVCustom.Items(10).Text
                            oReq.Extension12 = LVCustom.Items(11).Text
                            oReq.Extension13 = LVCustom.Items(12).Text
                            oReq.Extension14 = LVCustom.Items(13).Text
                            oReq.Extension15 = LVCustom.Items(14).Text
                            oReq.Extension16 = LVCustom.Items(15).Text
                            oReq.Extension17 = LVCustom.Items(16).Text
                            oReq.Extension18 = LVCustom.Items(17).Text
                            oReq.Extension19 = LVCustom.Items(18).Text
                            oReq.Extension20 = LVCustom.Items(19).Text
                        End If
                    Catch ex As Exception
                    End Try

                End If

                'User needs to set a filter or has checked atleast 1 filter type
                If bCheckedAtLeast = False Then
                    MsgBox("Please select a filter setting before continuing", MsgBoxStyle.Information, "Peldavan")
                    Exit Sub
                End If
            End If

            ' If the call throws, the catch logs it and bSaved stays False.
            bSaved = UserFunctions.AddUserExtensions(gblUser.email, gblUser.password, oReq)

        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length() - 8, 8))
        End Try

        Try
            'Set Alert registry to Yes
            If rdTurnOnNotify.Checked = True Then
                SetAlertRegistry(True)
            Else
                SetAlertRegistry(False)
            End If
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length() - 8, 8))
        End Try

        ' A failed extension save keeps the dialog open with the user's choices.
        If bSaved = False Then
            MsgBox("Your filter settings could not be saved. Please try again.", MsgBoxStyle.Information, "Peldavan")
            Exit Sub
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Opens HKCU\SOFTWARE\Peldavan for writing, creating it under Software if it is missing. It
    ''' then makes sure there is a subkey named after the Windows user and writes the Alert value.
    ''' </summary>
    Private Sub SetAlertRegistry(ByVal bAlertValue As Boolean)
        Try
            Dim RegkeyApp As RegistryKey
            Dim strUser As String = ""

            strUser = Environment.UserName
            RegkeyApp = Registry.CurrentUser.OpenSubKey("SOFTWARE\Peldavan\", True)
            'Try to set registry
            Try
                If RegkeyApp Is Nothing Then
                    Using softwareKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\", True)
                        RegkeyApp = softwareKey.CreateSubKey("Peldavan")
                    End Using
                End If
                'Create user registry
                RegkeyApp.CreateSubKey(strUser).Close()
                'Write the registry
                My.Computer.Registry.SetValue(Common.pubRegKey & strUser, "Alert", bAlertValue)
            Catch ex As Exception
                Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length() - 8, 8))
            End Try
            ' If the key could not be opened or created, RegkeyApp is Nothing here. Close then
            ' throws and the outer catch logs it.
            RegkeyApp.Close()
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length() - 8, 8))
        End Try
    End Sub

    ''' <summary>
    ''' Starts at -1 so the first sort, on column 0, counts as a new column and begins ascending.
    ''' </summary>
    Private sortColumn As Integer = -1

    Private Sub LVCustom_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles LVCustom.ColumnClick
        Try
            If e Is Nothing Then
                e = New System.Windows.Forms.ColumnClickEventArgs(0)
            End If
            ' Example: on load, sortColumn goes from -1 to 0 and the order is ascending. A user
            ' click on column 0 flips it to descending. A later call from code with Nothing keeps
            ' descending.
            If e.Column <> sortColumn Then
                ' Set the sort column to the new column.
                sortColumn = e.Column
                ' Set the sort order to ascending by default.
                LVCustom.Sorting = Windows.Forms.SortOrder.Ascending
            ElseIf sender IsNot Nothing Then
                ' A click on the sorted column: determine what the last sort order was and change
                ' it. A call from this form's code (no sender) sorts again in the same order.
                If LVCustom.Sorting = Windows.Forms.SortOrder.Ascending Then
                    LVCustom.Sorting = Windows.Forms.SortOrder.Descending
                Else
                    LVCustom.Sorting = Windows.Forms.SortOrder.Ascending
                End If
            End If

            ' Call the sort method to manually sort.
            LVCustom.Sort()
            ' Set the ListViewItemSorter property to a new ListViewItemComparer
            ' object.
            LVCustom.ListViewItemSorter = New ListViewItemComparer(e.Column, LVCustom.Sorting)
        Catch ex As Exception
            Common.WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length() - 8, 8))
        End Try
    End Sub
End Class
