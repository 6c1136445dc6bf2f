' Carries fourteen user settings as a data contract: item limits, active days, auto launch, a temp
' path, a timer delay, a debug flag, and sort and display choices. Each property reads and writes
' one private field without any validation. The three list-choice members are Integer and the rest
' are Object. So a missing Integer member arrives as 0, while a missing Object member arrives as
' Nothing.
Imports System
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Security.Cryptography

<DataContract()> _
Public Class userSettingsRequest

    ''' <summary>
    ''' These Object-typed fields accept any runtime value, so no range or type rule is enforced.
    ''' For example, a numeric limit may arrive as a string or as a number, depending on what the
    ''' sender put in the payload, and consumers must convert it.
    ''' </summary>
    Dim _num_active_days As Object
    Dim _max_num_link_items As Object
    Dim _user_Id As Object
    Dim _auto_Launch As Object
    Dim _outlook_temp_path As Object
    Dim _Max_Num_Items_ToUpload As Object
    Dim _max_numrecentitems As Object
    Dim _Debug As Object
    ''' <summary>
    ''' These three list options are Integer, so they always hold a number and default to 0 when the
    ''' incoming data omits them.
    ''' </summary>
    Dim _Display_List As Integer
    Dim _Sort_Recent_List As Integer
    Dim _Sort_History_List As Integer
    ''' <summary>
    ''' EditionType is Object here, while UserRequest.editionType is Integer. The same setting can
    ''' therefore be carried with different types in the two contracts.
    ''' </summary>
    Dim _EditionType As Object
    Dim _max_num_history_items As Object
    Dim _Timer_Delay As Object

    ''' <summary>
    ''' The properties are declared in a different order from the fields. Serialized order is
    ''' decided by the serializer from member names, not from declaration order, so reordering
    ''' properties here does not change the output order.
    ''' </summary>
    <DataMember()> _
    Public Property Timer_Delay() As Object
        Get
            Return Me._Timer_Delay
        End Get
        Set(ByVal value As Object)
            Me._Timer_Delay = value
        End Set
    End Property

    <DataMember()> _
    Public Property max_num_history_items() As Object
        Get
            Return Me._max_num_history_items
        End Get
        Set(ByVal value As Object)
            Me._max_num_history_items = value
        End Set
    End Property

    <DataMember()> _
        Public Property EditionType() As Object
        Get
            Return Me._EditionType
        End Get
        Set(ByVal value As Object)
            Me._EditionType = value
        End Set
    End Property

    <DataMember()> _
        Public Property Sort_History_List() As Integer
        Get
            Return Me._Sort_History_List
        End Get
        Set(ByVal value As Integer)
            Me._Sort_History_List = value
        End Set
    End Property

    <DataMember()> _
        Public Property Sort_Recent_List() As Integer
        Get
            Return Me._Sort_Recent_List
        End Get
        Set(ByVal value As Integer)
            Me._Sort_Recent_List = value
        End Set
    End Property

    <DataMember()> _
        Public Property Display_List() As Integer
        Get
            Return Me._Display_List
        End Get
        Set(ByVal value As Integer)
            Me._Display_List = value
        End Set
    End Property

    <DataMember()> _
    Public Property Debug() As Object
        Get
            Return Me._Debug
        End Get
        Set(ByVal value As Object)
            Me._Debug = value
        End Set
    End Property

    <DataMember()> _
    Public Property max_numrecentitems() As Object
        Get
            Return Me._max_numrecentitems
        End Get
        Set(ByVal value As Object)
            Me._max_numrecentitems = value
        End Set
    End Property

    <DataMember()> _
    Public Property Max_Num_Items_ToUpload() As Object
        Get
            Return Me._Max_Num_Items_ToUpload
        End Get
        Set(ByVal value As Object)
            Me._Max_Num_Items_ToUpload = value
        End Set
    End Property

    <DataMember()> _
    Public Property num_active_days() As Object
        Get
            Return Me._num_active_days
        End Get
        Set(ByVal value As Object)
            Me._num_active_days = value
        End Set
    End Property

    <DataMember()> _
     Public Property max_num_link_items() As Object
        Get
            Return Me._max_num_link_items
        End Get
        Set(ByVal value As Object)
            Me._max_num_link_items = value
        End Set
    End Property

    ''' <summary>
    ''' This member is serialized as user_Id with this casing. Member names are matched
    ''' case-sensitively, so a sender using other casing leaves the field Nothing.
    ''' </summary>
    <DataMember()> _
     Public Property user_Id() As Object
        Get
            Return Me._user_Id
        End Get
        Set(ByVal value As Object)
            Me._user_Id = value
        End Set
    End Property

    <DataMember()> _
     Public Property auto_Launch() As Object
        Get
            Return Me._auto_Launch
        End Get
        Set(ByVal value As Object)
            Me._auto_Launch = value
        End Set
    End Property

    ''' <summary>
    ''' The path is stored exactly as given. Nothing checks that it exists or is well formed before
    ''' it is used.
    ''' </summary>
    <DataMember()> _
     Public Property outlook_temp_path() As Object
        Get
            Return Me._outlook_temp_path
        End Get
        Set(ByVal value As Object)
            Me._outlook_temp_path = value
        End Set
    End Property
 
End Class
