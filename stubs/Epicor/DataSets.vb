' Stand-in for the ERP client's business-object data sets (Erp.BO.*): each table is a list of
' rows with the columns that the webhook service fills.
Namespace Erp.BO
    Public Class CustomerDataSet
        Public ReadOnly Property Customer As New List(Of CustomerRow)

        Public Class CustomerRow
            Friend Property Company As String
            Friend Property CustID As String
            Public Property CustNum As Integer
        End Class
    End Class

    Public Class CashGrpDataSet
        Public ReadOnly Property CashGrp As New List(Of CashGrpRow)

        Public Class CashGrpRow
            Friend Property Company As String
            Public Property GroupID As String
            Public Property BankAcctID As String
            Friend Saved As Boolean
        End Class
    End Class

    Public Class CashRecDataSet
        Public ReadOnly Property CashHead As New List(Of CashHeadRow)
        Public ReadOnly Property CashDtl As New List(Of CashDtlRow)

        Public Class CashHeadRow
            Friend Property Company As String
            Public Property GroupID As String
            Public Property HeadNum As Integer
            Friend Property TranType As String
            Public Property CustID As String
            Public Property CustNum As Integer
            Public Property DocTranAmt As Decimal
            Public Property ReceiptAmt As Decimal
            Public Property TranDate As Date
            Public Property ReceiptDate As Date
            Public Property CurrencyCode As String
            Public Property ReceiptCurrencyCode As String
            Public Property CheckRef As String
            Public Property OnAccount As Boolean
        End Class

        Public Class CashDtlRow
            Friend Property GroupID As String
            Friend Property HeadNum As Integer
            Friend Property InvoiceNum As String
            Public Property ApplyDate As Date
            Public Property DocTranAmt As Decimal
        End Class
    End Class
End Namespace
