' Inserts one approved payment into the stgLSApprovedPayments staging table over a SQL Server
' connection that the constructor opens and Dispose closes. exportPayments checks that Company is
' set and reads the table's columns to decide whether the optional ProcAcctType and ProcAcctID
' columns are written. It then builds one parameterised INSERT and runs it once per invoice
' detail, plus one unapplied line when there are no details or when the constructor flag asks for
' it. Each row is written with the connection's negative session id as ProcessStatus, and a final
' UPDATE sets those rows to 0. The constructor must therefore succeed before exportPayments is
' called.
Imports Ice.Lib
Imports System
Imports System.Configuration

Public Class ExportSQL
    Implements IDisposable 'pick up standard Dispose() methods from .Net framework

    ''' <summary>
    ''' Set by the constructor from the connection state; exportPayments does not read it, so
    ''' callers check it before exporting.
    ''' </summary>
    Public exportReady As Boolean = False
    Private _moConnect As New SqlClient.SqlConnection
    Dim sqlServer As String
    Dim sqlUser As String
    Dim sqlPassword As String
    Dim sqlDatabase As String
    ''' <summary>
    ''' Set only when the connection opened. When True, a payment whose details do not use up the
    ''' whole payment amount gets an extra row for the remainder.
    ''' </summary>
    Dim createForUnappliedAmt As Boolean
    Dim oCommon As New Common
    Private disposedValue As Boolean 'to detect redundant calls


    ''' <summary>
    ''' Opens the connection and records the unapplied-amount flag; the payment argument is not used
    ''' here.
    ''' </summary>
    Public Sub New(ByRef _Payment As PaymentSend, createLineForUnappliedAmt As Boolean)

        If _moConnect.State = ConnectionState.Open Then
            _moConnect.Close()
        End If

        ' The "ConnectionString" app setting is stored encrypted and is decrypted with
        ' Common.DecryptInfo. A missing setting reaches DecryptInfo as an empty string, through
        ' safeAppSettings.
        _moConnect.ConnectionString = oCommon.DecryptInfo(safeAppSettings("ConnectionString"), "YOUR_ENCRYPTION_KEY")
        _moConnect.Open()
        exportReady = _moConnect.State = ConnectionState.Open 'Other portions check this property
        If exportReady Then
            createForUnappliedAmt = createLineForUnappliedAmt
        End If

    End Sub

    ''' <summary>
    ''' Returns False with an error in _PmtReturn only when Company is missing; otherwise it returns
    ''' True after all rows are inserted and marked. SQL errors are not caught here and pass to the
    ''' caller.
    ''' </summary>
    Public Function exportPayments(ByRef _Payment As PaymentSend, ByRef _PmtReturn As PaymentReturn) As Boolean
        WebhookService.sendMessageToSocket("Start of exportPayment")
        Dim CheckRequired As New System.Text.StringBuilder
        ' Company is the only required header field. Missing names are collected comma-separated,
        ' so more checks can append to the same builder.
        If IsNothing(_Payment.Company) OrElse _Payment.Company.ToString = "" Then
            CheckRequired.Append("Company,")
        End If
        If CheckRequired.Length() > 0 Then
            WebhookService.sendMessageToSocket("Required Header fields missing")
            _PmtReturn.Result = False
            ' Drops the trailing comma, so "Company," is reported as "Company".
            _PmtReturn.Value = "Error Code 1233AF: Required Header fields missing: " & CheckRequired.ToString.Substring(0, CheckRequired.ToString.Length - 1)
            Return False
        End If

        WebhookService.sendMessageToSocket("Creating data table for stgLSApprovedPayments")
        'We load the columns and data type here based on what the schema is set up for.
        Dim adapter As New SqlClient.SqlDataAdapter("SELECT TOP 0 * FROM stgLSApprovedPayments", _moConnect)
        ' TOP 0 returns no rows, so columnsTable holds only the table's schema and is used to test
        ' which optional columns exist.
        Dim columnsTable As New DataTable
        'Load and fill your adapter like any normal dataset
        adapter.Fill(columnsTable)
        WebhookService.sendMessageToSocket("Filled data table for stgLSApprovedPayments")
        'use StringBuilder to build SQL command string
        Dim insertCommand As New System.Text.StringBuilder("INSERT INTO [dbo].[stgLSApprovedPayments]")
        insertCommand.Append(vbNewLine)
        insertCommand.Append("        ([PmtID], [Customer], [Company], [PmtDate], [PmtMethod], [BankAccount], [PmtAmount], [Currency], [WHParameter1], [WHParameter2],")
        insertCommand.Append(vbNewLine)
        insertCommand.Append("         [WHParameter3], [WHParameter4], [WHParameter5], [WHParameter6], [WHParameter7], [WHParameter8], [WHParameter9], [WHParameter10], [ProcessStatus], [TotalSurchargeAmount],")
        insertCommand.Append(vbNewLine)
        insertCommand.Append("         [CustUDF1], [CustUDF2], [CustUDF3], [CustUDF4], [CustUDF5], [CustUDF6], [CustUDF7], [CustUDF8], [CustUDF9], [CustUDF10],")
        insertCommand.Append(vbNewLine)
        insertCommand.Append("         [InvoiceToPay], [AmountToApply], [InvoiceDate], [CustomerPO], [BilledToCustomer], [SoldToCustomer], [SurchargeFee], [SurchargeFeePercentage], [SurchargeMessage], [SurchargeReferenceNumber],")
        insertCommand.Append(vbNewLine)
        insertCommand.Append("         [InvcUDF1], [InvcUDF2], [InvcUDF3], [InvcUDF4], [InvcUDF5], [InvcUDF6], [InvcUDF7], [InvcUDF8], [InvcUDF9], [InvcUDF10]")
        insertCommand.Append(vbNewLine)
        insertCommand.Append("         ")
        ' ProcAcctType and ProcAcctID are written only if the staging table has them. The same
        ' Contains checks guard the column list, the VALUES list and the parameter setup, so the
        ' three stay aligned.
        If (columnsTable.Columns.Contains("ProcAcctType")) Then
            insertCommand.Append(", [ProcAcctType]")
            insertCommand.Append(vbNewLine)
        End If
        If (columnsTable.Columns.Contains("ProcAcctID")) Then
            insertCommand.Append(", [ProcAcctID]")
            insertCommand.Append(vbNewLine)
        End If
        insertCommand.Append(", [InvoiceKey])")
        insertCommand.Append(vbNewLine)
        insertCommand.Append(" VALUES (@PmtID, @Customer, @Company, @PmtDate, @PmtMethod, @BankAccount, @PmtAmount, @Currency, @WHParameter1, @WHParameter2,")
        insertCommand.Append(vbNewLine)
        ' ProcessStatus is not a parameter. Each row gets the negative of this connection's
        ' session id (session 57 gives -57), which tags the rows from this call until the UPDATE
        ' at the end.
        insertCommand.Append("         @WHParameter3, @WHParameter4, @WHParameter5, @WHParameter6, @WHParameter7, @WHParameter8, @WHParameter9, @WHParameter10, (-1 * @@SPID), @TotalSurchargeAmount,")
        insertCommand.Append(vbNewLine)
        insertCommand.Append("         @CustUDF1, @CustUDF2, @CustUDF3, @CustUDF4, @CustUDF5, @CustUDF6, @CustUDF7, @CustUDF8, @CustUDF9, @CustUDF10,")
        insertCommand.Append(vbNewLine)
        insertCommand.Append("         @InvoiceToPay, @AmountToApply, @InvoiceDate, @CustomerPO, @BilledToCustomer, @SoldToCustomer, @SurchargeFee, @SurchargeFeePercentage, @SurchargeMessage, @SurchargeReferenceNumber,")
        insertCommand.Append(vbNewLine)
        insertCommand.Append("         @InvcUDF1, @InvcUDF2, @InvcUDF3, @InvcUDF4, @InvcUDF5, @InvcUDF6, @InvcUDF7, @InvcUDF8, @InvcUDF9, @InvcUDF10")
        insertCommand.Append(vbNewLine)
        If (columnsTable.Columns.Contains("ProcAcctType")) Then
            insertCommand.Append(", @ProcAcctType")
            insertCommand.Append(vbNewLine)
        End If
        If (columnsTable.Columns.Contains("ProcAcctID")) Then
            insertCommand.Append(", @ProcAcctID")
            insertCommand.Append(vbNewLine)
        End If
        insertCommand.Append("         , @InvoiceKey)")
        insertCommand.Append(vbNewLine)
        WebhookService.sendMessageToSocket("Insert command: " & insertCommand.ToString)
        ' construct the SQL object and set it up with our connection and command string
        Dim sqlCmd As New SqlClient.SqlCommand(insertCommand.ToString, _moConnect)
        ' Header parameters are set once and reused unchanged for every row that this payment
        ' inserts.
        sqlCmd.Parameters.Add("@PmtID", SqlDbType.NVarChar)
        sqlCmd.Parameters("@PmtID").Value = safeToString(_Payment.PmtID)
        sqlCmd.Parameters.Add("@Customer", SqlDbType.NVarChar)
        sqlCmd.Parameters("@Customer").Value = safeToString(_Payment.Customer)
        sqlCmd.Parameters.Add("@Company", SqlDbType.NVarChar)
        sqlCmd.Parameters("@Company").Value = safeToString(_Payment.Company)
        sqlCmd.Parameters.Add("@PmtDate", SqlDbType.DateTime)
        sqlCmd.Parameters("@PmtDate").Value = _Payment.PmtDate
        sqlCmd.Parameters.Add("@PmtMethod", SqlDbType.NVarChar)
        sqlCmd.Parameters("@PmtMethod").Value = safeToString(_Payment.PmtMethod)
        sqlCmd.Parameters.Add("@BankAccount", SqlDbType.NVarChar)
        sqlCmd.Parameters("@BankAccount").Value = safeToString(_Payment.BankAccount)
        sqlCmd.Parameters.Add("@PmtAmount", SqlDbType.Decimal)
        ' Amounts go through safeToDecimal, so a value that cannot convert is written as 0 instead
        ' of failing.
        sqlCmd.Parameters("@PmtAmount").Value = safeToDecimal(_Payment.PmtAmount)
        sqlCmd.Parameters.Add("@Currency", SqlDbType.NVarChar)
        sqlCmd.Parameters("@Currency").Value = safeToString(_Payment.Currency)
        sqlCmd.Parameters.Add("@WHParameter1", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter1").Value = safeToString(_Payment.WHParameter1)
        sqlCmd.Parameters.Add("@WHParameter2", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter2").Value = safeToString(_Payment.WHParameter2)
        sqlCmd.Parameters.Add("@WHParameter3", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter3").Value = safeToString(_Payment.WHParameter3)
        sqlCmd.Parameters.Add("@WHParameter4", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter4").Value = safeToString(_Payment.WHParameter4)
        sqlCmd.Parameters.Add("@WHParameter5", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter5").Value = safeToString(_Payment.WHParameter5)
        sqlCmd.Parameters.Add("@WHParameter6", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter6").Value = safeToString(_Payment.WHParameter6)
        sqlCmd.Parameters.Add("@WHParameter7", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter7").Value = safeToString(_Payment.WHParameter7)
        sqlCmd.Parameters.Add("@WHParameter8", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter8").Value = safeToString(_Payment.WHParameter8)
        sqlCmd.Parameters.Add("@WHParameter9", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter9").Value = safeToString(_Payment.WHParameter9)
        sqlCmd.Parameters.Add("@WHParameter10", SqlDbType.NVarChar)
        sqlCmd.Parameters("@WHParameter10").Value = safeToString(_Payment.WHParameter10)
        ' Added only when the column exists, matching the guarded column and VALUES entries.
        ' Otherwise SQL Server would reject an unused or missing parameter.
        If (columnsTable.Columns.Contains("ProcAcctType")) Then
            sqlCmd.Parameters.Add("@ProcAcctType", SqlDbType.NVarChar)
            sqlCmd.Parameters("@ProcAcctType").Value = safeToString(_Payment.ProcAcctType)
        End If
        If (columnsTable.Columns.Contains("ProcAcctID")) Then
            sqlCmd.Parameters.Add("@ProcAcctID", SqlDbType.NVarChar)
            sqlCmd.Parameters("@ProcAcctID").Value = safeToString(_Payment.ProcAcctID)
        End If
        sqlCmd.Parameters.Add("@TotalSurchargeAmount", SqlDbType.Decimal)
        sqlCmd.Parameters("@TotalSurchargeAmount").Value = safeToDecimal(_Payment.TotalSurchargeAmount)
        sqlCmd.Parameters.Add("@CustUDF1", SqlDbType.NVarChar)
        sqlCmd.Parameters("@CustUDF1").Value = safeToString(_Payment.UDF1)
        sqlCmd.Parameters.Add("@CustUDF2", SqlDbType.NVarChar)
        sqlCmd.Parameters("@CustUDF2").Value = safeToString(_Payment.UDF2)
        sqlCmd.Parameters.Add("@CustUDF3", SqlDbType.NVarChar)
        sqlCmd.Parameters("@CustUDF3").Value = safeToString(_Payment.UDF3)
        sqlCmd.Parameters.Add("@CustUDF4", SqlDbType.NVarChar)
        sqlCmd.Parameters("@CustUDF4").Value = safeToString(_Payment.UDF4)
        sqlCmd.Parameters.Add("@CustUDF5", SqlDbType.NVarChar)
        sqlCmd.Parameters("@CustUDF5").Value = safeToString(_Payment.UDF5)
        sqlCmd.Parameters.Add("@CustUDF6", SqlDbType.NVarChar)
        sqlCmd.Parameters("@CustUDF6").Value = safeToString(_Payment.UDF6)
        sqlCmd.Parameters.Add("@CustUDF7", SqlDbType.NVarChar)
        sqlCmd.Parameters("@CustUDF7").Value = safeToString(_Payment.UDF7)
        sqlCmd.Parameters.Add("@CustUDF8", SqlDbType.NVarChar)
        sqlCmd.Parameters("@CustUDF8").Value = safeToString(_Payment.UDF8)
        sqlCmd.Parameters.Add("@CustUDF9", SqlDbType.NVarChar)
        sqlCmd.Parameters("@CustUDF9").Value = safeToString(_Payment.UDF9)
        sqlCmd.Parameters.Add("@CustUDF10", SqlDbType.NVarChar)
        sqlCmd.Parameters("@CustUDF10").Value = safeToString(_Payment.UDF10)
        ' Line-level parameters are declared without values here. Each one is set per invoice in
        ' the loop, or by the unapplied-line block.
        sqlCmd.Parameters.Add("@InvoiceToPay", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@AmountToApply", SqlDbType.Decimal)
        sqlCmd.Parameters.Add("@InvoiceDate", SqlDbType.DateTime)
        sqlCmd.Parameters.Add("@CustomerPO", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@BilledToCustomer", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@SoldToCustomer", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@SurchargeFee", SqlDbType.Decimal)
        sqlCmd.Parameters.Add("@SurchargeFeePercentage", SqlDbType.Decimal)
        sqlCmd.Parameters.Add("@SurchargeMessage", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@SurchargeReferenceNumber", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@InvcUDF1", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@InvcUDF2", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@InvcUDF3", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@InvcUDF4", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@InvcUDF5", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@InvcUDF6", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@InvcUDF7", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@InvcUDF8", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@InvcUDF9", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@InvcUDF10", SqlDbType.NVarChar)
        sqlCmd.Parameters.Add("@InvoiceKey", SqlDbType.NVarChar)

        'Prepare Loop for details
        Dim unappliedAmount As Decimal = _Payment.PmtAmount
        ' Stays False when there are no details, which forces the single unapplied row below.
        Dim detailsCreated As Boolean = False
        ' A Nothing or empty detail list skips the loop entirely and leaves unappliedAmount at the
        ' full payment amount.
        If _Payment.PmtDetails IsNot Nothing AndAlso _Payment.PmtDetails.Count > 0 Then
            WebhookService.sendMessageToSocket("Processing Payment details")
            For Each dByInvoice As PaymentSendDetails In _Payment.PmtDetails
                sqlCmd.Parameters("@InvoiceToPay").Value = safeToString(dByInvoice.InvoiceToPay)
                sqlCmd.Parameters("@AmountToApply").Value = safeToDecimal(dByInvoice.AmountToApply)
                ' Dates in 1900 or earlier, including the default date of an unset field, are
                ' replaced by 01/01/1900 as a string, which the DateTime parameter converts.
                If dByInvoice.InvoiceDate.Year > 1900 Then
                    sqlCmd.Parameters("@InvoiceDate").Value = dByInvoice.InvoiceDate
                Else
                    sqlCmd.Parameters("@InvoiceDate").Value = "01/01/1900"
                End If
                sqlCmd.Parameters("@CustomerPO").Value = safeToString(dByInvoice.CustomerPO)
                sqlCmd.Parameters("@BilledToCustomer").Value = safeToString(dByInvoice.BilledToCustomer)
                sqlCmd.Parameters("@SoldToCustomer").Value = safeToString(dByInvoice.SoldToCustomer)
                sqlCmd.Parameters("@SurchargeFee").Value = safeToDecimal(dByInvoice.SurchargeFee)
                sqlCmd.Parameters("@SurchargeFeePercentage").Value = safeToDecimal(dByInvoice.SurchargeFeePercentage)
                sqlCmd.Parameters("@SurchargeMessage").Value = safeToString(dByInvoice.SurchargeMessage)
                sqlCmd.Parameters("@SurchargeReferenceNumber").Value = safeToString(dByInvoice.SurchargeReferenceNumber)
                sqlCmd.Parameters("@InvcUDF1").Value = safeToString(dByInvoice.UDF1)
                sqlCmd.Parameters("@InvcUDF2").Value = safeToString(dByInvoice.UDF2)
                sqlCmd.Parameters("@InvcUDF3").Value = safeToString(dByInvoice.UDF3)
                sqlCmd.Parameters("@InvcUDF4").Value = safeToString(dByInvoice.UDF4)
                sqlCmd.Parameters("@InvcUDF5").Value = safeToString(dByInvoice.UDF5)
                sqlCmd.Parameters("@InvcUDF6").Value = safeToString(dByInvoice.UDF6)
                sqlCmd.Parameters("@InvcUDF7").Value = safeToString(dByInvoice.UDF7)
                sqlCmd.Parameters("@InvcUDF8").Value = safeToString(dByInvoice.UDF8)
                sqlCmd.Parameters("@InvcUDF9").Value = safeToString(dByInvoice.UDF9)
                sqlCmd.Parameters("@InvcUDF10").Value = safeToString(dByInvoice.UDF10)
                sqlCmd.Parameters("@InvoiceKey").Value = safeToString(dByInvoice.InvoiceKey)
                ' Inserts one staging row per detail, combining the header values with this
                ' detail's line values.
                sqlCmd.ExecuteNonQuery()
                ' Uses the raw AmountToApply, not safeToDecimal. For example, PmtAmount 100 with
                ' details of 60 and 30 leaves 10.
                unappliedAmount -= dByInvoice.AmountToApply
            Next
            detailsCreated = True
        End If

        ' With no details, a single row for the full PmtAmount is always written, whatever the
        ' flag says. With details, a row is added only if the flag is set and something is left
        ' over, as with the 10 above. Overpayments leave a negative remainder, which is skipped.
        If (createForUnappliedAmt AndAlso unappliedAmount > 0) OrElse detailsCreated = False Then
            WebhookService.sendMessageToSocket("Processing Unapplied amounts")
            sqlCmd.Parameters("@InvoiceToPay").Value = ""
            ' The remainder goes in AmountToApply, with a blank invoice and customer fields and
            ' the 01/01/1900 placeholder date.
            sqlCmd.Parameters("@AmountToApply").Value = safeToDecimal(unappliedAmount)
            sqlCmd.Parameters("@InvoiceDate").Value = "01/01/1900"
            sqlCmd.Parameters("@CustomerPO").Value = ""
            sqlCmd.Parameters("@BilledToCustomer").Value = ""
            sqlCmd.Parameters("@SoldToCustomer").Value = ""
            sqlCmd.Parameters("@InvoiceKey").Value = ""
            ' The surcharge and invoice UDF parameters still hold the last invoice's values, or none
            ' without invoice lines (SQL Server refuses a parameter that has none): they are cleared.
            For Each lineParameter As SqlClient.SqlParameter In sqlCmd.Parameters
                ' Matching is by name prefix, so it covers @SurchargeFee, @SurchargeFeePercentage,
                ' @SurchargeMessage, @SurchargeReferenceNumber and @InvcUDF1 to 10.
                ' @TotalSurchargeAmount does not match and keeps its header value. Decimal
                ' parameters get 0 and text parameters get an empty string.
                If lineParameter.ParameterName.StartsWith("@Surcharge") OrElse lineParameter.ParameterName.StartsWith("@InvcUDF") Then lineParameter.Value = If(lineParameter.SqlDbType = SqlDbType.Decimal, CObj(0D), "")
            Next

            sqlCmd.ExecuteNonQuery()
        End If

        WebhookService.sendMessageToSocket("Update Process Status")
        ' Runs on the same connection, so -1 * @@SPID matches only the rows this session tagged,
        ' and sets them to 0 together after every insert has run. If an insert throws, this
        ' statement is not reached.
        Dim upCmd As New SqlClient.SqlCommand("UPDATE [dbo].[stgLSApprovedPayments] SET ProcessStatus = 0 WHERE ProcessStatus = -1 * @@SPID", _moConnect)
        upCmd.ExecuteNonQuery()
        WebhookService.sendMessageToSocket("Export SQL End")
        Return True
    End Function

    ''' <summary>
    ''' A missing key or a configuration error both give an empty string, so callers never receive
    ''' Nothing.
    ''' </summary>
    Private Function safeAppSettings(ByRef appKey As String) As String
        Try
            safeAppSettings = ConfigurationManager.AppSettings(appKey)
        Catch ex As Exception
            safeAppSettings = ""
        End Try
        If IsNothing(safeAppSettings) Then
            safeAppSettings = ""
        End If
    End Function
    ''' <summary>
    ''' Only actual String values pass through. Nothing and any non-string object, such as a number
    ''' or date, become an empty string.
    ''' </summary>
    Private Function safeToString(ByVal checkThis As Object) As String
        If checkThis Is Nothing Then
            Return ""
        End If
        Return If(TryCast(checkThis, String), "")
    End Function
    ''' <summary>
    ''' Uses CDec, so numeric strings and numbers convert. Nothing gives 0, and any value that
    ''' cannot convert is caught and gives 0 as well.
    ''' </summary>
    Private Function safeToDecimal(ByVal checkThis As Object) As Decimal
        Try
            Return CDec(checkThis)

        Catch ex As Exception
            Return 0.0
        End Try
    End Function
#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Runs the cleanup once. Close and Dispose errors are swallowed so that disposing never
        ' throws.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    If _moConnect.State <> ConnectionState.Closed Then
                        _moConnect.Close()
                    End If
                    _moConnect.Dispose()
                Catch ex As Exception

                End Try
            End If
        End If
        ' Set even when disposing is False, so later calls do nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
