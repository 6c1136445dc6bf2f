' Helpers for the Initialize module that manage file watching. DeleteWatcher clears the module's
' fifteen watcher slots (watcher1 to watcher15) for one item. The two search functions answer
' whether a file is already in a watcher collection. CheckSystemFolder rejects well-known system
' folders. GetOutlookTempPath reads a temporary-folder path from the current user's registry.
' Every method catches its own exceptions, writes them to WriteLog and returns a fallback value or
' carries on, so callers never see an exception from here.
Imports FileSync.Common
Imports System.IO

Partial Module Initialize

    ''' <summary>
    ''' Disposes every watcher slot whose Filter equals the item's item_name and sets that slot to
    ''' Nothing. All fifteen slots are checked, so if two slots watch the same name, both are
    ''' cleared. Slots watching other names are left untouched.
    ''' </summary>
    Private Sub DeleteWatcher(ByVal oFile As FileSync.Item)
        ' Each slot has its own Try block, so a failure while disposing one watcher is logged and
        ' the remaining slots are still checked.
        Try
            If (watcher1 IsNot Nothing) Then
                ' The match is on the Filter string alone, so a slot watching the same file name
                ' in a different folder is removed as well.
                If watcher1.Filter = oFile.item_name Then
                    watcher1.Dispose()
                    ' Clearing the field after Dispose lets the IsNot Nothing test skip this slot
                    ' on later calls and marks it as free, so a disposed watcher is not compared
                    ' or disposed again.
                    watcher1 = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            If (watcher2 IsNot Nothing) Then
                If watcher2.Filter = oFile.item_name Then
                    watcher2.Dispose()
                    watcher2 = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            If (watcher3 IsNot Nothing) Then
                If watcher3.Filter = oFile.item_name Then
                    watcher3.Dispose()
                    watcher3 = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            If (watcher4 IsNot Nothing) Then
                If watcher4.Filter = oFile.item_name Then
                    watcher4.Dispose()
                    watcher4 = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            If (watcher5 IsNot Nothing) Then
                If watcher5.Filter = oFile.item_name Then
                    watcher5.Dispose()
                    watcher5 = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            If (watcher6 IsNot Nothing) Then
                If watcher6.Filter = oFile.item_name Then
                    watcher6.Dispose()
                    watcher6 = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            If (watcher7 IsNot Nothing) Then
                If watcher7.Filter = oFile.item_name Then
                    watcher7.Dispose()
                    watcher7 = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            If (watcher8 IsNot Nothing) Then
                If watcher8.Filter = oFile.item_name Then
                    watcher8.Dispose()
                    watcher8 = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            If (watcher9 IsNot Nothing) Then
                If watcher9.Filter = oFile.item_name Then
                    watcher9.Dispose()
                    watcher9 = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            If (watcher10 IsNot Nothing) Then
                If watcher10.Filter = oFile.item_name Then
                    watcher10.Dispose()
                    watcher10 = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            If (watcher11 IsNot Nothing) Then
                If watcher11.Filter = oFile.item_name Then
                    watcher11.Dispose()
                    watcher11 = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            If (watcher12 IsNot Nothing) Then
                If watcher12.Filter = oFile.item_name Then
                    watcher12.Dispose()
                    watcher12 = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            If (watcher13 IsNot Nothing) Then
                If watcher13.Filter = oFile.item_name Then
                    watcher13.Dispose()
                    watcher13 = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            If (watcher14 IsNot Nothing) Then
                If watcher14.Filter = oFile.item_name Then
                    watcher14.Dispose()
                    watcher14 = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Try
            If (watcher15 IsNot Nothing) Then
                If watcher15.Filter = oFile.item_name Then
                    watcher15.Dispose()
                    watcher15 = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub


    ''' <summary>
    ''' Returns True as soon as an entry in colResetTagIDWatcher has a File whose Name equals
    ''' oFile.Name. It returns False for an empty collection, for no match, or when the loop throws,
    ''' which is logged first.
    ''' </summary>
    Private Function SearchFileInResetCollection(ByVal oFile As System.IO.FileInfo) As Boolean
        Try
            For Each item In colResetTagIDWatcher
                If item.File.Name = oFile.Name Then
                    Return True
                End If
            Next
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        ' Also reached after a caught exception, so an error reads the same as "not found".
        Return False
    End Function

    ''' <summary>
    ''' Same search as SearchFileInResetCollection, but over any VB Collection given by the caller,
    ''' and keyed on the entry's File.item_name instead of a FileInfo name.
    ''' </summary>
    Private Function SearchFileInCollection(ByVal sFileName As String, ByVal colwatcher As Collection) As Boolean
        Try
            For Each item In colwatcher
                ' Collection entries are Object, so item.File.item_name is resolved at run time.
                ' An entry without these members throws, which ends the search and makes the
                ' function return False.
                If item.File.item_name = sFileName Then
                    Return True
                End If
            Next
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Returns False when the path is exactly one of the listed system folders, and True for any
    ''' other path. The comparison ignores case because both sides are upper-cased.
    ''' </summary>
    Private Function CheckSystemFolder(ByVal path As String) As Boolean
        Try
            ' Upper-casing makes "c:\windows" and "C:\Windows" compare equal to the upper-cased
            ' folder paths below. A Nothing path throws here and ends in the Catch, which returns
            ' False.
            path = path.ToUpper()
            ' Select Case takes the first matching case, so Case "" must stay first. If it moved
            ' below the folder cases, any folder that GetFolderPath reports as "" would match an
            ' empty path and return False.
            Select Case path
                ' A Box Edit file's folder comes in as "" (see ProcessEvent), and GetFolderPath gives
                ' "" for a folder the system does not have, so "" is an ordinary folder.
                Case ""
                    Return True
                ' These cases are the system folders' paths, upper-cased, such as
                ' "C:\WINDOWS\SYSTEM32". Only the folder itself is rejected, not those below it.
                Case Environment.GetFolderPath(Environment.SpecialFolder.System).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.SystemX86).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.Windows).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.CommonPrograms).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.Cookies).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.Favorites).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.Fonts).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.History).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.InternetCache).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.UserProfile).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.Templates).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.Startup).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.StartMenu).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.SendTo).ToUpper
                    Return False
                Case Environment.GetFolderPath(Environment.SpecialFolder.Programs).ToUpper
                    Return False
                ' The match is on the whole string. For example, "C:\WINDOWS\TEMP" and
                ' "C:\WINDOWS\" (with a trailing backslash) both differ from "C:\WINDOWS" and fall
                ' through to here.
                Case Else
                    Return True
            End Select
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
            ' On an error, the folder is treated as a system folder, so the caller gets the more
            ' restrictive answer.
            Return False
        End Try
    End Function
