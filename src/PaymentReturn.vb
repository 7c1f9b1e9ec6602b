' Carries a service call's outcome: a success flag plus message text.
Imports System.Runtime.Serialization

<DataContract()>
Public Class PaymentReturn
    <DataMember()>
    Public Property Result As Boolean

    <DataMember()>
    Public Property Value As String

End Class
