' Data contract for the ping response; its single Boolean member c is the value PingWS returns.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class PingResult
    Private _Result As Boolean
    <DataMember()> _
    Public Property c() As Boolean
        Get
            Return _Result
        End Get
        Set(ByVal value As Boolean)
            _Result = value
        End Set
    End Property

End Class
