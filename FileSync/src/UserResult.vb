' Returns five user values (edition, first and last name, user ID and creation date) as a data
' contract in which each property wraps one private field. Every member is typed Object, so any
' runtime value can be assigned, and callers must cast or convert what they read.
Imports System
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Security.Cryptography

<DataContract()> _
Public Class UserResult

    Dim _firstName As Object
    Dim _lastName As Object
    Dim _UserID As Object
    Dim _CreatedDate As Object
    Dim _EditionType As Object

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
    Public Property FirstName() As Object
        Get
            Return Me._firstName
        End Get
        Set(ByVal value As Object)
            Me._firstName = value
        End Set
    End Property

    <DataMember()> _
    Public Property LastName() As Object
        Get
            Return Me._lastName
        End Get
        Set(ByVal value As Object)
            Me._lastName = value
        End Set
    End Property

    ''' <summary>
    ''' This member is serialized as UserID with that exact casing. Because it is typed Object, the
    ''' value it holds must be of a type the serializer can handle, such as a string, number or
    ''' date, or serialization fails.
    ''' </summary>
    <DataMember()> _
          Public Property UserID() As Object
        Get
            Return Me._UserID
        End Get
        Set(ByVal value As Object)
            Me._UserID = value
        End Set
    End Property

    <DataMember()> _
    Public Property CreatedDate() As Object
        Get
            Return Me._CreatedDate
        End Get
        Set(ByVal value As Object)
            Me._CreatedDate = value
        End Set
    End Property

End Class
