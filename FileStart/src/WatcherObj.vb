' A plain container for five loosely typed values: a file, a watcher, a value, a property and an
' item. Each one sits behind a read/write property with no validation or side effects. Because
' every field is Object, callers must cast what they read back.
Imports System.IO
Public Class WatcherObj

    ''' <summary>
    ''' The property names do not follow field order. File reads and writes _oFile, and watcher
    ''' reads and writes _watcher.
    ''' </summary>
    Private _oFile As Object
    Private _watcher As Object
    Private _value As Object
    Private _prop As Object
    Private _item As Object
    Public Property Item As Object
        Get
            Return _item
        End Get
        Set(value As Object)
            _item = value
        End Set
    End Property
    Public Property Prop As Object
        Get
            Return _prop
        End Get
        Set(value As Object)
            _prop = value
        End Set
    End Property
    Public Property Value As Object
        Get
            Return _value
        End Get
        Set(value As Object)
            _value = value
        End Set
    End Property

    Public Property File() As Object
        Get
            Return _oFile
        End Get
        Set(ByVal Value As Object)
            _oFile = Value
        End Set
    End Property

    Public Property watcher() As Object
        Get
            Return _watcher
        End Get
        Set(ByVal Value As Object)
            _watcher = Value
        End Set
    End Property

End Class
