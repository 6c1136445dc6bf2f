' Runs a background loop that drains FSWQueue of file-system events and does maintenance when the
' queue is empty. While events are queued, the cloud and recent-items watchers stay torn down.
' When the queue is empty, ProcessTimerEvent runs and both watchers are re-created before the idle
' sleep.
Imports System.IO
Imports FileSync

Public Class WorkerThread
    Public Shared Sub ProcessFiles()
        Dim oQueueObj As FileStart.QueueObj

        Try
            'Called on initial startup and anytime someone renames the root peldavan dir.
            If FSWQueue.Count > 0 Then
                DestroyCloudWatcher()
                DestroyRecentWatcher()
            End If

            ' Exits only when a stop is requested and the queue is empty, so queued events are
            ' still drained. For example, a stop requested with 3 items queued runs three more
            ' passes.
            While Not (gblnStopThreads And (FSWQueue.Count = 0))
                ' Watchers are re-created only in the idle branch, so they listen only during the
                ' idle sleep.
                DestroyCloudWatcher()
                DestroyRecentWatcher()

                If FSWQueue.Count > 0 Then
                    oQueueObj = CType(FSWQueue.Dequeue, QueueObj)

                    ' RenamedEventArgs derives from FileSystemEventArgs, so both survive the cast
                    ' below. Any other payload is dequeued and dropped.
                    If TypeOf oQueueObj.e Is FileSystemEventArgs Or TypeOf oQueueObj.e Is RenamedEventArgs Then

                        If oQueueObj.Proctype = ProcessType.ProcessEvent Then
                            ProcessEvent(CType(oQueueObj.e, FileSystemEventArgs), False, "", 0, False)
                        Else
                            ProcessActiveItemsFolderEvent(CType(oQueueObj.e, FileSystemEventArgs), False, "")
                        End If

                    End If

                    System.Threading.Thread.Sleep(gintInterval)
                Else
                    'Look for missed events or other processes. Activefile Items looks for the newer file version to upload
                    ProcessTimerEvent()
                    WatchCloudSyncFolder(gblCloudActiveItemsFolder)
                    WatchRecentItems()
                    System.Threading.Thread.Sleep(gintIdle)
                End If
            End While

        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString() & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        Finally
            ' Restores both watchers whether the loop ended normally or by an exception.
            WatchCloudSyncFolder(gblCloudActiveItemsFolder)
            WatchRecentItems()
        End Try
        oQueueObj = Nothing
    End Sub

    Private Shared Sub ProcessTimerEvent()
        Try
            ' Returns at once while an earlier run is still flagged active.
            If gblIsLookForClosedFilesTimer Then
                Return
            End If
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString() & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try

        Try
            gblIsLookForClosedFilesTimer = True

            ProcessOrigFailSyncItems()

            ProcessResetTagID()

            ScanRecentItems(False)

            ProcessColWatcherItems()

            ProcessOrphanedDB()

            colOutlookAttach.Clear()


        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString() & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        Finally
            ' Clearing the flag here keeps one failed step from blocking every later run.
            gblIsLookForClosedFilesTimer = False
        End Try
    End Sub

End Class
