' Defines the data shapes exchanged with a remote service, nearly all marked for data-contract
' serialization. Most classes are wrappers whose single data member carries the payload: an Item
' array or list, a UserResult, CloudSettingRequest values, user settings or extensions. The
' serialized member name is the property name, so it must match what the service sends; otherwise
' that member stays Nothing after deserialization. Properties declared without an As clause are
' Object and hold whatever runtime type is assigned, which requires Option Strict Off. User and
' UserExtensionsXX carry no contract attributes.
Imports System.Runtime.Serialization



''' <summary>
''' The property name Result is the wire key, so the three Item-array wrappers that follow all read
''' the same shape.
''' </summary>
<DataContract> _
Public Class GetItemsResult
    <DataMember> _
    Public Property Result As Item()
End Class

<DataContract> _
Public Class GetNewItemsResult
    <DataMember> _
    Public Property Result As Item()
End Class

<DataContract()> _
Public Class GetNewItemsSyncResult
    <DataMember()> _
    Public Property Result() As Item()

End Class

''' <summary>
''' Class used to return a single user
''' </summary>
<DataContract()> _
Public Class GetUserResult
    ''' <summary>
    ''' The single-letter name v is the serialized member name, so renaming it changes the expected
    ''' wire key.
    ''' </summary>
    <DataMember()> _
    Public Property v() As UserResult
End Class

<DataContract()> _
Public Class GetUserCloudSettingsResult
    ''' <summary>
    ''' The property reuses the class name, so the payload is read from a member keyed
    ''' GetUserCloudSettingsResult, not Result.
    ''' </summary>
    <DataMember()> _
    Public Property GetUserCloudSettingsResult() As List(Of CloudSettingRequest)
End Class

<DataContract()> _
Public Class UpdateUserCloudSettingsResult
    <DataMember()> _
    Public Property Result() As CloudSettingRequest
End Class


''' <summary>
''' User has no DataContract attribute and mixes typed String and Integer settings with untyped
''' Object ones.
''' </summary>
Public Class User
    Private _password As String

    Public Property UserID As String
    ''' <summary>
    ''' Untyped, so CreatedDate keeps whatever type the caller assigns; no date conversion happens
    ''' here.
    ''' </summary>
    Public Property CreatedDate
    Public Property firstName As String
    Public Property lastName As String
    Public Property email As String
    ''' <summary>
    ''' The property is Object, but the setter stores it as a String through CStr. For example,
    ''' assigning 1234 stores "1234". A value CStr cannot convert throws InvalidCastException.
    ''' </summary>
    Public Property password
        Get
            Return _password
        End Get
        Set(value)
            _password = CStr(value)
        End Set
    End Property
    Public Property user_Id
    Public Property Debug
    Public Property auto_Launch
    Public Property outlook_temp_path
    Public Property cloudprovider
    Public Property num_active_days
    Public Property max_num_link_items
    Public Property Max_Num_Items_ToUpload
    Public Property max_numrecentitems
    Public Property Display_list As Integer
    Public Property Sort_Recent_List As Integer
    Public Property Sort_History_List As Integer
    Public Property max_num_history_item As Integer
    Public Property Timer_Delay As Integer
    Public Property editionType As Integer
    Public Property newPassword As String
    Public Property friendEmail As String
    Public Property message As String
End Class

<DataContract()> _
Public Class UserBillingRequest

    <DataMember()> _
    Public Property user_Id
    <DataMember()> _
    Public Property bill_id
    <DataMember()> _
    Public Property bill_amount
    <DataMember()> _
    Public Property bill_start_date
    <DataMember()> _
    Public Property bill_cc_type
    <DataMember()> _
    Public Property bill_cc_expire
    <DataMember()> _
    Public Property bill_cc_last_fourdigits

End Class

''' <summary>
''' No member sets Order, so the data-contract serializer writes these in alphabetical order.
''' Extension10 through Extension19 therefore come before Extension2.
''' </summary>
<DataContract()> _
Public Class UserExtensionsRequest
    <DataMember()> _
    Public Property AllExt
    <DataMember()> _
    Public Property MusicExt
    <DataMember()> _
    Public Property MovieExt
    <DataMember()> _
    Public Property PhotoExt
    <DataMember()> _
    Public Property CustomExt
    <DataMember()> _
    Public Property Extension1
    <DataMember()> _
    Public Property Extension2
    <DataMember()> _
    Public Property Extension3
    <DataMember()> _
    Public Property Extension4
    <DataMember()> _
    Public Property Extension5
    <DataMember()> _
    Public Property Extension6
    <DataMember()> _
    Public Property Extension7
    <DataMember()> _
    Public Property Extension8
    <DataMember()> _
    Public Property Extension9
    <DataMember()> _
    Public Property Extension10
    <DataMember()> _
    Public Property Extension11
    <DataMember()> _
    Public Property Extension12

    <DataMember()> _
    Public Property Extension13

    <DataMember()> _
    Public Property Extension14

    <DataMember()> _
    Public Property Extension15

    <DataMember()> _
    Public Property Extension16

    <DataMember()> _
    Public Property Extension17

    <DataMember()> _
    Public Property Extension18

    <DataMember()> _
    Public Property Extension19
    <DataMember()> _
    Public Property Extension20
End Class



''' <summary>
''' Holds the same twenty numbered slots as UserExtensionsRequest, but without the five leading
''' members or any contract attributes.
''' </summary>
Public Class UserExtensionsXX
    Public Property Extension1
    Public Property Extension2
    Public Property Extension3
    Public Property Extension4
    Public Property Extension5
    Public Property Extension6
    Public Property Extension7
    Public Property Extension8
    Public Property Extension9
    Public Property Extension10
    Public Property Extension11
    Public Property Extension12
    Public Property Extension13
    Public Property Extension14
    Public Property Extension15
    Public Property Extension16
    Public Property Extension17
    Public Property Extension18
    Public Property Extension19
    Public Property Extension20
End Class

<DataContract()> _
Public Class UpdateItemResult
    <DataMember()> _
    Public Property Result() As Item
End Class
<DataContract()> _
Public Class UpdateItemTagIDResult
    <DataMember()> _
    Public Property Result() As Item
End Class

<DataContract()> _
Public Class UpdateItemFailedSyncResult
    <DataMember()> _
    Public Property Result() As Item
End Class

''' <summary>
''' Used both as a list element in GetUserCloudSettingsResult and as the single Result in
''' UpdateUserCloudSettingsResult, so a field change affects both responses.
''' </summary>
<DataContract()> _
Public Class CloudSettingRequest
    <DataMember()> _
    Public Property user_cloudsetting_id
    <DataMember()> _
    Public Property Storage_ID
    <DataMember()> _
    Public Property Provider_Name
    <DataMember()> _
    Public Property Device_ID
    <DataMember()> _
    Public Property Cloud_Upload_Folder
End Class

''' <summary>
''' One file extension of the user's filter; Type is "Audio", "Video", "Image" or "User".
''' </summary>
<DataContract()> _
Public Class Extension
    ''' <summary>
    ''' Both members are Object, so Ext and Type keep whatever types the payload or caller supplies.
    ''' </summary>
    <DataMember()> _
    Public Property Ext
    <DataMember()> _
    Public Property Type
End Class

''' <summary>
''' The extensions that are not synced.
''' </summary>
<DataContract()> _
Public Class GetExtensionsResult
    ''' <summary>
    ''' The single-letter name k is the wire key for this Extension array.
    ''' </summary>
    <DataMember()> _
    Public Property k() As Extension()
End Class

<DataContract()> _
Public Class GetUserExtensionsResult
    <DataMember()> _
    Public Property GetUserExtensionsResult() As Extension()
End Class

<DataContract()> _
Public Class GetUserSettingsResult
    ''' <summary>
    ''' The name w is the serialized key for the userSettingsRequest payload.
    ''' </summary>
    <DataMember()> _
    Public Property w() As userSettingsRequest
