' Data contract that SignUpUser serializes as the body of a sign-up call. Each DataMember property
' wraps one private field, and with no Name given the JSON keys are the property names as spelled,
' such as temporarypwd for the field _temppwd. Renaming a property therefore changes the wire
' format. SignUpUser fills six of the nine members; the rest keep their defaults and are still
' written, strings as null.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class UserRequest
    Private _firstName As String
    Private _lastName As String
    ''' <summary>
    ''' Integer, so an unset value serializes as 0 rather than null; SignUpUser sets it to 1.
    ''' </summary>
    Private _editionType As Integer
    Private _newPassword As String
    Private _friendEmail As String
    Private _message As String
    Private _email As String
    Private _cloudprovider As String
    ''' <summary>
    ''' Backs temporarypwd; the JSON key comes from the property name, not this field name.
    ''' </summary>
    Private _temppwd As String
    <DataMember()> _
    Public Property temporarypwd As String
        Get
            Return _temppwd
        End Get
        Set(value As String)
            _temppwd = value
        End Set
    End Property
    <DataMember()> _
    Public Property cloudprovider As String
        Get
            Return _cloudprovider
        End Get
        Set(value As String)
            _cloudprovider = value
        End Set
    End Property
    <DataMember()> _
    Public Property firstName() As String
        Get
            Return _firstName
        End Get
        Set(ByVal value As String)
            _firstName = value
        End Set
    End Property
    <DataMember()> _
    Public Property lastName() As String
        Get
            Return _lastName
        End Get
        Set(ByVal value As String)
            _lastName = value
        End Set
    End Property
    <DataMember()> _
    Public Property editionType() As Integer
        Get
            Return _editionType
        End Get
        Set(ByVal value As Integer)
            _editionType = value
        End Set
    End Property
    <DataMember()> _
    Public Property newPassword() As String
        Get
            Return _newPassword
        End Get
        Set(ByVal value As String)
            _newPassword = value
        End Set
    End Property
    <DataMember()> _
    Public Property friendEmail() As String
        Get
            Return _friendEmail
        End Get
        Set(ByVal value As String)
            _friendEmail = value
        End Set
    End Property
    <DataMember()> _
    Public Property message() As String
        Get
            Return _message
        End Get
        Set(ByVal value As String)
            _message = value
        End Set
    End Property

    <DataMember()> _
    Public Property email As String
        Get
            Return _email
        End Get
        Set(value As String)
            _email = value
        End Set
    End Property
End Class
