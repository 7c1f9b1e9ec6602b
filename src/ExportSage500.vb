' Writes an approved payment and its invoice applications as rows of the stgATApprovedPayments
' table in SQL Server, over one connection that the constructor opens from a configured connection
' string. The constructor must leave exportReady True before exportPayments is called.
' exportPayments checks the header, reads the table's schema to decide which optional columns to
' include, and builds one parameterized INSERT. It runs that INSERT once per invoice, plus once
' for any unapplied remainder. Every inserted row is first stamped with a session-specific
' negative status, and all of them are released in one final UPDATE; the connection stays open
' until Dispose closes it.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Text

Public Class ExportSage500
    Implements IDisposable

    ''' <summary>
    ''' Set by the constructor from the connection state after Open; createForUnappliedAmt is stored
    ''' only when this is True.
    ''' </summary>
    Public exportReady As Boolean = False

    ''' <summary>
    ''' Single connection shared by both SQL commands in exportPayments; it is opened in the
    ''' constructor and released only by Dispose.
    ''' </summary>
    Private _moConnect As New System.Data.SqlClient.SqlConnection
    Private sqlServer As String
    Private sqlUser As String
    Private sqlPassword As String
    Private sqlDatabase As String
    ''' <summary>
    ''' When True, an extra row is written for the unapplied part of the payment if the invoice
    ''' amounts leave a positive remainder; a payment with no details gets that row whatever this
    ''' flag holds.
    ''' </summary>
    Private createForUnappliedAmt As Boolean
    Private oCommon As New Common()


    Public Sub New(ByRef _Payment As PaymentSend, ByVal createLineForUnappliedAmt As Boolean)

        ' Closing first keeps ConnectionString assignable, since SqlConnection refuses a new
        ' connection string while it is open.
        If _moConnect.State = ConnectionState.Open Then
            _moConnect.Close()
        End If
        ' The configured ConnectionString value is passed through oCommon.DecryptInfo and the
        ' result becomes the connection string; a missing key reaches DecryptInfo as an empty
        ' string because safeAppSettings never returns Nothing.
        _moConnect.ConnectionString = oCommon.DecryptInfo(Me.safeAppSettings("ConnectionString"), "YOUR-DECRYPTION-KEY")
        _moConnect.Open()
        exportReady = (_moConnect.State = ConnectionState.Open)

        If exportReady Then
            createForUnappliedAmt = createLineForUnappliedAmt
        End If

    End Sub

    Public Function exportPayments(ByRef _Payment As PaymentSend, ByRef _PmtReturn As PaymentReturn) As Boolean

        WebhookService.sendMessageToSocket("Start of exportPayment")

        Dim sbErr As New StringBuilder
        ' Company is the only required header field; each missing name is added with a trailing
        ' comma, and the message drops the last character, so "Company," is reported as "Company".
        If IsNothing(_Payment.Company) OrElse _Payment.Company.ToString = "" Then
            sbErr.Append("Company,")
        End If
        If sbErr.Length > 0 Then
            WebhookService.sendMessageToSocket("Required Header fields missing")
            _PmtReturn.Result = False
            _PmtReturn.Value = "Error Code 1233AF: Required Header fields missing: " & sbErr.ToString().Substring(0, sbErr.ToString().Length - 1)
            Return False
        End If

        'Write the DTL record and update the process status
        WebhookService.sendMessageToSocket("Creating data table for stgATApprovedPayments")
        ' TOP 0 returns no rows, so Fill loads only the table's column schema; it is used to test
        ' whether the optional ProcAcctType and ProcAcctID columns exist, letting the same code
        ' serve tables with or without them.
        Dim Adpt As New Data.SqlClient.SqlDataAdapter("SELECT TOP 0 * FROM stgATApprovedPayments", _moConnect)
        Dim stgApprovedPmts As New DataTable
        Adpt.Fill(stgApprovedPmts)
        WebhookService.sendMessageToSocket("Filled data table for stgATApprovedPayments")
        Dim sbSql As New StringBuilder("INSERT INTO [dbo].[stgATApprovedPayments]")
        sbSql.Append(vbCrLf)
        sbSql.Append("        ([PmtID], [Customer], [Company], [PmtDate], [PmtMethod], [BankAccount], [PmtAmount], [Currency], [WHParameter1], [WHParameter2],")
        sbSql.Append(vbCrLf)
        sbSql.Append("         [WHParameter3], [WHParameter4], [WHParameter5], [WHParameter6], [WHParameter7], [WHParameter8], [WHParameter9], [WHParameter10], [ProcessStatus],")
        sbSql.Append(vbCrLf)
        sbSql.Append("         [InvoiceToPay], [AmountToApply], [InvoiceDate], [CustomerPO], [BilledToCustomer], [SoldToCustomer]")
        sbSql.Append(vbCrLf)
        sbSql.Append("         ")
        ' The column list, the VALUES list and the parameter block each test the same two columns;
        ' they must stay in step, or the INSERT would name a parameter that was never added or a
        ' column with no value.
        If stgApprovedPmts.Columns.Contains("ProcAcctType") Then
            sbSql.Append(", [ProcAcctType]")
            sbSql.Append(vbCrLf)
        End If
        If stgApprovedPmts.Columns.Contains("ProcAcctID") Then
            sbSql.Append(", [ProcAcctID]")
            sbSql.Append(vbCrLf)
        End If
        sbSql.Append(", [InvoiceKey])")
        sbSql.Append(vbCrLf)

        sbSql.Append(" VALUES (@PmtID, @Customer, @Company, @PmtDate, @PmtMethod, @BankAccount, @PmtAmount, @Currency, @WHParameter1, @WHParameter2,")
        sbSql.Append(vbCrLf)
        ' ProcessStatus is not a parameter: each row is stamped with minus the server session id
        ' (session 57 gives -57), marking it as belonging to this connection until the UPDATE at
        ' the end.
        sbSql.Append("         @WHParameter3, @WHParameter4, @WHParameter5, @WHParameter6, @WHParameter7, @WHParameter8, @WHParameter9, @WHParameter10, (-1 * @@SPID), ")
        sbSql.Append(vbCrLf)
        sbSql.Append("         @InvoiceToPay, @AmountToApply, @InvoiceDate, @CustomerPO, @BilledToCustomer, @SoldToCustomer")
        sbSql.Append(vbCrLf)
        If stgApprovedPmts.Columns.Contains("ProcAcctType") Then
            sbSql.Append(", @ProcAcctType")
            sbSql.Append(vbCrLf)
        End If
        If stgApprovedPmts.Columns.Contains("ProcAcctID") Then
            sbSql.Append(", @ProcAcctID")
            sbSql.Append(vbCrLf)
        End If
        sbSql.Append("         , @InvoiceKey)")
        sbSql.Append(vbCrLf)
        WebhookService.sendMessageToSocket("Insert command: " & sbSql.ToString())

        Dim sqlCmd As New System.Data.SqlClient.SqlCommand(sbSql.ToString, _moConnect)
        ' Header parameters are set once and shared by every row; safeToString turns Nothing into
        ' an empty string, so these columns receive empty strings rather than NULL.
        sqlCmd.Parameters.Add("@PmtID", SqlDbType.NVarChar)
        sqlCmd.Parameters("@PmtID").Value = Me.safeToString(_Payment.PmtID)
        sqlCmd.Parameters.Add("@Customer", SqlDbType.NVarChar)
        sqlCmd.Parameters("@Customer").Value = Me.safeToString(_Payment.Customer)
        sqlCmd.Parameters.Add("@Company", SqlDbType.NVarChar)
        sqlCmd.Parameters("@Company").Value = Me.safeToString(_Payment.Company)
        sqlCmd.Parameters.Add("@PmtDate", SqlDbType.DateTime)
        sqlCmd.Parameters("@PmtDate").Value = _Payment.PmtDate
        sqlCmd.Parameters.Add("@PmtMethod", SqlDbType.NVarChar)
        sqlCmd.Parameters("@PmtMethod").Value = Me.safeToString(_Payment.PmtMethod)
        sqlCmd.Parameters.Add("@BankAccount", SqlDbType.NVarChar)
        sqlCmd.Parameters("@BankAccount").Value = Me.safeToString(_Payment.BankAccount)
        sqlCmd.Parameters.Add("@PmtAmount", SqlDbType.Decimal)
        sqlCmd.Parameters("@PmtAmount").Value = Me.safeToDecimal(_Payment.PmtAmount)
        sqlCmd.Parameters.Add("@Currency", SqlDbType.NVarChar)
        sqlCmd.Parameters("@Currency").Value = Me.safeToString(_Payment.Currency)
        sqlCmd.Parameters.Add("@WHParameter1", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter1").Value = Me.safeToString(_Payment.WHParameter1)
        sqlCmd.Parameters.Add("@WHParameter2", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter2").Value = Me.safeToString(_Payment.WHParameter2)
        sqlCmd.Parameters.Add("@WHParameter3", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter3").Value = Me.safeToString(_Payment.WHParameter3)
        sqlCmd.Parameters.Add("@WHParameter4", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter4").Value = Me.safeToString(_Payment.WHParameter4)
        sqlCmd.Parameters.Add("@WHParameter5", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter5").Value = Me.safeToString(_Payment.WHParameter5)
        sqlCmd.Parameters.Add("@WHParameter6", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter6").Value = Me.safeToString(_Payment.WHParameter6)
        sqlCmd.Parameters.Add("@WHParameter7", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter7").Value = Me.safeToString(_Payment.WHParameter7)
        sqlCmd.Parameters.Add("@WHParameter8", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter8").Value = Me.safeToString(_Payment.WHParameter8)
        sqlCmd.Parameters.Add("@WHParameter9", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter9").Value = Me.safeToString(_Payment.WHParameter9)
        sqlCmd.Parameters.Add("@WHParameter10", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter10").Value = Me.safeToString(_Payment.WHParameter10)
        If stgApprovedPmts.Columns.Contains("ProcAcctType") Then
            sqlCmd.Parameters.Add("@ProcAcctType", SqlDbType.NVarChar)
            sqlCmd.Parameters("@ProcAcctType").Value = Me.safeToString(_Payment.ProcAcctType)
        End If
        If stgApprovedPmts.Columns.Contains("ProcAcctID") Then
            sqlCmd.Parameters.Add("@ProcAcctID", SqlDbType.NVarChar)
            sqlCmd.Parameters("@ProcAcctID").Value = Me.safeToString(_Payment.ProcAcctID)
        End If
        ' Invoice-level parameters are added without values; they are filled per row in the loop
        ' or the remainder block, and the same command is executed again each time.
        sqlCmd.Parameters.Add("@InvoiceToPay", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@AmountToApply", SqlDbType.Decimal)
        sqlCmd.Parameters.Add("@InvoiceDate", SqlDbType.DateTime)
        sqlCmd.Parameters.Add("@CustomerPO", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@BilledToCustomer", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@SoldToCustomer", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@InvoiceKey", SqlDbType.NVarChar)

        'write the data
        Dim paymentRemainder As Decimal = _Payment.PmtAmount
        Dim hasDetails As Boolean = False
        If Not _Payment.PmtDetails Is Nothing AndAlso _Payment.PmtDetails.Count > 0 Then
            WebhookService.sendMessageToSocket("Processing Payment details")
            For Each invoice As PaymentSendDetails In _Payment.PmtDetails
                sqlCmd.Parameters("@InvoiceToPay").Value = Me.safeToString(invoice.InvoiceToPay)
                sqlCmd.Parameters("@AmountToApply").Value = Me.safeToDecimal(invoice.AmountToApply)
                ' Any year up to 1900, including an unset Date whose year is 1, is replaced by the
                ' 1900 fallback, which SQL Server datetime can store while year 1 lies below its
                ' 1753 lower bound.
                If invoice.InvoiceDate.Year > 1900 Then
                    sqlCmd.Parameters("@InvoiceDate").Value = invoice.InvoiceDate
                Else
                    sqlCmd.Parameters("@InvoiceDate").Value = "01/01/1900"
                End If
                sqlCmd.Parameters("@CustomerPO").Value = Me.safeToString(invoice.CustomerPO)
                sqlCmd.Parameters("@BilledToCustomer").Value = Me.safeToString(invoice.BilledToCustomer)
                sqlCmd.Parameters("@SoldToCustomer").Value = Me.safeToString(invoice.SoldToCustomer)
                sqlCmd.Parameters("@InvoiceKey").Value = Me.safeToString(invoice.InvoiceKey)
                ' One row per invoice; if an insert throws, the rows already written keep their
                ' negative status because the status UPDATE is never reached.
                sqlCmd.ExecuteNonQuery()
                paymentRemainder -= invoice.AmountToApply
            Next
            hasDetails = True
        End If
        ' Runs when the flag is set and something is left over, or whenever there are no details,
        ' so every payment gets at least one row. With no details, the remainder is the whole
        ' PmtAmount. The row carries empty invoice fields.
        If (createForUnappliedAmt AndAlso paymentRemainder > 0) OrElse (Not hasDetails) Then
            WebhookService.sendMessageToSocket("Processing Unapplied amounts")
            sqlCmd.Parameters("@InvoiceToPay").Value = ""
            sqlCmd.Parameters("@AmountToApply").Value = Me.safeToDecimal(paymentRemainder)
            sqlCmd.Parameters("@InvoiceDate").Value = "01/01/1900"
            sqlCmd.Parameters("@CustomerPO").Value = ""
            sqlCmd.Parameters("@BilledToCustomer").Value = ""
            sqlCmd.Parameters("@SoldToCustomer").Value = ""
            sqlCmd.Parameters("@InvoiceKey").Value = ""
            sqlCmd.ExecuteNonQuery()
        End If
        ' Update Status
        Dim sqlCmd1 As New Data.SqlClient.SqlCommand("UPDATE [dbo].[stgATApprovedPayments] SET ProcessStatus = 0 WHERE ProcessStatus = -1 * @@SPID", _moConnect)
        WebhookService.sendMessageToSocket("Update Process Status")
        sqlCmd1.ExecuteNonQuery()

        WebhookService.sendMessageToSocket("Export SQL End")

        ' Returns True once all rows are inserted and released; SQL errors are not caught in this
        ' method and reach the caller.
        Return True

    End Function

    ''' <summary>
    ''' A missing key and any exception from reading configuration both yield an empty string, so
    ''' callers compare with "" without a Nothing check.
    ''' </summary>
    Private Function safeAppSettings(ByRef appKey As String) As String
        Dim tryValue As String
        Try
            tryValue = System.Configuration.ConfigurationManager.AppSettings(appKey)
        Catch ex As Exception
            tryValue = ""
        End Try
        If IsNothing(tryValue) Then
            tryValue = ""
        End If
        Return tryValue
    End Function

    ''' <summary>
    ''' Only actual String values pass through; Nothing and any other type, such as a number, become
    ''' an empty string, because TryCast yields Nothing for non-strings.
    ''' </summary>
    Private Function safeToString(ByVal checkThis As Object) As String
        If checkThis Is Nothing Then Return ""
        Return If(TryCast(checkThis, String), "")
    End Function

    ''' <summary>
    ''' Nothing and any value Convert.ToDecimal rejects both become 0, so an unreadable amount is
    ''' written as 0 instead of failing the insert; for example "abc" gives 0.
    ''' </summary>
    Private Function safeToDecimal(ByVal checkThis As Object) As Decimal
        If checkThis Is Nothing Then Return 0
        Try
            Return Convert.ToDecimal(checkThis)
        Catch ex As Exception
            Return 0
        End Try
    End Function


#Region "IDisposable Support"
    ''' <summary>
    ''' Guards Dispose(Boolean) so the connection is closed and disposed at most once; it is set
    ''' even when disposing is False.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Errors from closing or disposing the connection are swallowed, so Dispose does
                ' not throw.
                Try
                    If _moConnect.State <> ConnectionState.Closed Then
                        _moConnect.Close()
                    End If
                    _moConnect.Dispose()
                Catch ex As Exception

                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