#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Reads the same registry value under four HKEY_CURRENT_USER keys, in the order written, and
    ''' returns the first one found. It returns "" when none is set or the registry read throws.
    ''' </summary>
    Private Function GetOutlookTempPath() As String
#Enable Warning IDE1006 ' Naming Styles
        Dim outlooktemppath = ""
        Try
            ' GetValue returns the given default, Nothing, when the value is absent, and Nothing
            ' when the key itself is missing, so a missing key is not an error.
            outlooktemppath = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\11.0\Outlook\Security", "OutlookSecureTempFolder", Nothing)
            ' In VB, a String compared with Nothing treats Nothing as "", so this test fails both
            ' for a missing value and for an empty one. An empty value therefore moves on to the
            ' next key.
            If outlooktemppath <> Nothing Then
                Return outlooktemppath
            End If

            outlooktemppath = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\12.0\Outlook\Security", "OutlookSecureTempFolder", Nothing)
            If outlooktemppath <> Nothing Then
                Return outlooktemppath
            End If

            outlooktemppath = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\14.0\Outlook\Security", "OutlookSecureTempFolder", Nothing)
            If outlooktemppath <> Nothing Then
                Return outlooktemppath
            End If
            outlooktemppath = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\15.0\Outlook\Security", "OutlookSecureTempFolder", Nothing)
            If outlooktemppath <> Nothing Then
                Return outlooktemppath
            End If
        Catch ex As Exception
            WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
        ' Callers get "" rather than Nothing for "no path", including after a logged exception.
        Return ""
    End Function

End Module
