Imports System.Runtime.Serialization

''' <summary>
''' Wraps one UserResult in a data contract, so it can be serialized through the property a.
''' </summary>
<DataContract()> _
 Public Class AddUserResult

    Private _Result As UserResult
    ''' <summary>
    ''' The serialized member takes its name "a" from the property, not from the backing field.
    ''' </summary>
    <DataMember()> _
     Public Property a() As UserResult
        Get
            Return _Result
        End Get
        Set(ByVal value As UserResult)
            _Result = value
        End Set
    End Property
End Class
