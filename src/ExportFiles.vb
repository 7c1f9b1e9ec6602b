Imports System.Text
Imports System.Configuration

Public Class ExportTouchpoint

    Public exportReady As Boolean = False

    Private outfilePath As String = safeAppSettings("outfilePath")

    Private outfilePrefix As String = safeAppSettings("outfilePrefix")

    Private touchpointCRSuffix As String = safeAppSettings("touchpointCRSuffix")
    Private touchpointApplSuffix As String = safeAppSettings("touchpointApplSuffix")

    Private temporarySuffix As String

    Private createForUnappliedAmt As Boolean

    ''' <summary>
    ''' Reads the payment only to build the file name prefix. A config prefix "AR" or "AR_" with
    ''' company "BUI" gives "AR_BUI_". A Nothing company leaves the configured prefix as it is.
    ''' </summary>
    Public Sub New(ByRef _Payment As PaymentSend,
                   createLineForUnappliedAmt As Boolean)
        ' Company may be Nothing here, but exportPayments calls Company.ToUpper, so a payment
        ' without a company cannot be exported.
        If Not IsNothing(_Payment.Company) Then
            'appends Company name with current date into filename format
            If outfilePrefix = "" Then
                outfilePrefix = _Payment.Company.ToString() & "_"
            Else
                ' The prefix is known to be non-empty here, so taking its last character is
                ' safe.
                If outfilePrefix.Substring(outfilePrefix.Length - 1, 1) = "_" Then
                    outfilePrefix = outfilePrefix & _Payment.Company.ToString() & "_"
                Else
                    outfilePrefix = outfilePrefix & "_" & _Payment.Company.ToString() & "_"
                End If
            End If
        End If

        ' Replaces every invalid file name character, including "\" and "/", with "_". This
        ' keeps the prefix from reaching into a subfolder. The suffixes below only have "\"
        ' replaced.
        outfilePrefix = fileNameChars(outfilePrefix)
        touchpointCRSuffix = touchpointCRSuffix.Replace("\", "_")
        touchpointApplSuffix = touchpointApplSuffix.Replace("\", "_")

        ' exportPayments does not check this flag, so callers must. When it is False,
        ' temporarySuffix stays Nothing and the suffixes get no leading dot.
        exportReady = (outfilePath <> "" _
                        AndAlso touchpointCRSuffix <> "" _
                        AndAlso touchpointApplSuffix <> "" _
                        AndAlso System.IO.Directory.Exists(outfilePath))

        If exportReady Then
            temporarySuffix = ".tmp"

            ' File paths below are built by plain concatenation, so the folder must end in
            ' "\".
            If outfilePath.Substring(outfilePath.Length - 1, 1) <> "\" Then
                outfilePath = outfilePath & "\"
            End If

            ' Safe only because exportReady has confirmed that both suffixes are non-empty.
            If touchpointCRSuffix.Substring(0, 1) <> "." Then
                touchpointCRSuffix = "." & touchpointCRSuffix
            End If

            If touchpointApplSuffix.Substring(0, 1) <> "." Then
                touchpointApplSuffix = "." & touchpointApplSuffix
            End If

            createForUnappliedAmt = createLineForUnappliedAmt
        End If
    End Sub

    ''' <summary>
    ''' Writes a cash receipt file first, then an application file. Both use the same base name
    ''' and differ only in suffix. Returns True once both are written.
    ''' </summary>
    Public Function exportPayments(ByRef _Payment As PaymentSend, _
                                   ByRef _PmtReturn As PaymentReturn) As Boolean

        Dim outfileCRFullPath As String               'Full file path of file to be moved from tmp suffix to export file suffix
        Dim outfileCRName As String                   'file name for temp file--same name as touchpoint file but with different suffix
        Dim outfileCRTmpFullPath As String            'temporary file path for tmp suffix until process is complete

        Dim outfileApplFullPath As String               'Full file path of file to be moved from tmp suffix to export file suffix


        'Check completeness while assembling data
        Dim headerMissing As New StringBuilder        'builds missing field list in event of missing required fields

        If (headerMissing.Length > 0) Then  'signals a missing required field detected
            _PmtReturn.Result = False
            _PmtReturn.Value = "Error Code 7FF642: Required Header fields missing: " & headerMissing.ToString().Substring(0, (headerMissing.ToString().Length - 1))
            Return False
        End If

        Dim outCRContents As New List(Of System.Text.StringBuilder)     'Header row plus all lines to be dumped to the export
        Dim outHeaderCR As New System.Text.StringBuilder("OriginatingCompany,CustomerID,InterCompanyTransaction,BatchID,CashReceiptType,DocumentNumber,DocumentID,Description,TransactionDate,CurrencyID")
        outHeaderCR.Append(",OverrideSystemExchangeRate,ExchangeRate,RateCalculationMethod,DocumentAmount,CheckBookID,CheckOrCreditCardNumber,CreditCardID,DefaultDistributions,DetailLineID")
        outHeaderCR.Append(",DistributionCompany,DistributionAccountNumber,DistributionType,DistributionAmount,DistributionReference,EmailAddress")   '25 columns
        outCRContents.Add(outHeaderCR)

        '***Generate Filename with timestamp here -- same for all detail lines of this payment so plug it into this stringbuilder rather than variable***
        Dim sb As String = "LS"

        ' Two-digit year from the four-digit year.
        sb = sb & DatePart(DateInterval.Year, Today, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1).ToString.Substring(2)
        ' The day of year is not zero-padded, so it adds 1 to 3 digits. Because of this, the
        ' time part kept by Left(sb, 15) varies in length.
        sb = sb & DatePart(DateInterval.DayOfYear, Today, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1).ToString

        ' TimeOfDay gives "hh:mm:ss.fffffff". For day 45, sb starts "LSyy45" and Left keeps 9
        ' time digits, e.g. "090702123".
        sb = sb & Replace(Replace(Now.TimeOfDay.ToString, ":", ""), ".", "")  '  ':' and '.' will not be allowed in filenames

        'Create Filename and Full File Path
        Dim fileName As String
        fileName = Left(sb, 15)

        'Set WHParameter2 (notification email address) by company
        Select Case _Payment.Company.ToUpper
            Case "AUL"
                _Payment.WHParameter2 = "ar@company-one.example"
            Case "BUI"
                _Payment.WHParameter2 = "ar@company-two.example"
            Case "I3PL"
                _Payment.WHParameter2 = "ar@company-three.example"
            Case "SLB"
                _Payment.WHParameter2 = "ar@company-three.example"
        End Select

        ' Fields must stay in header order, 25 in all. fileName fills BatchID, PmtID fills
        ' DocumentNumber, WHParameter1 fills CreditCardID, and the amount fills both
        ' DocumentAmount and DistributionAmount.
        Dim oneLineCR As New StringBuilder(commaSafe(_Payment.Company, ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe(_Payment.Customer, ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe("0", ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe(fileName, ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe("Credit Card", ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe(_Payment.PmtID, ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe("1", ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe("", ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe(Format(_Payment.PmtDate, "MM/dd/yyyy"), ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe(_Payment.Currency, ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe("0", ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe("0", ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe("", ","))
        oneLineCR.Append(",")
        ' CStr uses the current culture. A culture with a comma decimal separator yields an
        ' amount that commaSafe wraps in quotes.
        oneLineCR.Append(commaSafe(CStr(_Payment.PmtAmount), ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe("", ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe("", ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe(_Payment.WHParameter1, ","))  '*****Holding Account 7/31/2019 changed to WHParameter 1 ******
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe("1", ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe("1", ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe(_Payment.Company, ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe("", ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe("", ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe(CStr(_Payment.PmtAmount), ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe("", ","))
        oneLineCR.Append(",")
        oneLineCR.Append(commaSafe(_Payment.WHParameter2, ","))
        outCRContents.Add(oneLineCR)

        'Build filename from Now() date-time
        outfileCRName = Now.Year.ToString() & _
                        Now.Month.ToString() & _
                        Now.Day.ToString() & _
                        Now.Hour.ToString() & _
                        Now.Minute.ToString() & _
                        Now.Second.ToString() & _
                        Now.Millisecond.ToString()

        ' outfileCRName is made of unpadded date and time parts, so month 1 day 12 and month
        ' 11 day 2 both give "112". Two calls in the same millisecond produce the same name.
        outfileCRTmpFullPath = outfilePath & outfilePrefix & outfileCRName & temporarySuffix

        Dim CRExportFileWriteFN As Long = FreeFile()

        'Create & open CR export file 
        FileOpen(CRExportFileWriteFN, outfileCRTmpFullPath, OpenMode.Output)
        'write full contents of outContents to file
        For Each outLine As System.Text.StringBuilder In outCRContents
            PrintLine(CRExportFileWriteFN, outLine.ToString)
        Next
        FileClose(CRExportFileWriteFN)

        If touchpointCRSuffix <> temporarySuffix Then   'changes the file name on the tmp file
            outfileCRFullPath = outfilePath & outfilePrefix & outfileCRName & touchpointCRSuffix  'to touchpoint suffix...
            IO.File.Move(outfileCRTmpFullPath, outfileCRFullPath)                           'and as long as the tmp file is different from touchpoint file
        End If

        ' This starts at the full payment and drops by each applied amount. For 100 paid
        ' against 60 and 30, it is 10 afterwards. It goes negative if the details apply more
        ' than was paid.
        Dim unappliedAMt As Decimal = _Payment.PmtAmount
        'Create Application lines in tempfile--one CR doc to one "Receivables Invoice" application
        Dim pymtLineApplCreated As Boolean = False
        Dim outApplContents As New List(Of System.Text.StringBuilder)     'Header row plus all lines to be dumped to the export
        Dim outHeaderApplts As New System.Text.StringBuilder("OriginatingCompany,CustomerID,ApplyFromDocType,ApplyFromDocNumber,ApplyToDocType,ApplyToDocNumber,ApplyDate,ApplyAmount,EmailAddress")   '9 columns
        outApplContents.Add(outHeaderApplts)
        ' An empty details list is handled the same as no list: no invoice lines are written.
        If Not _Payment.PmtDetails Is Nothing AndAlso _Payment.PmtDetails.Count > 0 Then
            For Each line As PaymentSendDetails In _Payment.PmtDetails
                Dim oneLineAppl As New StringBuilder(commaSafe(_Payment.Company, ","))
                oneLineAppl.Append(",")
                oneLineAppl.Append(commaSafe(_Payment.Customer, ","))
                oneLineAppl.Append(",")
                oneLineAppl.Append(commaSafe("Cash Receipt", ","))
                oneLineAppl.Append(",")
                oneLineAppl.Append(commaSafe(_Payment.PmtID, ","))
                oneLineAppl.Append(",")
                oneLineAppl.Append(commaSafe("Sales/Invoice", ","))
                oneLineAppl.Append(",")
                oneLineAppl.Append(commaSafe(line.InvoiceToPay, ","))
                oneLineAppl.Append(",")
                oneLineAppl.Append(commaSafe(Format(_Payment.PmtDate, "MM/dd/yyyy"), ","))
                oneLineAppl.Append(",")
                oneLineAppl.Append(commaSafe(CStr(line.AmountToApply), ","))
                oneLineAppl.Append(",")
                oneLineAppl.Append(commaSafe(_Payment.WHParameter2, ","))  'Email address for invoice notifications
                outApplContents.Add(oneLineAppl)

                unappliedAMt -= line.AmountToApply
            Next
            pymtLineApplCreated = True
        End If

        ' With no detail lines, an on-account line is always written with the full payment
        ' amount, even zero or negative. With detail lines, one is written only when the flag
        ' is set and something is left unapplied.
        If (createForUnappliedAmt AndAlso unappliedAMt > 0) OrElse Not pymtLineApplCreated Then
            'put on Account appl line if "createForUnappliedAmt" is set OR payment detail lines do not drive into appl file export
            Dim oneLineAppl As New StringBuilder(commaSafe(_Payment.Company, ","))
            oneLineAppl.Append(",")
            oneLineAppl.Append(commaSafe(_Payment.Customer, ","))
            oneLineAppl.Append(",")
            oneLineAppl.Append(commaSafe("Cash Receipt", ","))
            oneLineAppl.Append(",")
            oneLineAppl.Append(commaSafe(_Payment.PmtID, ","))
            oneLineAppl.Append(",")
            ' Blank ApplyToDocType and ApplyToDocNumber mark the amount as left on account
            ' rather than applied to an invoice.
            oneLineAppl.Append(commaSafe("", ","))
            oneLineAppl.Append(",")
            oneLineAppl.Append(commaSafe("", ","))
            oneLineAppl.Append(",")
            oneLineAppl.Append(commaSafe(Format(_Payment.PmtDate, "MM/dd/yyyy"), ","))
            oneLineAppl.Append(",")
            oneLineAppl.Append(commaSafe(CStr(unappliedAMt), ","))
            oneLineAppl.Append(",")
            oneLineAppl.Append(commaSafe(_Payment.WHParameter2, ","))  'Email address for invoice notifications
            outApplContents.Add(oneLineAppl)
            pymtLineApplCreated = True
        End If

        ' Reuses the CR temporary path. The CR file has been moved off it above only when its
        ' suffix differs from ".tmp".
        If pymtLineApplCreated Then
            'reopen file and export
            CRExportFileWriteFN = FreeFile()

            'Create & open Appl export file 
            FileOpen(CRExportFileWriteFN, outfileCRTmpFullPath, OpenMode.Output)
            'write full contents of outContents to file
            For Each outLine As System.Text.StringBuilder In outApplContents
                PrintLine(CRExportFileWriteFN, outLine.ToString)
            Next
            FileClose(CRExportFileWriteFN)

            If touchpointApplSuffix <> temporarySuffix Then   'changes the file name on the tmp file
                ' Same base name as the CR file, so the two files can be paired by name.
                outfileApplFullPath = outfilePath & outfilePrefix & outfileCRName & touchpointApplSuffix  'to touchpoint suffix...
                IO.File.Move(outfileCRTmpFullPath, outfileApplFullPath)                           'and as long as the tmp file is different from touchpoint file
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Nothing becomes an empty field. Only values containing the separator are wrapped in
    ''' quotes; all other characters pass through unchanged.
    ''' </summary>
    Private Function commaSafe(ByVal toCheck As String,
                               Optional ByVal separator As String = ",",
                               Optional ByVal quote As String = """") As String
        'converts args for possible comma issue
        If IsNothing(toCheck) Then
            Return ""
        ElseIf InStr(toCheck, separator) Then
            Return quote & toCheck & quote
        Else
            Return toCheck
        End If
    End Function

    ''' <summary>
    ''' A missing key or a failed config read both give "", so callers compare with "" and never
    ''' need to test for Nothing.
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
    ''' Each invalid character is replaced by "_". The result has the same length as the input.
    ''' </summary>
    Private Function fileNameChars(ByVal name As String) As String
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            name = name.Replace(c, "_"c)
        Next
        Return name
    End Function


End Class


Public Class ExportCSV

    Public exportReady As Boolean = False

    Private outfilePath As String = safeAppSettings("outfilePath")

    Private outfilePrefix As String = safeAppSettings("outfilePrefix")

    Private outfileSuffix As String = safeAppSettings("outfileSuffix")

    Private temporarySuffix As String

    Private createForUnappliedAmt As Boolean

    ''' <summary>
    ''' Same prefix rules as ExportTouchpoint, but with a single configured output suffix.
    ''' </summary>
    Public Sub New(ByRef _Payment As PaymentSend, _
                   createLineForUnappliedAmt As Boolean)
        If Not IsNothing(_Payment.Company) Then
            'appends Company name with current date into filename format
            If outfilePrefix = "" Then
                outfilePrefix = _Payment.Company.ToString() & "_"
            Else
                If outfilePrefix.Substring(outfilePrefix.Length - 1, 1) = "_" Then
                    outfilePrefix = outfilePrefix & _Payment.Company.ToString() & "_"
                Else
                    outfilePrefix = outfilePrefix & "_" & _Payment.Company.ToString() & "_"
                End If
            End If
        End If

        ' Replaces every invalid file name character in the prefix, including "\" and "/".
        outfilePrefix = fileNameChars(outfilePrefix)
        outfileSuffix = outfileSuffix.Replace("\", "_")

        ' exportPayments does not check this flag, so callers must.
        exportReady = (outfilePath <> "" _
                        AndAlso outfileSuffix <> "" _
                        AndAlso System.IO.Directory.Exists(outfilePath))

        If exportReady Then
            temporarySuffix = ".tmp"

            If outfilePath.Substring(outfilePath.Length - 1, 1) <> "\" Then
                outfilePath = outfilePath & "\"
            End If

            ' Safe only because exportReady has confirmed outfileSuffix is non-empty.
            If outfileSuffix.Substring(0, 1) <> "." Then
                outfileSuffix = "." & outfileSuffix
            End If

            createForUnappliedAmt = createLineForUnappliedAmt
        End If
    End Sub

    ''' <summary>
    ''' Writes one flat file. Every row repeats all payment fields, followed by one invoice
    ''' detail, 27 columns in all.
    ''' </summary>
    Public Function exportPayments(ByRef _Payment As PaymentSend, _
                                   ByRef _PmtReturn As PaymentReturn) As Boolean

        Dim outfileFullPath As String
        Dim outfileName As String

        'Check completeness while assembling data
        Dim headerMissing As New StringBuilder        'builds missing field list in event of missing required fields
        Dim pymtLineCreated As Boolean = False            'indicator whether invoice detail lines were created

        If (headerMissing.Length > 0) Then  'signals a missing required field detected
            _PmtReturn.Result = False
            _PmtReturn.Value = "Error Code 7FF642: Required Header fields missing: " & headerMissing.ToString().Substring(0, (headerMissing.ToString().Length - 1))
            Return False
        End If

        Dim outContents As New List(Of System.Text.StringBuilder)     'Header row plus all lines to be dumped to the export
        ' 20 payment columns plus 7 detail columns. The values in oneLine and oneLineDtl must
        ' stay in this order.
        Dim outHeader As New System.Text.StringBuilder("PmtID,Customer,Company,PmtDate,PmtMethod,BankAccount,PmtAmount,Currency,WHParameter1,WHParameter2,WHParameter3,WHParameter4,WHParameter5,WHParameter6,WHParameter7,WHParameter8,WHParameter9,WHParameter10,ProcAcctType,ProcAcctID")
        outHeader.Append(",InvoiceToPay,AmountToApply,InvoiceDate,CustomerPO,BilledToCustomer,SoldToCustomer,InvoiceKey")
        outContents.Add(outHeader)

        Dim oneLine As New System.Text.StringBuilder(commaSafe(_Payment.PmtID, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.Customer, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.Company, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(CStr(_Payment.PmtDate), ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.PmtMethod, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.BankAccount, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(CStr(_Payment.PmtAmount), ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.Currency, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.WHParameter1, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.WHParameter2, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.WHParameter3, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.WHParameter4, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.WHParameter5, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.WHParameter6, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.WHParameter7, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.WHParameter8, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.WHParameter9, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.WHParameter10, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.ProcAcctType, ","))
        oneLine.Append(",")
        oneLine.Append(commaSafe(_Payment.ProcAcctID, ","))
        ' The trailing comma lets each detail row append its invoice fields directly to the
        ' shared payment part.
        oneLine.Append(",")

        Dim unappliedAMt As Decimal = _Payment.PmtAmount

        If Not _Payment.PmtDetails Is Nothing AndAlso _Payment.PmtDetails.Count > 0 Then
            For Each line As PaymentSendDetails In _Payment.PmtDetails
                ' A fresh copy per detail line, so oneLine stays unchanged for the next row
                ' and for the on-account row.
                Dim oneLineDtl As New StringBuilder(oneLine.ToString)
                oneLineDtl.Append(commaSafe(line.InvoiceToPay, ","))
                oneLineDtl.Append(",")
                oneLineDtl.Append(commaSafe(CStr(line.AmountToApply), ","))
                oneLineDtl.Append(",")
                oneLineDtl.Append(commaSafe(CStr(line.InvoiceDate), ","))
                oneLineDtl.Append(",")
                oneLineDtl.Append(commaSafe(line.CustomerPO, ","))
                oneLineDtl.Append(",")
                oneLineDtl.Append(commaSafe(line.BilledToCustomer, ","))
                oneLineDtl.Append(",")
                oneLineDtl.Append(commaSafe(line.SoldToCustomer, ","))
                oneLineDtl.Append(",")
                oneLineDtl.Append(commaSafe(line.InvoiceKey, ","))
                outContents.Add(oneLineDtl)

                unappliedAMt -= line.AmountToApply
            Next
            pymtLineCreated = True
        End If

        ' Same rule as the application file: always an on-account row without detail lines,
        ' and only for a positive remainder when the flag is set.
        If (createForUnappliedAmt AndAlso unappliedAMt > 0) OrElse Not pymtLineCreated Then
            'put on Account line if "createForUnappliedAmt" is set OR invoicedetail lines do not exist
            Dim oneLineDtl As New StringBuilder(oneLine.ToString)
            ' Leaves InvoiceToPay blank, then the amount. The five commas that follow close
            ' the five empty columns from InvoiceDate through InvoiceKey.
            oneLineDtl.Append(",")
            oneLineDtl.Append(commaSafe(CStr(unappliedAMt), ","))
            oneLineDtl.Append(",")
            oneLineDtl.Append(",")
            oneLineDtl.Append(",")
            oneLineDtl.Append(",")
            oneLineDtl.Append(",")
            outContents.Add(oneLineDtl)

        End If

        '***Generate Filename with timestamp here -- same for all detail lines of this payment so plug it into this stringbuilder rather than variable***
        outfileName = Now.Year.ToString() & _
                                        Now.Month.ToString() & _
                                        Now.Day.ToString() & _
                                        Now.Hour.ToString() & _
                                        Now.Minute.ToString() & _
                                        Now.Second.ToString() & _
                                        Now.Millisecond.ToString()

        'Create Filename and Full File Path
        ' Unpadded date and time parts, so month 1 day 12 and month 11 day 2 give the same
        ' digits. Two calls in the same millisecond collide.
        outfileFullPath = outfilePath & outfilePrefix & outfileName & temporarySuffix

        Dim ExportFileWriteFN As Long = FreeFile()

        'Create & open export file 
        FileOpen(ExportFileWriteFN, outfileFullPath, OpenMode.Output)
        'write full contents of outContents to file
        For Each outLine As System.Text.StringBuilder In outContents
            PrintLine(ExportFileWriteFN, outLine.ToString)
        Next
        FileClose(ExportFileWriteFN)

        If outfileSuffix <> temporarySuffix Then   'changes the file name on the tmp file
            outfileFullPath = outfilePath & outfilePrefix & outfileName & outfileSuffix  'to export suffix...
            IO.File.Move(outfilePath & outfilePrefix & outfileName & temporarySuffix, outfileFullPath) 'and as long as the tmp file is different from export file
        End If

        Return True

    End Function

    Private Function commaSafe(ByVal toCheck As String,
                               Optional ByVal separator As String = ",",
                               Optional ByVal quote As String = """") As String
        'converts args for possible comma issue
        If IsNothing(toCheck) Then
            Return ""
        ElseIf InStr(toCheck, separator) Then
            Return quote & toCheck & quote
        Else
            Return toCheck
        End If
    End Function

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

    Private Function fileNameChars(ByVal name As String) As String
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            name = name.Replace(c, "_"c)
        Next
        Return name
    End Function
End Class
