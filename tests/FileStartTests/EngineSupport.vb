Imports System.Threading

Public Module EngineSupport
    ''' <summary>
    ''' MakeInstalledProgram writes its scripts here, and RemoveInstalledPrograms deletes them from
    ''' here.
    ''' </summary>
    Public ReadOnly InstallFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Peldavan", "Peldavan")

    ''' <summary>
    ''' Polls every 100 ms, iSeconds × 10 times, then checks once more; the default of 60 gives 600
    ''' polls, about a minute, and it returns True as soon as the condition holds.
    ''' </summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal iSeconds As Integer = 60) As Boolean
        For i As Integer = 1 To iSeconds * 10
            If condition() Then Return True
            Thread.Sleep(100)
        Next
        Return condition()
    End Function

    Public Function InstalledProgramMarker(ByVal sProgram As String) As String
        ' For example "FilePing.exe" maps to "FilePing.exe.started" in the temp folder.
        Return Path.Combine(Path.GetTempPath(), sProgram & ".started")
    End Function

    ''' <summary>
    ''' Stands in for an installed program: a script that leaves a marker file when it starts.
    ''' </summary>
    Public Sub RemoveInstalledPrograms()
        ' File.Delete does nothing for a missing file, so any subset of these may be present.
        For Each sProgram As String In {"Fileweb.exe", "FilePing.exe", "PeldavanUpdater.exe"}
            File.Delete(Path.Combine(InstallFolder, sProgram))
        Next
    End Sub

    Public Sub MakeInstalledProgram(ByVal sProgram As String)
        Directory.CreateDirectory(InstallFolder)
        ' An old marker is deleted first, so only a start after this call can make it appear.
        File.Delete(InstalledProgramMarker(sProgram))
        Dim sPath As String = Path.Combine(InstallFolder, sProgram)
        File.WriteAllText(sPath, "#!/bin/sh" & vbLf & "touch '" & InstalledProgramMarker(sProgram) & "'" & vbLf)
        ' chmod marks the script executable so it can be started as a program.
        Process.Start("chmod", "+x """ & sPath & """").WaitForExit()
    End Sub
End Module
