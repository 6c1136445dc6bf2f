''' <summary>
''' Groups five untyped values (a file, a watcher, an item, a property and a value) into one object
''' with plain get/set properties and no logic. Every field and property is implicitly Object, so
''' nothing is type-checked on assignment and callers must cast on read.
''' </summary>
Public Class WatcherObj

    Dim _oFile
    Dim _watcher
    Dim _value
    Dim _prop
    Dim _item

    Public Property Item()
        Get
            Return Me._item
        End Get
        Set(ByVal value)
            Me._item = value
        End Set
    End Property

    Public Property Prop()
        Get
            Return Me._prop
        End Get
        Set(ByVal value)
            Me._prop = value
        End Set
    End Property

    Public Property Value()
        Get
            Return Me._value
        End Get
        Set(ByVal value)
            Me._value = value
        End Set
    End Property

    Public Property File()
        Get
            Return Me._oFile
        End Get
        Set(ByVal value)
            Me._oFile = value
        End Set
    End Property

    Public Property watcher()
        Get
            Return Me._watcher
        End Get
        Set(ByVal value)
            Me._watcher = value
        End Set
    End Property

End Class
