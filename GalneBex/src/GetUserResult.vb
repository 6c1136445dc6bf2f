' Data contract for the user-lookup response; its single member b carries the UserResult that
' GetUser reads.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class GetUserResult
    'Properties
    Private _Result As UserResult
    <DataMember()> _
    Public Property b() As UserResult
        Get
            Return _Result
        End Get
        Set(ByVal value As UserResult)
            _Result = value
        End Set
    End Property
End Class
