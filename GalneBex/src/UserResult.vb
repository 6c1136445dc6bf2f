' Data contract for the user record inside GetUserResult. Its fields and properties have no As
' clause, so they are Object and hold what the JSON deserializer produces. GetUser therefore calls
' ToString on UserID before parsing it as a Guid, and it copies CreatedDate as an Object.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class UserResult
    Private _firstName
    Private _lastName
    Private _UserID
    Private _CreatedDate

    <DataMember()> _
    Public Property FirstName()
        Get
            Return _firstName
        End Get
        Set(ByVal value)
            _firstName = value
        End Set
    End Property

    <DataMember()> _
    Public Property LastName()
        Get
            Return _lastName
        End Get
        Set(ByVal value)
            _lastName = value
        End Set
    End Property

    <DataMember()> _
    Public Property UserID()
        Get
            Return _UserID
        End Get
        Set(ByVal value)
            _UserID = value
        End Set
    End Property

    <DataMember()> _
    Public Property CreatedDate()
        Get
            Return _CreatedDate
        End Get
        Set(ByVal value)
            _CreatedDate = value
        End Set
    End Property

End Class
