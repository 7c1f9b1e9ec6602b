' Writes an approved payment as semicolon-delimited text records appended to an output file: one
' "P" header record followed by "D" detail records. The constructor reads file settings from the
' application configuration and builds a timestamp according to setTimeStamp. It then derives the
' file name from prefix, company, timestamp and suffix, and sets exportReady when the output
' directory exists. exportPayments assembles every record in memory and appends them to that file
' in order. The two share state through fields: the computed file names, the delimiter and the
' unapplied-amount flag.
Imports System.Text

Public Class ExportSageX3


    ''' <summary>
    ''' Set only in the constructor: True when outfilePath and outfileSuffix are non-empty and the
    ''' directory exists; path and suffix are normalized only in that case.
    ''' </summary>
    Public exportReady As Boolean = False

    ''' <summary>
    ''' These initializers run before the constructor body, so the constructor sees the configured
    ''' values, each an empty string when its key is missing.
    ''' </summary>
    Dim outfilePath As String = Me.safeAppSettings("outfilePath")                 ' Just the pathname.
    Dim outfilePrefix As String = Me.safeAppSettings("outfilePrefix")             ' Name of the file without the timestamp/date or the suffix.
    Dim outfileSuffix As String = Me.safeAppSettings("outfileSuffix")             ' File expentsion.
    Dim temporarySuffix As String                                                 ' Suffix for the temporary file name - overwritten later.
    Dim timeStamp As String                                                       ' Timestamp part of the filename - overwritten later.
    Dim setTimeStamp As String = Me.safeAppSettings("setTimeStamp")               ' Which method to follow for appending timeStamp
    Dim dailyCutoff As String = Me.safeAppSettings("dailyCutoff")                 ' The hour for the daily timestamp to increment - always assume the 24 hour clock for this and starts at 0'
    Dim tranName As String = Me.safeAppSettings("tranName")
    Dim pmtTimeStamp As String = Me.safeAppSettings("pmtTimeStamp")
    Dim tempfileName As String                                                  ' The name of the file with the temporary suffix in place.
    Dim copyfileName As String                                                  ' The final change to the name of the file with the real file suffix.

    ''' <summary>
    ''' Field separator for every record; commaSafe also quotes any value that contains it.
    ''' </summary>
    Dim delimiter As String = ";"

    ''' <summary>
    ''' Reused across invoices by exportPayments to build column 11; concatTranName is reset before
    ''' each multi-part name.
    ''' </summary>
    Dim splitTranName() As String
    Dim concatTranName As String

    Private createForUnappliedAmt As Boolean


    Public Sub New(ByRef _Payment As PaymentSend, ByVal createLineForUnappliedAmt As Boolean)

        ' With the default "24", Now.Hour (0 to 23) is never at or past the cutoff, so daily mode
        ' uses today's date; a cutoff of 0 is excluded explicitly with the same effect.
        If dailyCutoff = "" Then
            dailyCutoff = "24"
        End If

        ' The mode match ignores case. Daily gives year plus two-digit month and day (8 digits).
        ' Hourly adds the hour unpadded, so hour 9 adds "9" and hour 19 adds "19". Full adds
        ' two-digit hour, minute and second plus three-digit milliseconds (17 digits). None leaves
        ' it empty, and any other value, including empty, behaves like full.
        If setTimeStamp.ToLower = "daily" Then
            ' this parameter will append today's date, or the next day's date if past the cutoff time
            If Now.Hour >= dailyCutoff And dailyCutoff <> 0 Then
                Dim nextDay As Date = Now.AddDays(1)
                timeStamp = nextDay.Year.ToString & nextDay.Month.ToString("d2") & nextDay.Day.ToString("d2")
            Else
                timeStamp = Now.Year.ToString & Now.Month.ToString("d2") & Now.Day.ToString("d2")
            End If
        ElseIf setTimeStamp.ToLower = "hourly" Then
            timeStamp = Now.Year.ToString & Now.Month.ToString("d2") & Now.Day.ToString("d2") & Now.Hour.ToString
        ElseIf setTimeStamp.ToLower = "full" Then
            timeStamp = Now.Year.ToString & Now.Month.ToString("d2") & Now.Day.ToString("d2") & Now.Hour.ToString("d2") & Now.Minute.ToString("d2") & Now.Second.ToString("d2") & Now.Millisecond.ToString("d3")
        ElseIf setTimeStamp.ToLower = "none" Then
            timeStamp = ""
        Else
            ' default if value is empty or is invalid the value
            timeStamp = Now.Year.ToString & Now.Month.ToString("d2") & Now.Day.ToString("d2") & Now.Hour.ToString("d2") & Now.Minute.ToString("d2") & Now.Second.ToString("d2") & Now.Millisecond.ToString("d3")
        End If

        ' Company is inserted after the configured prefix with underscores as separators: an empty
        ' prefix and company C1 give "C1_", while prefix "EXP" or "EXP_" gives "EXP_C1_"; with no
        ' company the prefix stays as configured.
        If Not IsNothing(_Payment.Company) Then
            If outfilePrefix = "" Then
                outfilePrefix = _Payment.Company.ToString & "_"
            Else
                If outfilePrefix.Substring(outfilePrefix.Length - 1, 1) <> "_" Then
                    outfilePrefix = outfilePrefix & "_"
                End If
                outfilePrefix = outfilePrefix & _Payment.Company.ToString & "_"
            End If
        End If

        outfilePrefix = fileNamePart(outfilePrefix)                 ' Remove any pathnames that may have gotten typed in and used as a prefix.
        outfileSuffix = fileNamePart(outfileSuffix)                 ' Remove any pathnames that may have gotten typed in and used as a suffix.

        ' Directory.Exists is checked last, so an empty path or suffix never reaches the file
        ' system.
        exportReady = (outfilePath <> "") AndAlso (outfileSuffix <> "") AndAlso IO.Directory.Exists(outfilePath)

        If exportReady Then
            temporarySuffix = ".tmp"
            ' Ensures a separator between path and prefix and a dot before the suffix, so path
            ' "D:\out" and suffix "csv" become "D:\out\" and ".csv".
            If outfilePath.Substring(outfilePath.Length - 1, 1) <> "\" Then outfilePath = outfilePath & "\"
            If outfileSuffix.Substring(0, 1) <> "." Then outfileSuffix = "." & outfileSuffix
            createForUnappliedAmt = createLineForUnappliedAmt
        End If

        ' Names are built even when exportReady is False; the final name is path, prefix,
        ' timestamp and suffix, such as "D:\out\EXP_C1_" followed by the timestamp and ".csv".
        copyfileName = outfilePath & outfilePrefix & timeStamp & outfileSuffix
        tempfileName = outfilePath & outfilePrefix & timeStamp & temporarySuffix

    End Sub

    Public Function exportPayments(ByRef _Payment As PaymentSend, ByRef _PmtReturn As PaymentReturn) As Boolean

        Dim fileLines As List(Of StringBuilder)
        Dim paymentHeader As StringBuilder

        Dim sbErr As New StringBuilder

        If sbErr.Length > 0 Then
            _PmtReturn.Result = False
            _PmtReturn.Value = "Error Code 7FF642: Required Header fields missing: " & sbErr.ToString().Substring(0, sbErr.ToString().Length - 1)
            Return False
        End If

        fileLines = New List(Of StringBuilder)

        ' Post heading record
        paymentHeader = New StringBuilder("P")
        ' ProcAcctType "ACH" or "EFT", matched with exact case, selects REACH and LSACH for
        ' columns 4 and 17; every other value, including lower case or Nothing, selects RECCL and
        ' LCKS.
        Dim acctType1 As String = ""
        Dim acctType2 As String = ""

        If _Payment.ProcAcctType = "ACH" Or _Payment.ProcAcctType = "EFT" Then   '---- ACH or EFT payment
            acctType1 = "REACH"
            acctType2 = "LSACH"
        Else                                                                    '----- Credit Card payment 
            acctType1 = "RECCL"
            acctType2 = "LCKS"
        End If


        ' Column 1 is the "P" record type; each delimiter opens the next column, so empty columns
        ' appear as consecutive delimiters, and the numbered comments count columns that way.
        paymentHeader.Append(delimiter)                '  column 2
        paymentHeader.Append(delimiter)                '  column 3
        paymentHeader.Append(acctType1)                       '  column 4
        paymentHeader.Append(delimiter)                '  column 5
        paymentHeader.Append(delimiter)                '  column 6
        paymentHeader.Append(commaSafe(_Payment.PmtID, ",", """"))                    '  column 7 - check no
        paymentHeader.Append(delimiter)                '  column 8
        paymentHeader.Append(commaSafe(_Payment.Customer, ",", """"))                      '  column 9
        paymentHeader.Append(delimiter)                '  column 10
        paymentHeader.Append(commaSafe(_Payment.WHParameter1, ",", """"))                      '  column 11
        paymentHeader.Append(delimiter)                '  column 12
        paymentHeader.Append(commaSafe(_Payment.WHParameter2, ",", """"))                      '  column 13
        paymentHeader.Append(delimiter)                '  column 14
        paymentHeader.Append(commaSafe(_Payment.WHParameter3, ",", """"))                      '  column 15
        paymentHeader.Append(delimiter)                '  column 16
        paymentHeader.Append(acctType2)                       '  column 17
        paymentHeader.Append(delimiter)                '  column 18
        paymentHeader.Append(commaSafe(_Payment.WHParameter4, ",", """"))                      '  column 19
        paymentHeader.Append(delimiter)                '  column 20
        paymentHeader.Append(commaSafe(_Payment.WHParameter5, ",", """"))                      '  column 21
        paymentHeader.Append(delimiter)                '  column 22
        paymentHeader.Append(commaSafe("2", ",", """"))                                    '  column 23
        paymentHeader.Append(delimiter)                '  column 24
        paymentHeader.Append(commaSafe(_Payment.Currency, ",", """"))               '  column 25
        paymentHeader.Append(delimiter)                '  column 26
        paymentHeader.Append(commaSafe(_Payment.PmtAmount, ",", """"))               '  column 27
        paymentHeader.Append(delimiter)                '  column 28
        ' Columns 29 and 31 both hold the payment date as yyyyMMdd, with no separator between the
        ' three parts, so month 3 and day 7 appear as "03" and "07" after the year.
        paymentHeader.Append(commaSafe(_Payment.PmtDate.Year.ToString, ",", """"))    ' column 29
        paymentHeader.Append(commaSafe(_Payment.PmtDate.Month.ToString("d2"), ",", """"))    ' column 29
        paymentHeader.Append(commaSafe(_Payment.PmtDate.Day.ToString("d2"), ",", """"))    ' column 29
        paymentHeader.Append(delimiter)                '  column 30
        paymentHeader.Append(commaSafe(_Payment.PmtDate.Year.ToString, ",", """"))   '  column 31
        paymentHeader.Append(commaSafe(_Payment.PmtDate.Month.ToString("d2"), ",", """"))   '  column 31
        paymentHeader.Append(commaSafe(_Payment.PmtDate.Day.ToString("d2"), ",", """"))   '  column 31
        paymentHeader.Append(delimiter)                '  column 32
        ' Each record ends with CRLF, so the builders can be written back to back.
        paymentHeader.Append(vbCrLf)

        'write the data
        Dim paymentRemainder As Decimal = _Payment.PmtAmount
        Dim hasDetails As Boolean = False

        ' The header is added first, so it is always the first record written.
        fileLines.Add(paymentHeader)
        If Not _Payment.PmtDetails Is Nothing AndAlso _Payment.PmtDetails.Count > 0 Then
            For Each invoice As PaymentSendDetails In _Payment.PmtDetails
                Dim detail As New StringBuilder("D")

                detail.Append(delimiter)                        ' column 2
                detail.Append(delimiter)                        ' column 3
                detail.Append(delimiter)                        ' column 4
                detail.Append(commaSafe(_Payment.WHParameter1, ",", """"))              ' column 5
                detail.Append(delimiter)                        ' column 6
                detail.Append(commaSafe(_Payment.Customer, ",", """"))                              ' column 7
                detail.Append(delimiter)                        ' column 8
                ' A negative amount is classed as CSMEM before the prefix test, so a negative "SC"
                ' invoice is still CSMEM; column 20 writes Math.Abs, so the sign survives only in
                ' this code. Example: -25 gives CSMEM and 25.
                If invoice.AmountToApply < 0 Then                              ' column 9
                    detail.Append(commaSafe("CSMEM", ",", """"))
                ElseIf invoice.InvoiceToPay.StartsWith("SC") Then
                    detail.Append(commaSafe("CSSCI", ",", """"))
                Else
                    detail.Append(commaSafe("CSINV", ",", """"))
                End If
                detail.Append(delimiter)                        ' column 10
                ' Column 11 drops the last dash-separated segment: "AB-12-3" has three parts and
                ' becomes "AB-12"; with two parts only the first is kept, so "AB-12" gives "AB";
                ' with no dash the value is unchanged.
                splitTranName = Split(invoice.InvoiceToPay, "-")
                If splitTranName.Count > 2 Then
                    concatTranName = ""
                    For itemIndex As Integer = 0 To splitTranName.Length - 1
                        Dim itemValue As String = splitTranName(itemIndex)
                        ' The second-to-last segment is appended without a trailing dash and the
                        ' last is skipped, so the joined name never ends in a dash.
                        If itemIndex = splitTranName.Length - 2 Then
                            concatTranName &= itemValue
                        ElseIf itemIndex = splitTranName.Length - 1 Then
                            'concatenation completed
                        Else
                            concatTranName &= itemValue & "-"
                        End If
                    Next
                    detail.Append(commaSafe(concatTranName, ",", """"))                      ' column 11
                Else
                    detail.Append(commaSafe(splitTranName(0), ",", """"))                      ' column 11
                End If
                detail.Append(delimiter)                        ' column 12
                detail.Append(delimiter)                        ' column 13
                detail.Append(commaSafe(_Payment.Customer, ",", """"))                              ' column 14
                detail.Append(delimiter)                        ' column 15
                detail.Append(delimiter)                        ' column 16
                detail.Append(delimiter)                        ' column 17
                detail.Append(commaSafe(_Payment.Currency, ",", """"))                      ' column 18
                detail.Append(delimiter)                        ' column 19
                detail.Append(commaSafe(Math.Abs(invoice.AmountToApply), ",", """"))                  ' column 20
                detail.Append(delimiter)                        ' column 21
                detail.Append(delimiter)                        ' column 22
                detail.Append(delimiter)                        ' column 23
                detail.Append(delimiter)                        ' column 24
                detail.Append(vbCrLf)

                fileLines.Add(detail)
                paymentRemainder -= invoice.AmountToApply
            Next
            hasDetails = True
        End If
        ' A remainder record is added when the flag is set and something is left, and always when
        ' there were no details, in which case it carries the whole PmtAmount. It puts the amount
        ' in column 2 followed by five empty columns, a shorter layout than invoice details.
        If (createForUnappliedAmt AndAlso paymentRemainder > 0) OrElse (Not hasDetails) Then
            Dim remainderDetail As New StringBuilder("D")
            remainderDetail.Append(delimiter)
            remainderDetail.Append(commaSafe(paymentRemainder, ",", """"))
            remainderDetail.Append(delimiter)
            remainderDetail.Append(delimiter)
            remainderDetail.Append(delimiter)
            remainderDetail.Append(delimiter)
            remainderDetail.Append(delimiter)
            remainderDetail.Append(vbCrLf)

            fileLines.Add(remainderDetail)

        End If

        ' AppendAllText creates the file if absent and otherwise appends, so payments sharing a
        ' file name, as within one daily or hourly period, accumulate in one file; each line opens
        ' and closes the file.
        For Each fileLine As StringBuilder In fileLines
            IO.File.AppendAllText(copyfileName, fileLine.ToString)
        Next
        ' Returns True after writing; file errors are not caught in this method and reach the
        ' caller.
        Return True

    End Function

    ''' <summary>
    ''' Each character that Path.GetInvalidFileNameChars reports, including directory separators,
    ''' becomes an underscore, so "out\pre" turns into "out_pre"; only the prefix and suffix pass
    ''' through this, never outfilePath.
    ''' </summary>
    Private Function fileNamePart(ByVal namePart As String) As String
        For Each invalidChar As Char In IO.Path.GetInvalidFileNameChars()
            namePart = namePart.Replace(invalidChar, "_"c)
        Next
        Return namePart
    End Function

    ''' <summary>
    ''' The value is quoted only when it contains the separator, a comma by default, or the file's
    ''' delimiter. Nothing gives an empty string.
    ''' </summary>
    Private Function commaSafe(ByVal toCheck As String, Optional ByVal separator As String = ",", Optional ByVal quote As String = """") As String
        If IsNothing(toCheck) Then Return ""
        ' InStr returns a 1-based position or 0, and a nonzero result counts as True; "A;B" comes
        ' back wrapped in double quotes, while "AB" is returned as is.
        If InStr(toCheck, separator) OrElse InStr(toCheck, delimiter) Then
            Return quote & toCheck & quote
        Else
            Return toCheck
        End If
    End Function

    ''' <summary>
    ''' A missing key or a configuration exception gives an empty string; because field initializers
    ''' call it, it runs before the constructor body.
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

End Class
