' Carries one incoming payment as a data contract: identifiers, date, method, bank account, amount
' and currency, processor account fields, ten WHParameter and ten UDF text slots, an optional
' surcharge total and a list of detail lines. Only members marked DataMember are serialized, and
' each goes under its property name.
Imports System.Runtime.Serialization

<DataContract()>
Public Class PaymentSend
    ''' <summary>
    ''' Unique ID from Sending Company
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember()>
    Public Property PmtID As String
    <DataMember()>
    Public Property Customer As String
    <DataMember()>
    Public Property Company As String
    <DataMember()>
    Public Property PmtDate As Date
    <DataMember()>
    Public Property PmtMethod As String
    <DataMember()>
    Public Property BankAccount As String

    ''' <summary>
    ''' Decimal keeps the amount exact in base ten and avoids the rounding that Double would add.
    ''' </summary>
    <DataMember()>
    Public Property PmtAmount As Decimal
    <DataMember()>
    Public Property Currency As String

    <DataMember()>
    Public Property ProcAcctType As String
    <DataMember()>
    Public Property ProcAcctID As String

    <DataMember()>
    Public Property WHParameter1 As String
    <DataMember()>
    Public Property WHParameter2 As String
    <DataMember()>
    Public Property WHParameter3 As String
    <DataMember()>
    Public Property WHParameter4 As String
    <DataMember()>
    Public Property WHParameter5 As String
    <DataMember()>
    Public Property WHParameter6 As String
    <DataMember()>
    Public Property WHParameter7 As String
    <DataMember()>
    Public Property WHParameter8 As String
    <DataMember()>
    Public Property WHParameter9 As String
    <DataMember()>
    Public Property WHParameter10 As String

    ''' <summary>
    ''' Nullable, so a payment sent without a surcharge stays Nothing rather than reading as zero.
    ''' </summary>
    <DataMember()>
    Public Property TotalSurchargeAmount As Nullable(Of Decimal)

    ''' <summary>
    ''' Stays Nothing when the sender omits the member, because data contract deserialization does
    ''' not run constructors or initializers; readers should check it before iterating.
    ''' </summary>
    <DataMember()>
    Public Property PmtDetails As List(Of PaymentSendDetails)

    <DataMember()>
    Public Property UDF1 As String
    <DataMember()>
    Public Property UDF2 As String
    <DataMember()>
    Public Property UDF3 As String
    <DataMember()>
    Public Property UDF4 As String
    <DataMember()>
    Public Property UDF5 As String
    <DataMember()>
    Public Property UDF6 As String
    <DataMember()>
    Public Property UDF7 As String
    <DataMember()>
    Public Property UDF8 As String
    <DataMember()>
    Public Property UDF9 As String
    <DataMember()>
    Public Property UDF10 As String


End Class
