' ProcessItems.InitializeUser sets the shared gblUser that the service wrappers read, and QueueObj
' pairs a watcher event with its ProcessType for SearchQueue.
Imports FileSync


Public Class ProcessItems

#Region "New Methods"

    Public Sub InitializeUser(ByVal oUser As FileSync.User)
        Try
            gblUser = oUser
        Catch ex As Exception
            WriteLog("Error: " & Date.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
        End Try
    End Sub

#End Region

End Class
Public Class QueueObj
    ''' <summary>
    ''' Untyped fields hold Object: SearchQueue stores a ProcessType and a FileSystemEventArgs here.
    ''' </summary>
    Private _type
    Private _e
    Public Property Proctype()
        Get
            Return _type
        End Get
        Set(ByVal value)
            _type = value
        End Set
    End Property
    Public Property e()
        Get
            Return _e
        End Get
        Set(ByVal value)
            _e = value
        End Set
    End Property
End Class
