Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Calls to the item service. Each function returns False when the call fails, after logging the
''' error; ByRef results are assigned only after a full read and parse.
''' </summary>
Public Class ItemFunctions

    ''' <summary>
    ''' Sends one request with the credentials header and, when oItem is given, the item as the
    ''' body under "itemRequest". The reply is parsed as oResultType, or only read when that is
    ''' Nothing. A failed request throws.
    ''' </summary>
    Private Shared Function CallService(ByVal sURL As String, ByVal sMethod As String, ByVal email As String, ByVal pwd As String, ByVal oItem As Item, ByVal oResultType As Type) As Object
        Common.GetErrorLogPath()
        UserFunctions.SSLServicePoint()

        Dim request As HttpWebRequest = Nothing
        Dim response As HttpWebResponse = Nothing
        Try
            request = CType(WebRequest.Create(sURL), HttpWebRequest)
            request.Method = sMethod
            request.ContentType = "application/json"
            Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
            proxy.Credentials = CredentialCache.DefaultCredentials
            request.Proxy = proxy

            Dim strHeaderCredentials As String = ""
            strHeaderCredentials = "<Credentials><email>" + System.Security.SecurityElement.Escape(email) + "</email><password>" + System.Security.SecurityElement.Escape(pwd) + "</password></Credentials>"
            request.Headers.Add("PeldavanCredentials", strHeaderCredentials)

            If oItem IsNot Nothing Then
                Dim ms As New MemoryStream
                Dim json = New Json.DataContractJsonSerializer(GetType(Item))
                json.WriteObject(ms, oItem)
                Dim JsonData() As Byte = ms.ToArray
                ms.Close()
                Dim postData As String = "{""itemRequest"":" & Encoding.UTF8.GetString(JsonData, 0, JsonData.Length) & "}"
                request.ContentLength = Encoding.UTF8.GetByteCount(postData)
                Dim writer As New StreamWriter(request.GetRequestStream)
                writer.Write(postData)
                writer.Close()
            End If

            response = CType(request.GetResponse, HttpWebResponse)
            Dim sr As New StreamReader(response.GetResponseStream)
            Dim strResponse = sr.ReadToEnd
            If oResultType Is Nothing Then Return Nothing
            Dim ms2 As New MemoryStream(Encoding.UTF8.GetBytes(strResponse))
            Dim json2 = New Json.DataContractJsonSerializer(oResultType)
            Dim objWSResult As Object = json2.ReadObject(ms2)
            ms2.Close()
            Return objWSResult
        Finally
            If response IsNot Nothing Then
                response.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' CallService: True when it succeeds, with the reply in oResult when one is asked for; False,
    ''' oResult untouched, after logging the error.
    ''' </summary>
    Private Shared Function Succeeds(ByVal sURL As String, ByVal sMethod As String, ByVal email As String, ByVal pwd As String, ByVal oItem As Item, ByVal oResultType As Type, Optional ByRef oResult As Object = Nothing) As Boolean
        Try
            oResult = CallService(sURL, sMethod, email, pwd, oItem, oResultType)
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function

    Private Shared Function DeviceQuery(ByVal deviceId As String) As String
        Return "?device=" & Uri.EscapeDataString(deviceId)
    End Function

    Private Shared Sub LogError(ByVal ex As Exception)
        Common.WriteLog("Error: " & DateTime.Now.ToString & " " & ex.Message & " -" & ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8))
    End Sub

    Public Shared Function PingWS(ByVal email As String, ByVal pwd As String) As Boolean
        Return Succeeds(Common.WSItemServiceURL & "/ping", "GET", email, pwd, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Sets the item's History (0 in a folder, 1 history only, 4 asked back) on the service.
    ''' </summary>
    Public Shared Function UpdateHistory(ByVal email As String, ByVal pwd As String, ByVal item As Item) As Boolean
        Return Succeeds(Common.WSItemServiceURL & "/item/history", "PUT", email, pwd, item, GetType(UpdateItemResult))
    End Function

    Public Shared Function UpdateAIParentFile(ByVal email As String, ByVal pwd As String, ByVal item As Item) As Boolean
        Return Succeeds(Common.WSItemServiceURL & "/item/aiparentfile", "PUT", email, pwd, item, GetType(UpdateItemResult))
    End Function

    Public Shared Function UpdateItem(ByVal email As String, ByVal pwd As String, ByVal item As Item) As Boolean
        Return Succeeds(Common.WSItemServiceURL & "/item", "PUT", email, pwd, item, GetType(UpdateItemResult))
    End Function

    Public Shared Function UpdateFailSyncBit(ByVal email As String, ByVal pwd As String, ByVal item As Item) As Boolean
        Return Succeeds(Common.WSItemServiceURL & "/item/failsync", "PUT", email, pwd, item, GetType(UpdateItemFailedSyncResult))
    End Function

    ''' <summary>
    ''' The records tagged item.ItemTagID get item.NewItemTagID.
    ''' </summary>
    Public Shared Function UpdateItemTagIDInDB(ByVal email As String, ByVal pwd As String, ByVal item As Item) As Boolean
        Return Succeeds(Common.WSItemServiceURL & "/item/tagid", "PUT", email, pwd, item, GetType(UpdateItemTagIDResult))
    End Function

    ''' <summary>
    ''' Records the item as a recent item. The service's record, with its item_ID and the user's
    ''' MaxRecentItems, is copied into item.
    ''' </summary>
    Public Shared Function AddRecentItem(ByVal email As String, ByVal pwd As String, ByVal item As Item) As Boolean
        Try
            Dim oResult As UpdateItemResult = CallService(Common.WSItemServiceURL & "/item/recent", "POST", email, pwd, item, GetType(UpdateItemResult))
            For Each prop As Reflection.PropertyInfo In GetType(Item).GetProperties()
                If prop.GetValue(oResult.Result, Nothing) IsNot Nothing Then
                    prop.SetValue(item, prop.GetValue(oResult.Result, Nothing), Nothing)
                End If
            Next
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function

    Public Shared Function AddLinkItem(ByVal email As String, ByVal pwd As String, ByVal sActiveItemID As String, ByVal oLink As Item) As Boolean
        Return Succeeds(Common.WSItemServiceURL & "/item/" & Uri.EscapeDataString(sActiveItemID) & "/links", "POST", email, pwd, oLink, GetType(UpdateItemResult))
    End Function

    Public Shared Function DeleteItem(ByVal email As String, ByVal pwd As String, ByVal deviceId As String, ByVal sActiveItemID As String) As Boolean
        Return Succeeds(Common.WSItemServiceURL & "/item/" & Uri.EscapeDataString(sActiveItemID) & DeviceQuery(deviceId), "DELETE", email, pwd, Nothing, Nothing)
    End Function

    Public Shared Function DeleteAllLinkItems(ByVal email As String, ByVal pwd As String, ByVal deviceId As String, ByVal sItemID As String) As Boolean
        Return Succeeds(Common.WSItemServiceURL & "/item/" & Uri.EscapeDataString(sItemID) & "/links" & DeviceQuery(deviceId), "DELETE", email, pwd, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' In: item_ID. Out: the service's record, ActiveItemName naming the active item of a link.
    ''' </summary>
    Public Shared Function GetItem(ByVal email As String, ByVal pwd As String, ByRef item As Item) As Boolean
        Try
            Dim oResult As UpdateItemResult = CallService(Common.WSItemServiceURL & "/item/" & Uri.EscapeDataString(item.item_ID) & DeviceQuery(item.Device_ID & ""), "GET", email, pwd, Nothing, GetType(UpdateItemResult))
            item = oResult.Result
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Looks the item up by tag id, path, CRC or name. Out: the record found, its matching_bit
    ''' telling which ("1" tag, "2" path, "3" CRC, "4" name), or the item itself with item_ID
    ''' and matching_bit "0" when nothing matches.
    ''' </summary>
    Public Shared Function GetItemByName(ByVal email As String, ByVal pwd As String, ByRef item As Item) As Boolean
        Try
            Dim oResult As UpdateItemResult = CallService(Common.WSItemServiceURL & "/item/byname", "POST", email, pwd, item, GetType(UpdateItemResult))
            item = oResult.Result
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' All records with the item's name, or, when the name is empty, with its CRC.
    ''' </summary>
    Public Shared Function GetAllItemsByName(ByVal email As String, ByVal pwd As String, ByVal item As Item, ByRef coll As Object) As Boolean
        Return Succeeds(Common.WSItemServiceURL & "/items/byname", "POST", email, pwd, item, GetType(GetAllItemsByNameResult), coll)
    End Function

    Public Shared Function GetAllHistoryItems(ByVal email As String, ByVal pwd As String, ByVal deviceId As String, ByVal iHistory As Integer, ByRef coll As Object) As Boolean
        Return Succeeds(Common.WSItemServiceURL & "/items/history" & DeviceQuery(deviceId) & "&history=" & iHistory, "GET", email, pwd, Nothing, GetType(GetAllHistoryItemsResult), coll)
    End Function

    Public Shared Function GetAllActiveItems(ByVal email As String, ByVal pwd As String, ByVal deviceId As String, ByRef coll As Object) As Boolean
        Return Succeeds(Common.WSItemServiceURL & "/items/active" & DeviceQuery(deviceId), "GET", email, pwd, Nothing, GetType(GetAllActiveItemsResult), coll)
    End Function

    Public Shared Function GetAllLinkItems(ByVal email As String, ByVal pwd As String, ByVal deviceId As String, ByVal sActiveItemID As String, ByRef coll As Object) As Boolean
        Return Succeeds(Common.WSItemServiceURL & "/item/" & Uri.EscapeDataString(sActiveItemID) & "/links" & DeviceQuery(deviceId), "GET", email, pwd, Nothing, GetType(GetItemLinkResult), coll)
    End Function

    ''' <summary>
    ''' The items whose copy to their original path failed. errmsg gets the error's message, and
    ''' is empty after a call that succeeds.
    ''' </summary>
    Public Shared Function GetOrigFailSync(ByVal email As String, ByVal pwd As String, ByVal deviceId As String, ByRef col As GetOrigFailSyncResult, ByRef errmsg As String) As Boolean
        errmsg = ""
        Try
            col = CallService(Common.WSItemServiceURL & "/items/origfailsync" & DeviceQuery(deviceId), "GET", email, pwd, Nothing, GetType(GetOrigFailSyncResult))
        Catch ex As Exception
            LogError(ex)
            errmsg = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The extensions that are not synced.
    ''' </summary>
    Public Shared Function GetExtensions(ByVal email As String, ByVal pwd As String, ByRef ext As GetExtensionsResult) As Boolean
        Try
            ext = CallService(Common.WSItemServiceURL & "/extensions", "GET", email, pwd, Nothing, GetType(GetExtensionsResult))
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function

End Class
