' Stand-in for the ERP client's adapters (Erp.Adapters.*). Customers come from customers.csv
' beside this assembly; what Update saves is written as text files in the folder "posted" beside
' it, one file a cash group and one a receipt with its lines.
Imports System.Globalization
Imports System.IO
Imports Erp.BO

Namespace Erp.Adapters
    ''' <summary>
    ''' The stand-in's own plumbing: the session that BOConnect finds through the launch object.
    ''' </summary>
    Public MustInherit Class AdapterBase
        Private ReadOnly launch As Ice.Lib.Framework.ILaunch
        Private session As Ice.Core.Session

        Friend Sub New(ByVal launch As Ice.Lib.Framework.ILaunch)
            Me.launch = launch
        End Sub

        Public Function BOConnect() As Boolean
            session = TryCast(launch.Session, Ice.Core.Session)
            Return session IsNot Nothing
        End Function

        Protected ReadOnly Property Company As String
            Get
                Return session.CompanyID
            End Get
        End Property

        Protected Shared ReadOnly Property ClientFolder As String
            Get
                Return Path.GetDirectoryName(GetType(AdapterBase).Assembly.Location)
            End Get
        End Property

        Protected Shared Function PostedFolder() As String
            Dim folder As String = Path.Combine(ClientFolder, "posted")
            Directory.CreateDirectory(folder)
            Return folder
        End Function

        Protected Shared Function PostedFile(ByVal ParamArray nameParts As String()) As String
            Return Path.Combine(PostedFolder(), String.Join("-", nameParts) & ".txt")
        End Function
    End Class

    Public Class CustomerAdapter
        Inherits AdapterBase

        Public ReadOnly Property CustomerData As New CustomerDataSet

        Public Sub New(ByVal launch As Ice.Lib.Framework.ILaunch)
            MyBase.New(launch)
        End Sub

        Public Function GetCustomer(ByVal custID As String) As Boolean
            CustomerData.Customer.Clear()
            For Each line As String In File.ReadAllLines(Path.Combine(ClientFolder, "customers.csv")).Skip(1)
                Dim fields As String() = line.Split(","c)
                If fields.Length = 3 AndAlso fields(0) = Company AndAlso fields(1) = custID Then
                    CustomerData.Customer.Add(New CustomerDataSet.CustomerRow With {.Company = fields(0), .CustID = fields(1), .CustNum = CInt(fields(2))})
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

    Public Class CashGrpAdapter
        Inherits AdapterBase

        Public ReadOnly Property CashGrpData As New CashGrpDataSet

        Public Sub New(ByVal launch As Ice.Lib.Framework.ILaunch)
            MyBase.New(launch)
        End Sub

        Public Function GetNewCashGrp() As Boolean
            CashGrpData.CashGrp.Add(New CashGrpDataSet.CashGrpRow With {.Company = Company})
            Return True
        End Function

        Public Sub Update()
            For Each row As CashGrpDataSet.CashGrpRow In CashGrpData.CashGrp.Where(Function(r) Not r.Saved)
                Dim fileName As String = PostedFile("CashGrp", row.Company, row.GroupID)
                If File.Exists(fileName) Then
                    Throw New InvalidOperationException("Cash group " & row.GroupID & ": duplicate entry for company " & row.Company)
                End If
                File.WriteAllText(fileName, "GroupID=" & row.GroupID & vbCrLf & "BankAcctID=" & row.BankAcctID & vbCrLf)
                row.Saved = True
            Next
        End Sub

        Public Sub LeaveCashGrp(ByVal groupID As String)
            CashGrpData.CashGrp.RemoveAll(Function(r) r.GroupID = groupID)
        End Sub
    End Class

    Public Class CashRecAdapter
        Inherits AdapterBase

        Public ReadOnly Property CashRecData As New CashRecDataSet

        Public Sub New(ByVal launch As Ice.Lib.Framework.ILaunch)
            MyBase.New(launch)
        End Sub

        Public Function GetNewCashHeadType(ByVal groupID As String, ByVal tranType As String) As Boolean
            Dim saved As Integer = Directory.GetFiles(PostedFolder(), "CashRec-" & Company & "-" & groupID & "-*.txt").Length
            Dim pending As Integer = CashRecData.CashHead.Where(Function(h) h.GroupID = groupID).Count()
            CashRecData.CashHead.Add(New CashRecDataSet.CashHeadRow With {.Company = Company, .GroupID = groupID, .HeadNum = saved + pending + 1, .TranType = tranType})
            Return True
        End Function

        Public Sub GetNewCashDtl(ByVal groupID As String, ByVal headNum As Integer, ByVal invoiceNum As String)
            If String.IsNullOrWhiteSpace(invoiceNum) Then
                Throw New Ice.BLException("Invoice number is required for receipt " & groupID & "/" & headNum & ".")
            End If
            CashRecData.CashDtl.Add(New CashRecDataSet.CashDtlRow With {.GroupID = groupID, .HeadNum = headNum, .InvoiceNum = invoiceNum})
        End Sub

        Public Sub Update()
            For Each head As CashRecDataSet.CashHeadRow In CashRecData.CashHead
                Dim text As New System.Text.StringBuilder(String.Format(CultureInfo.InvariantCulture,
                    "GroupID={0}{13}HeadNum={1}{13}TranType={2}{13}CustID={3}{13}CustNum={4}{13}DocTranAmt={5}{13}ReceiptAmt={6}{13}" &
                    "TranDate={7:yyyy-MM-dd}{13}ReceiptDate={8:yyyy-MM-dd}{13}CurrencyCode={9}{13}ReceiptCurrencyCode={10}{13}CheckRef={11}{13}OnAccount={12}{13}",
                    head.GroupID, head.HeadNum, head.TranType, head.CustID, head.CustNum, head.DocTranAmt, head.ReceiptAmt,
                    head.TranDate, head.ReceiptDate, head.CurrencyCode, head.ReceiptCurrencyCode, head.CheckRef, head.OnAccount, Environment.NewLine))
                For Each dtl As CashRecDataSet.CashDtlRow In CashRecData.CashDtl.Where(Function(d) d.GroupID = head.GroupID AndAlso d.HeadNum = head.HeadNum)
                    text.AppendLine(String.Format(CultureInfo.InvariantCulture, "CashDtl={0}|{1:yyyy-MM-dd}|{2}", dtl.InvoiceNum, dtl.ApplyDate, dtl.DocTranAmt))
                Next
                File.WriteAllText(PostedFile("CashRec", head.Company, head.GroupID, head.HeadNum.ToString()), text.ToString())
            Next
        End Sub
    End Class
End Namespace
