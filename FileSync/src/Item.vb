''' <summary>
''' Holds one item's values as an untyped property bag, where each property reads and writes exactly
''' one private field, with no validation, conversion or side effects. Because neither the fields
''' nor the properties declare a type, every value is Object. Callers therefore get back exactly
''' what they stored and must convert it themselves or rely on late binding. No member reads
''' another, so properties can be set in any order. A property that was never assigned returns
''' Nothing.
''' </summary>
Public Class Item

    ''' <summary>
    ''' Each field has no As clause, so it is typed Object and starts as Nothing. Each field backs
    ''' exactly one property below, and no other code in the class touches it.
    ''' </summary>
    Private _item_ID
    Private _user_id
    Private _item_name
    Private _item_desc
    Private _item_modified_date
    Private _item_size
    Private _item_author
    Private _item_type
    Private _storage_ID
    Private _storage_name
    Private _item_path
    Private _item_path_details
    Private _item_icon
    Private _item_created_date
    Private _item_comment
    Private _old_filename
    Private _Sync_Folder
    Private _sync_item_created_date
    Private _matchingbit
    Private _device_id
    Private _OrigFailSyncBit
    Private _ItemTagID
    Private _NewItemTagID
    Private _IsItemUploaded
    Private _CRC
    Private _OrigFailSyncBitModifiedDate
    Private _OpenedFilePath

    ''' <summary>
    ''' _ActiveItemID and _ActiveItemName are stored independently, so nothing here keeps them
    ''' consistent with each other or with _item_ID and _item_name.
    ''' </summary>
    Private _ActiveItemID
    Private _ActiveItemName


    Private _Mime
    Private _MaxRecentItems
    Private _History

    Private _AIParentFile

    ''' <summary>
    ''' Returns whatever was last assigned, unchanged, or Nothing if it was never set. Every
    ''' property in the class follows this same pattern.
    ''' </summary>
    Property AIParentFile
        Get
            Return _AIParentFile
        End Get
        Set(ByVal value)
            _AIParentFile = value
        End Set
    End Property

    Property History
        Get
            Return _History
        End Get
        Set(ByVal value)
            _History = value
        End Set
    End Property

    Property MaxRecentItems
        Get
            Return _MaxRecentItems
        End Get
        Set(ByVal value)
            _MaxRecentItems = value
        End Set
    End Property


    Property Mime
        Get
            Return _Mime
        End Get
        Set(ByVal value)
            _Mime = value
        End Set
    End Property

    Property ActiveItemID
        Get
            Return _ActiveItemID
        End Get
        Set(ByVal value)
            _ActiveItemID = value
        End Set
    End Property

    Property ActiveItemName
        Get
            Return _ActiveItemName
        End Get
        Set(ByVal value)
            _ActiveItemName = value
        End Set
    End Property

    Property OpenedFilePath
        Get
            Return _OpenedFilePath
        End Get
        Set(ByVal value)
            _OpenedFilePath = value
        End Set
    End Property

    ''' <summary>
    ''' The property name differs from its field: origfailedsyncbitmodifieddate reads and writes
    ''' _OrigFailSyncBitModifiedDate, so searching for the field name will not find callers of this
    ''' property.
    ''' </summary>
    Property origfailedsyncbitmodifieddate
        Get
            Return _OrigFailSyncBitModifiedDate
        End Get
        Set(ByVal value)
            _OrigFailSyncBitModifiedDate = value
        End Set
    End Property

    Property CRC
        Get
            Return _CRC
        End Get
        Set(ByVal value)
            _CRC = value
        End Set
    End Property

    Property IsItemUploaded
        Get
            Return _IsItemUploaded
        End Get
        Set(ByVal value)
            _IsItemUploaded = value
        End Set
    End Property


    Property NewItemTagID
        Get
            Return _NewItemTagID
        End Get
        Set(ByVal value)
            _NewItemTagID = value
        End Set
    End Property

    Property ItemTagID
        Get
            Return _ItemTagID
        End Get
        Set(ByVal value)
            _ItemTagID = value
        End Set
    End Property

    ''' <summary>
    ''' OrigFailSyncBit and origfailedsyncbitmodifieddate are separate fields, so setting one never
    ''' updates the other and callers must set both themselves.
    ''' </summary>
    Property OrigFailSyncBit
        Get
            Return _OrigFailSyncBit
        End Get
        Set(ByVal value)
            _OrigFailSyncBit = value
        End Set
    End Property

    ''' <summary>
    ''' Device_ID is backed by _device_id. Visual Basic identifiers are case-insensitive, so the
    ''' differing capitalization has no effect.
    ''' </summary>
    Property Device_ID
        Get
            Return _device_id
        End Get
        Set(ByVal value)
            _device_id = value
        End Set
    End Property

    ''' <summary>
    ''' matching_bit is backed by _matchingbit, which has no inner underscore, so its field name
    ''' does not follow the property name.
    ''' </summary>
    Property matching_bit
        Get
            Return _matchingbit
        End Get
        Set(ByVal value)
            _matchingbit = value
        End Set
    End Property

    Property sync_item_created_date
        Get
            Return _sync_item_created_date
        End Get
        Set(ByVal value)
            _sync_item_created_date = value
        End Set
    End Property

    Property Sync_Folder
        Get
            Return _Sync_Folder
        End Get
        Set(ByVal value)
            _Sync_Folder = value
        End Set
    End Property

    ''' <summary>
    ''' old_FileName is backed by _old_filename and is never filled in automatically: assigning
    ''' item_name leaves it as it was.
    ''' </summary>
    Property old_FileName
        Get
            Return _old_filename
        End Get
        Set(ByVal value)
            _old_filename = value
        End Set
    End Property

    ''' <summary>
    ''' item_ID and ActiveItemID are unrelated fields, so assigning one does not change the other.
    ''' </summary>
    Property item_ID
        Get
            Return _item_ID
        End Get
        Set(ByVal value)
            _item_ID = value
        End Set
    End Property
    Property user_id
        Get
            Return _user_id
        End Get
        Set(ByVal value)
            _user_id = value
        End Set
    End Property
    Property item_name
        Get
            Return _item_name
        End Get
        Set(ByVal value)
            _item_name = value
        End Set
    End Property
    Property item_desc
        Get
            Return _item_desc
        End Get
        Set(ByVal value)
            _item_desc = value
        End Set
    End Property

    ''' <summary>
    ''' Because the value is Object, both a Date and a String are accepted here. Comparing two
    ''' items' dates then depends on which runtime type each caller stored, and the same holds for
    ''' the other date properties.
    ''' </summary>
    Property item_modified_date
        Get
            Return _item_modified_date
        End Get
        Set(ByVal value)
            _item_modified_date = value
        End Set
    End Property

    ''' <summary>
    ''' item_size is also Object, so arithmetic on it, such as adding 10 to a stored String "5",
    ''' goes through late-bound conversion rather than a checked numeric type.
    ''' </summary>
    Property item_size
        Get
            Return _item_size
        End Get
        Set(ByVal value)
            _item_size = value
        End Set
    End Property

    Property item_author
        Get
            Return _item_author
        End Get
        Set(ByVal value)
            _item_author = value
        End Set
    End Property


    Property item_type
        Get
            Return _item_type
        End Get
        Set(ByVal value)
            _item_type = value
        End Set
    End Property


    Property storage_ID
        Get
            Return _storage_ID
        End Get
        Set(ByVal value)
            _storage_ID = value
        End Set
    End Property

    Property storage_name
        Get
            Return _storage_name
        End Get
        Set(ByVal value)
            _storage_name = value
        End Set
    End Property

    ''' <summary>
    ''' item_path and item_path_details are separate fields, so updating one leaves the other
    ''' unchanged.
    ''' </summary>
    Property item_path
        Get
            Return _item_path
        End Get
        Set(ByVal value)
            _item_path = value
        End Set
    End Property

    Property item_path_details
        Get
            Return _item_path_details
        End Get
        Set(ByVal value)
            _item_path_details = value
        End Set
    End Property

    Property item_icon
        Get
            Return _item_icon
        End Get
        Set(ByVal value)
            _item_icon = value
        End Set
    End Property

    Property item_created_date
        Get
            Return _item_created_date
        End Get
        Set(ByVal value)
            _item_created_date = value
        End Set
    End Property

    Property item_comment
        Get
            Return _item_comment
        End Get
        Set(ByVal value)
            _item_comment = value
        End Set
    End Property
End Class