End Class

<DataContract()> _
Public Class AddUserResult
    ''' <summary>
    ''' The name d is the wire key here, while GetUserResult reads the same UserResult type under v.
    ''' </summary>
    <DataMember()> _
    Public Property d() As UserResult
End Class

<DataContract()> _
Public Class GetUserBillingResult
    <DataMember()> _
    Public Property GetUserBillingResult() As UserBillingRequest
End Class

''' <summary>
''' From here on, each wrapper names its property after its class and uses List(Of Item). This
''' serializes as the same collection shape as the Item() arrays above.
''' </summary>
<DataContract()> _
Public Class GetAllItemsByNameResult
    <DataMember()> _
    Public Property GetAllItemsByNameResult() As List(Of Item)
End Class

<DataContract()> _
Public Class GetAllActiveItemsResult
    <DataMember()> _
    Public Property GetAllActiveItemsResult() As List(Of Item)
End Class

<DataContract()> _
Public Class GetAllHistoryItemsResult
    <DataMember()> _
    Public Property GetAllHistoryItemsResult() As List(Of Item)
End Class

<DataContract()> _
Public Class GetItemLinkResult
    <DataMember()> _
    Public Property GetItemLinkResult() As List(Of Item)
End Class

<DataContract()> _
Public Class GetOrigFailSyncResult
    <DataMember()> _
    Public Property GetOrigFailSyncResult() As List(Of Item)
End Class
