' Holds nine values a client sends (names, edition, passwords, email addresses, a message and a
' cloud provider) as a serializable data contract with no logic of its own. Each public property
' reads and writes one private field. Only members marked DataMember are serialized, and each is
' serialized under the property's name rather than the field's.
Imports System
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Security.Cryptography

<DataContract()> _
Public Class UserRequest

    ''' <summary>
    ''' Class-level Dim fields are private and are never serialized directly. A string member
    ''' missing from the incoming data leaves its field Nothing.
    ''' </summary>
    Dim _firstName As String
    Dim _lastName As String
    ''' <summary>
    ''' Because this field is an Integer, a request that omits editionType deserializes it as 0
    ''' rather than Nothing. An omitted value then cannot be told apart from an explicit 0.
    ''' </summary>
    Dim _editionType As Integer
    Dim _newPassword As String
    Dim _friendEmail As String
    Dim _message As String
    Dim _email As String
    Dim _cloudprovider As String
    Dim _temppwd As String

    ''' <summary>
    ''' The data member is named temporarypwd after the property, not _temppwd. Renaming this or any
    ''' other property changes the name senders must use.
    ''' </summary>
    <DataMember()> _
    Public Property temporarypwd() As String
        Get
            Return Me._temppwd
        End Get
        Set(ByVal value As String)
            Me._temppwd = value
        End Set
    End Property

    <DataMember()> _
    Public Property cloudprovider() As String
        Get
            Return Me._cloudprovider
        End Get
        Set(ByVal value As String)
            Me._cloudprovider = value
        End Set
    End Property

    <DataMember()> _
    Public Property firstName() As String
        Get
            Return Me._firstName
        End Get
        Set(ByVal value As String)
            Me._firstName = value
        End Set
    End Property

    <DataMember()> _
    Public Property lastName() As String
        Get
            Return Me._lastName
        End Get
        Set(ByVal value As String)
            Me._lastName = value
        End Set
    End Property

    <DataMember()> _
          Public Property editionType() As Integer
        Get
            Return Me._editionType
        End Get
        Set(ByVal value As Integer)
            Me._editionType = value
        End Set
    End Property


    <DataMember()> _
   Public Property newPassword() As String
        Get
            Return Me._newPassword
        End Get
        Set(ByVal value As String)
            Me._newPassword = value
        End Set
    End Property


    <DataMember()> _
  Public Property friendEmail() As String
        Get
            Return Me._friendEmail
        End Get
        Set(ByVal value As String)
            Me._friendEmail = value
        End Set
    End Property

    <DataMember()> _
 Public Property message() As String
        Get
            Return Me._message
        End Get
        Set(ByVal value As String)
            Me._message = value
        End Set
    End Property


    <DataMember()> _
 Public Property email() As String
        Get
            Return Me._email
        End Get
        Set(ByVal value As String)
            Me._email = value
        End Set
    End Property

End Class
