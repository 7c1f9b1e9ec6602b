Imports System.Runtime.Serialization

''' <summary>
''' Only members marked DataMember are read from or written to JSON, and each JSON key is the
''' property name, so renaming a property breaks existing senders.
''' </summary>
<DataContract()>
Public Class PaymentSendDetails

    ''' <summary>
    ''' A member missing from the request keeps its default: Nothing for strings and nullable
    ''' amounts, zero for AmountToApply, DateTime.MinValue for InvoiceDate.
    ''' </summary>
    <DataMember()>
    Public Property InvoiceToPay As String

    ''' <summary>
    ''' Amount to be applied to this particular invoice.
    ''' </summary>
    <DataMember()>
    Public Property AmountToApply As Decimal

    ''' <summary>
    ''' Date the invoice was posted.
    ''' </summary>
    <DataMember()>
    Public Property InvoiceDate As DateTime

    ''' <summary>
    ''' Customer supplied PO number. 
    ''' </summary>
    <DataMember()>
    Public Property CustomerPO As String

    ''' <summary>
    ''' This is the customer record that received the invoice.
    ''' </summary>
    <DataMember()>
    Public Property BilledToCustomer As String

    ''' <summary>
    ''' This is the customer we are collecting money for.
    ''' </summary>
    <DataMember()>
    Public Property SoldToCustomer As String

    ''' <summary>
    ''' Key required for payment submission. All information necessary to pass
    ''' to application will be located in this key.
    ''' </summary>
    <DataMember()>
    Public Property InvoiceKey As String

    ''' <summary>
    ''' If not null, then please post a surcharge to the customer's account with this amount.
    ''' </summary>
    <DataMember()>
    Public Property SurchargeFee As Decimal?

    ''' <summary>
    ''' The reference number for the surchage. This should help your
    ''' customers identify the surcharge in your system.
    ''' </summary>
    <DataMember()>
    Public Property SurchargeReferenceNumber As String

    ''' <summary>
    ''' This is the message that you want to post to the customer's ledger card.
    ''' </summary>
    <DataMember()>
    Public Property SurchargeMessage As String

    ''' <summary>
    ''' The percentage of the surcharge. This is only for informational purposes.
    ''' </summary>
    <DataMember()>
    Public Property SurchargeFeePercentage As Decimal?
    ''' <summary>
    ''' UDF1 through UDF10 each keep their own JSON key, so folding them into a list would change
    ''' the expected body.
    ''' </summary>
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
