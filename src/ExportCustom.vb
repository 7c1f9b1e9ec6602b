' Writes payment records as delimited text lines to a file whose folder, name prefix, extension,
' delimiter and timestamp style come from application settings. The constructor reads and
' normalises those settings, builds the timestamp and the final and temporary file names, and sets
' exportReady. exportPayments then builds one line per invoice detail, plus an optional line for
' the unapplied remainder, from the fields shared by the whole payment. A new file gets a header
' row and is written to a temporary name and then moved into place, while an existing file is
' appended to. Values go through commaSafe, and settings are read through safeAppSettings, which
' returns an empty string for missing keys.
Imports System.IO
Imports System.Text

Public Class ExportCustom


    ''' <summary>
    ''' True only when the path and suffix settings are non-empty and the folder exists.
    ''' exportPayments itself does not read this flag.
    ''' </summary>
    Public exportReady As Boolean = False
    ''' <summary>
    ''' These initialisers run before the constructor body, so the settings are already loaded when
    ''' it starts normalising them. A missing key gives "".
    ''' </summary>
    Private outfilePath As String = safeAppSettings("outfilePath")
    Private outfilePrefix As String = safeAppSettings("outfilePrefix")
    Private outfileSuffix As String = safeAppSettings("outfileSuffix")
    Private delimiter As String = safeAppSettings("delimiter")
    ''' <summary>
    ''' Set to ".tmp" only when exportReady is true, so the temporary name carries no extension
    ''' otherwise.
    ''' </summary>
    Private temporarySuffix As String
    Private timeStamp As String
    Private setTimeStamp As String = safeAppSettings("setTimeStamp")
    Private dailyCutoff As String = safeAppSettings("dailyCutoff")
    Private tranName As String = safeAppSettings("tranName")
    Private pmtTimeStamp As String = safeAppSettings("pmtTimeStamp")
    Private tempfileName As String
    Private copyfileName As String
    ''' <summary>
    ''' Name of a per-currency setting key, for example "USD" gives "USDCurrencyConversion". Its
    ''' value replaces the currency column when set.
    ''' </summary>
    Private currencyconversion As String
    ''' <summary>
    ''' Working storage for the invoice-number split in exportPayments. It is kept at class level
    ''' but reset for each detail line.
    ''' </summary>
    Private splitTranName As String()
    Private concatTranName As String
    Private createForUnappliedAmt As Boolean

    ''' <summary>
    ''' Only Currency and Company are read from _Payment here. Company is reduced to a name-safe
    ''' string inside the output file name.
    ''' </summary>
    Sub New(ByRef _Payment As PaymentSend, ByVal createLineForUnappliedAmt As Boolean)

        currencyconversion = _Payment.Currency & "CurrencyConversion"

        If delimiter = "" Then
            delimiter = ","
        End If

        If dailyCutoff = "" Then
            dailyCutoff = "24"
        End If

        If setTimeStamp.ToLower = "daily" Then
            ' dailyCutoff is a string and is converted for the numeric comparisons. With the
            ' default "24" the hour (0 to 23) never reaches it, so today's date is used. With "17"
            ' at 18:00 the next day's date is used, and "0" disables the roll-over.
            If Now.Hour >= dailyCutoff And Not dailyCutoff = 0 Then
                Dim nextDay As Date = Now.AddDays(1)
                ' Year, then two-digit month and day, all from the same nextDay value.
                timeStamp = nextDay.Year.ToString & nextDay.Month.ToString("d2") & nextDay.Day.ToString("d2")
            Else
                timeStamp = Now.Year.ToString & Now.Month.ToString("d2") & Now.Day.ToString("d2")
            End If
        ElseIf setTimeStamp.ToLower = "hourly" Then
            timeStamp = Now.Year.ToString & Now.Month.ToString("d2") & Now.Day.ToString("d2") & Now.Hour.ToString
        ElseIf setTimeStamp.ToLower = "full" Then
            timeStamp = Now.Year.ToString & Now.Month.ToString("d2") & Now.Day.ToString("d2") & Now.Hour.ToString("d2") _
                & Now.Minute.ToString("d2") & Now.Second.ToString("d2") & Now.Millisecond.ToString("d3")
        ElseIf setTimeStamp.ToLower = "none" Then
            timeStamp = ""
        Else
            ' Any setting other than daily, hourly, full or none gives the same millisecond-level
            ' stamp as "full".
            timeStamp = Now.Year.ToString & Now.Month.ToString("d2") & Now.Day.ToString("d2") & Now.Hour.ToString("d2") _
                & Now.Minute.ToString("d2") & Now.Second.ToString("d2") & Now.Millisecond.ToString("d3")
        End If

        If Not IsNothing(_Payment.Company) Then
            ' For Company "ACME", a blank prefix gives "ACME_" and a prefix of "exp" gives
            ' "exp_ACME_". The Substring below runs only in the Else branch, where the prefix is
            ' non-empty.
            If outfilePrefix = "" Then
                'If outfile prefix is blank, set prefix to Company
                outfilePrefix = _Payment.Company.ToString & "_"
            Else
                'if outfile prefix is not blank tack the "_" onto the end if it isn't already there
                If Not outfilePrefix.Substring(outfilePrefix.Length - 1, 1) = "_" Then
                    outfilePrefix = outfilePrefix & "_"
                End If
                outfilePrefix = outfilePrefix & _Payment.Company.ToString & "_"
            End If
        End If

        'making safe for either servers and/or custom microservices
        outfilePrefix = fileNameSafe(outfilePrefix)
        ' Each character listed by Path.GetInvalidFileNameChars becomes "_", so a company value
        ' containing one still yields a usable file name.
        outfileSuffix = fileNameSafe(outfileSuffix)

        'It is safe to run this sub if there is a problem so set export ready as true or false
        exportReady = Not outfilePath = "" AndAlso
            Not outfileSuffix = "" AndAlso
            Directory.Exists(outfilePath)

        ' The Substring checks below rely on exportReady, which guarantees that outfilePath and
        ' outfileSuffix are non-empty.
        If exportReady Then

            temporarySuffix = ".tmp"

            'Check that path and new file name are properly formatted
            If Not outfilePath.Substring(outfilePath.Length - 1, 1) = "\" Then
                ' Without the trailing backslash, the folder and the prefix would run together in
                ' the file names below.
                outfilePath = outfilePath & "\"
            End If

            ' A suffix of "csv" becomes ".csv", while ".csv" is left as it is.
            If Not outfileSuffix.Substring(0, 1) = "." Then
                outfileSuffix = "." & outfileSuffix
            End If
            createForUnappliedAmt = createLineForUnappliedAmt
        End If

        ' These names are built even when exportReady is false, using whatever path and suffix
        ' were configured.
        copyfileName = outfilePath & outfilePrefix & timeStamp & outfileSuffix
        tempfileName = outfilePath & outfilePrefix & timeStamp & temporarySuffix

    End Sub

    ''' <summary>
    ''' Returns True after writing. Besides the early return below, it does not change _PmtReturn.
    ''' </summary>
    Public Function exportPayments(ByRef _Payment As PaymentSend, ByRef _PmtReturn As PaymentReturn) As Boolean
        'I'm putting headers on everything, but this should be flexible.  The idea is to have a path that the rest 
        'can piggy back off of and add headers based on how code is set up in config file if file does not already 
        'exist.  If it exists we cut all the header stuff out of the code start here and just go to the tempfile 
        'creation late in sub when the file is written.

        Dim missingReqs As New StringBuilder()

        ' Nothing is appended to missingReqs before this check, so the branch is not taken as the
        ' code stands.
        If missingReqs.Length > 0 Then
            _PmtReturn.Result = False
            ' Substring drops the last character of the collected list.
            _PmtReturn.Value = "Error Code 7FF642: Required Header fields missing: " & missingReqs.ToString.Substring(0, missingReqs.ToString.Length - 1)
            Return False
        End If

        Dim exportLines As New List(Of StringBuilder)
        ' The header names, in order, must match the append order of workLine and detailLine
        ' below, or columns will shift.
        Dim exportHeaderLine As New StringBuilder("PmtID" & delimiter & "Customer" _
            & delimiter & "Company" & delimiter & "PmtDate" & delimiter & "PmtMethod" _
            & delimiter & "BankAccount" & delimiter & "PmtAmount" _
            & delimiter & "Currency" & delimiter & "WHParameter1" _
            & delimiter & "WHParameter2" & delimiter & "WHParameter3" _
            & delimiter & "WHParameter4" & delimiter & "WHParameter5" _
            & delimiter & "WHParameter6" & delimiter & "WHParameter7" _
            & delimiter & "WHParameter8" & delimiter & "WHParameter9" _
            & delimiter & "WHParameter10" _
            & delimiter & "ProcAcctType" & delimiter & "ProcAcctID")
        exportHeaderLine.Append(delimiter & "TotalSurchargeAmount" _
            & delimiter & "CustUDF1" & delimiter & "CustUDF2" & delimiter & "CustUDF3" _
            & delimiter & "CustUDF4" & delimiter & "CustUDF5" & delimiter & "CustUDF6" _
            & delimiter & "CustUDF7" & delimiter & "CustUDF8" & delimiter & "CustUDF9" _
            & delimiter & "CustUDF10")
        exportHeaderLine.Append(delimiter & "InvoiceToPay" & delimiter & "AmountToApply" _
            & delimiter & "InvoiceDate" & delimiter & "CustomerPO" _
            & delimiter & "BilledToCustomer" & delimiter & "SoldToCustomer" _
            & delimiter & "InvoiceKey")
        exportHeaderLine.Append(delimiter & "SurchargeFee" & delimiter & "SurchargeFeePercentage" _
                        & delimiter & "SurchargeMessage" _
                        & delimiter & "SurchargeReferenceNumber" _
                        & delimiter & "InvcUDF1" & delimiter & "InvcUDF2" _
                        & delimiter & "InvcUDF3" & delimiter & "InvcUDF4" _
                        & delimiter & "InvcUDF5" & delimiter & "InvcUDF6" _
                        & delimiter & "InvcUDF7" & delimiter & "InvcUDF8" _
                        & delimiter & "InvcUDF9" & delimiter & "InvcUDF10")

        ' The header decision is made before anything is written. An existing file gets data rows
        ' only, so its header comes from the first export that created it.
        If Not File.Exists(copyfileName) Then
            exportLines.Add(exportHeaderLine)
        End If

        ' workLine holds the payment-level columns and ends with a delimiter. Each output line is
        ' a copy of it, so these fields are repeated on every row.
        Dim workLine As New StringBuilder(commaSafe(_Payment.PmtID))
        workLine.Append(delimiter)
        workLine.Append(commaSafe(_Payment.Customer))
        workLine.Append(delimiter)
        workLine.Append(commaSafe(_Payment.Company))
        workLine.Append(delimiter)
        ' "SHORT" writes only the date. Any other value uses CStr of the date, which follows the
        ' current culture and can include the time.
        If pmtTimeStamp.ToUpper = "SHORT" Then
            workLine.Append(commaSafe(_Payment.PmtDate.ToShortDateString))
        Else
            workLine.Append(commaSafe(CStr(_Payment.PmtDate)))
        End If
        workLine.Append(delimiter)
        workLine.Append(commaSafe(_Payment.PmtMethod))
        workLine.Append(delimiter)
        workLine.Append(commaSafe(_Payment.BankAccount))
        workLine.Append(delimiter)
        workLine.Append(commaSafe(CStr(_Payment.PmtAmount)))
        workLine.Append(delimiter)

        ' A configured conversion value is written as it is, without passing through commaSafe.
        If safeAppSettings(currencyconversion) <> "" Then
            workLine.Append(safeAppSettings(currencyconversion))
        Else
            workLine.Append(commaSafe(_Payment.Currency))
        End If
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.WHParameter1)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.WHParameter2)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.WHParameter3)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.WHParameter4)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.WHParameter5)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.WHParameter6)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.WHParameter7)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.WHParameter8)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.WHParameter9)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.WHParameter10)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.ProcAcctType)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.ProcAcctID)))
        workLine.Append(delimiter)
        ' Value is read directly, so TotalSurchargeAmount must hold a value here.
        workLine.Append(commaSafe(CStr(_Payment.TotalSurchargeAmount.Value)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.UDF1)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.UDF2)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.UDF3)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.UDF4)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.UDF5)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.UDF6)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.UDF7)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.UDF8)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.UDF9)))
        workLine.Append(delimiter)
        workLine.Append(commaSafe((_Payment.UDF10)))
        workLine.Append(delimiter)
        'Loop through the _PmtDetailsList and create a line for each one
        Dim remainingAmount As Decimal = _Payment.PmtAmount
        Dim hasDetails As Boolean = False

        If Not _Payment.PmtDetails Is Nothing AndAlso _Payment.PmtDetails.Count > 0 Then
            For Each pmtLine As PaymentSendDetails In _Payment.PmtDetails
                Dim detailLine As New StringBuilder(workLine.ToString)
                ' With tranName "TRANNO", "INV-3" splits into two pieces and only "INV" is
                ' written. "A-B-C" has three pieces, so the loop rejoins all but the last and
                ' writes "A-B".
                splitTranName = Split(pmtLine.InvoiceToPay, "-")
                If tranName.ToUpper = "TRANNO" Then
                    If splitTranName.Count > 2 Then
                        '---That is a problem, set the first two in any case and then put the rest in the next fields
                        concatTranName = ""
                        For pieceIndex As Integer = 0 To splitTranName.Length - 1
                            Dim splitPiece As String = splitTranName(pieceIndex)
                            ' The second-to-last piece is added without a trailing dash and the
                            ' last piece is skipped. This drops exactly the final "-suffix".
                            If pieceIndex = splitTranName.Length - 2 Then
                                concatTranName = concatTranName & splitPiece
                            ElseIf pieceIndex = splitTranName.Length - 1 Then
                            Else
                                concatTranName = concatTranName & splitPiece & "-"
                            End If
                        Next
                        detailLine.Append(commaSafe(concatTranName))
                    Else
                        detailLine.Append(commaSafe(splitTranName(0)))
                    End If
                Else
                    detailLine.Append(commaSafe(pmtLine.InvoiceToPay))
                End If
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe(CStr(pmtLine.AmountToApply)))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe(CStr(pmtLine.InvoiceDate)))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe(pmtLine.CustomerPO))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe(pmtLine.BilledToCustomer))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe(pmtLine.SoldToCustomer))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe(pmtLine.InvoiceKey))
                detailLine.Append(delimiter)
                ' As with the payment surcharge, these nullable values are read with Value and
                ' must be set on each detail.
                detailLine.Append(commaSafe(CStr(pmtLine.SurchargeFee.Value)))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe(CStr(pmtLine.SurchargeFeePercentage.Value)))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe((pmtLine.SurchargeMessage)))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe((pmtLine.SurchargeReferenceNumber)))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe((pmtLine.UDF1)))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe((pmtLine.UDF2)))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe((pmtLine.UDF3)))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe((pmtLine.UDF4)))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe((pmtLine.UDF5)))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe((pmtLine.UDF6)))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe((pmtLine.UDF7)))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe((pmtLine.UDF8)))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe((pmtLine.UDF9)))
                detailLine.Append(delimiter)
                detailLine.Append(commaSafe((pmtLine.UDF10)))

                ' Each detail becomes its own row, so a payment with three invoices produces three
                ' rows that share the payment columns.
                exportLines.Add(detailLine)
                remainingAmount -= pmtLine.AmountToApply
            Next
            hasDetails = True
        End If

        ' Without details, a single row carries the whole payment amount whatever the flag says.
        ' With details, the extra row appears only when the flag is set and money remains, for
        ' example 10 out of 100.
        If (createForUnappliedAmt AndAlso remainingAmount > 0) OrElse Not hasDetails Then
            Dim cashOnlyLine As New StringBuilder(workLine.ToString)
            ' The empty InvoiceToPay column comes first, then the amount in the AmountToApply
            ' position. The five delimiters that follow leave the InvoiceDate to InvoiceKey
            ' columns empty, and the row then stops.
            cashOnlyLine.Append(delimiter)
            cashOnlyLine.Append(commaSafe(CStr(remainingAmount)))
            cashOnlyLine.Append(delimiter)
            cashOnlyLine.Append(delimiter)
            cashOnlyLine.Append(delimiter)
            cashOnlyLine.Append(delimiter)
            cashOnlyLine.Append(delimiter)
            exportLines.Add(cashOnlyLine)
        End If


        ' Appending joins the rows with CRLF and adds a final CRLF, so the next append starts on a
        ' fresh line.
        If File.Exists(copyfileName) Then
            Dim singleLineText As String = String.Join(vbCrLf, exportLines)
            File.AppendAllText(copyfileName, singleLineText & vbCrLf)
        Else
            ' The legacy FileOpen and PrintLine calls write each row followed by a line break to
            ' the temporary name first.
            Dim tempfileNumber As Long = FreeFile()
            FileOpen(tempfileNumber, tempfileName, OpenMode.Output)
            For Each singleLine In exportLines
                PrintLine(tempfileNumber, singleLine.ToString)
            Next
            FileClose(tempfileNumber)
            ' When the configured suffix is itself ".tmp", the temporary file already has the
            ' final name and no move is needed. Otherwise File.Move gives the file its final name
            ' only after it has been fully written.
            If Not outfileSuffix = temporarySuffix Then
                ' This rebuilds the same name set in the constructor, from unchanged fields.
                copyfileName = outfilePath & outfilePrefix & timeStamp & outfileSuffix
                'any rename needs to correlate 1 to 1 with the tmp name
                File.Move(tempfileName, copyfileName)
            End If
        End If
        Return True

    End Function

    ''' <summary>
    ''' Only the optional separator and quote have defaults. The configured delimiter is always
    ''' checked as well, so both "," and, for example, ";" trigger quoting.
    ''' </summary>
    Private Function commaSafe(ByVal toCheck As String, Optional ByVal separator As String = ",", _
                                        Optional ByVal quote As String = """") As String
        ' A Nothing value becomes an empty field rather than failing.
        If IsNothing(toCheck) Then
            Return ""
        End If
        ' A comma or the configured delimiter quotes the field, and quotes inside it are doubled.
        If InStr(toCheck, separator) OrElse InStr(toCheck, delimiter) Then
            ' With delimiter ";", the value a;b"c becomes "a;b""c" with its inner quote doubled.
            ' Values without a separator are returned unchanged, quotes included.
            Return quote & toCheck.Replace(quote, quote & quote) & quote
        Else
            Return toCheck
        End If
    End Function

    Private Function fileNameSafe(ByVal toCheck As String) As String
        For Each invalidChar As Char In Path.GetInvalidFileNameChars()
            toCheck = toCheck.Replace(invalidChar, "_"c)
        Next
        Return toCheck
    End Function

    ''' <summary>
    ''' AppSettings lookups that throw or return Nothing both become "", so callers can compare with
    ''' "" instead of checking for Nothing.
    ''' </summary>
    Private Function safeAppSettings(ByRef appKey As String) As String
        Dim result As String
        Try
            result = Configuration.ConfigurationManager.AppSettings(appKey)
        Catch ex As Exception
            result = ""
        End Try
        If IsNothing(result) Then
            result = ""
        End If
        Return result
    End Function

End Class
