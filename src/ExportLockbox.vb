' Appends one payment at a time to a fixed-width lockbox file whose records are told apart by
' their first character: 1 file header, 2 group, 5 lockbox header, 6 payment, 4 payment line, 7
' lockbox total, 8 totals and 9 file total. The constructor reads app settings, builds a file
' prefix per company, currency and account type, and finds the newest matching file.
' exportPayments relies on that state from the same instance. It either starts fresh records or
' reloads the newest file's records, leaving out its 8 and 9 lines and its same-day 7 line. It
' then adds the new lines with updated counts and sums, writes them to a .tmp file, and renames
' that file into place.
Imports System.Text
Imports System.IO
Imports System.Globalization
Imports System.Configuration

''' <summary>
''' Each instance fixes its file names and newest file once, in the constructor, so files written
''' after construction are not seen by its exportPayments.
''' </summary>
Public Class ExportLockbox
    ''' <summary>
    ''' True only when outfilePath and outfileSuffix are set and the folder exists; otherwise
    ''' mostRecentFile stays Nothing and temporarySuffix is unset.
    ''' </summary>
    Public exportReady As Boolean = False
    Private outfilePath As String
    Private outfilePrefix As String
    Private outfileSuffix As String
    Private temporarySuffix As String
    Private bankOrigin As String
    Private bankRouting As String
    Private bankLockbox As String
    ''' <summary>
    ''' Side choice for GetValidString: kLeft keeps the value at the start and pads or cuts at the
    ''' end, while kRight right-aligns it and cuts from the front.
    ''' </summary>
    Private Const kLeft As Int16 = 0
    Private Const kRight As Int16 = 1
    ''' <summary>
    ''' Set to the detail count by exportPayments and raised by one when an unapplied line is added;
    ''' it numbers that line and keeps its value between calls on the same instance.
    ''' </summary>
    Public _pmtCount As Int16
    Private _pmtDate As String
    ''' <summary>
    ''' Day gap at which a new file is started instead of appending. With the default 0 every gap
    ''' reaches it, so appending needs a positive setting: with 2, a newest file from yesterday (gap
    ''' 1) is appended to, while one from three days back (gap 3) is not.
    ''' </summary>
    Private cutoffDays As Int16 = 0
    ''' <summary>
    ''' Calendar-day gap between the newest file's name stamp and this run's stamp; stays 0 when
    ''' there is no newest file.
    ''' </summary>
    Private recentCurrentDiff As Int16 = 0
    ''' <summary>
    ''' Goes into both file names, and exportPayments parses the newest file's stamp back with the
    ''' same pattern, so the two formats must match.
    ''' </summary>
    Private timeStamp As String
    Private hourCutoff As Int16 = 0
    Private fileDate As Date = Date.Now
    Private afterCutoff As Boolean = False
    Private tempfileName As String
    Private copyfileName As String
    ''' <summary>
    ''' Full path of the newest matching file, or Nothing when none exists or the exporter is not
    ''' ready.
    ''' </summary>
    Private mostRecentFile As String
    Private procAcct As String = "CC"
    Private procAcctNum As String = "0001"
    Private createForUnappliedAmt As Boolean

    Public Sub New(ByRef _Payment As PaymentSend, createLineForUnappliedAmt As Boolean)
        ' safeAppSettings turns a missing key into an empty string. An empty dailyCutoff leaves 0;
        ' a non-numeric one, or an empty or non-numeric hourCutoff, makes this conversion throw.
        If safeAppSettings("dailyCutoff") <> "" Then Me.cutoffDays = safeAppSettings("dailyCutoff")
        Me.hourCutoff = safeAppSettings("hourCutoff")
        Me.outfilePath = safeAppSettings("outfilePath")
        Me.outfilePrefix = safeAppSettings("outfilePrefix")
        Me.outfileSuffix = safeAppSettings("outfileSuffix")
        ' Bank values come from per-payment keys such as "C1_USD_bankOrigin" for Company C1 and
        ' Currency USD; a missing key leaves a space-padded field in the records.
        Me.bankOrigin = safeAppSettings(_Payment.Company & "_" & _Payment.Currency & "_bankOrigin")
        Me.bankRouting = safeAppSettings(_Payment.Company & "_" & _Payment.Currency & "_bankRouting")
        Me.bankLockbox = safeAppSettings(_Payment.Company & "_" & _Payment.Currency & "_bankLockbox")
        ' Four-digit year, then month, day, hour, minute and second as two digits each, and
        ' milliseconds as three: 17 digits matching the pattern "yyyyMMddHHmmssfff".
        Me.timeStamp = Date.Now.Year.ToString("0000") & Date.Now.Month.ToString("00") & Date.Now.Day.ToString("00") & Date.Now.Hour.ToString("00") & Date.Now.Minute.ToString("00") & Date.Now.Second.ToString("00") & Date.Now.Millisecond.ToString("000")
        ' Any type other than "CC" is treated as ACH. procAcctNum goes into the file header;
        ' procAcct goes into the file prefix and the customer field of each 6 record.
        If _Payment.ProcAcctType = "CC" Then
            procAcct = "CC"
            procAcctNum = "0001"
        Else
            procAcct = "ACH"
            procAcctNum = "0002"
        End If

        ' At or after hourCutoff the file header names the next day: with hourCutoff 15 at 16:00 on
        ' the 31st of May, fileDate is the 1st of June. afterCutoff then forces a new file.
        If Me.hourCutoff <= Date.Now.Hour Then
            Me.fileDate = Date.Now.AddDays(1)
            Me.afterCutoff = True
        End If

        ' The prefix limits GetMostRecentFile to files of the same company, currency and account
        ' type: outfilePrefix "LBX" with C1, USD and CC gives "LBX_C1_USD_CC_". An empty setting
        ' uses ProcAcctType as given, while a set one uses the mapped procAcct, so a type X
        ' appears as X in the first case and as ACH in the second.
        If Not IsNothing(_Payment.Company) Then
            If Me.outfilePrefix = "" Then
                Me.outfilePrefix = _Payment.Company.ToString & "_" & _Payment.Currency.ToString & "_" & _Payment.ProcAcctType.ToString & "_"
            Else
                ' Ensures one underscore before the company, so "LBX" and "LBX_" give the same
                ' prefix.
                If Me.outfilePrefix.Substring(Me.outfilePrefix.Length - 1, 1) <> "_" Then
                    Me.outfilePrefix = Me.outfilePrefix & "_"
                End If
                Me.outfilePrefix = Me.outfilePrefix & _Payment.Company.ToString & "_" & _Payment.Currency.ToString & "_" & procAcct & "_"
            End If

        End If
        ' A backslash would act as a folder separator once these are joined to outfilePath.
        Me.outfilePrefix = Me.outfilePrefix.Replace("\", "_")
        Me.outfileSuffix = Me.outfileSuffix.Replace("\", "_")

        Me.exportReady = ((Me.outfilePath <> "") AndAlso (Me.outfileSuffix <> "") AndAlso Directory.Exists(Me.outfilePath))
        If Me.exportReady Then
            Me.temporarySuffix = ".tmp"
            ' Adds the separator that the name concatenations below rely on.
            If Me.outfilePath.Substring(Me.outfilePath.Length - 1, 1) <> "\" Then
                Me.outfilePath = Me.outfilePath & "\"
            End If
            ' A suffix set as "txt" becomes ".txt"; the Substring is only reached for a non-empty
            ' suffix.
            If Me.outfileSuffix.Substring(0, 1) <> "." Then
                Me.outfileSuffix = "." & Me.outfileSuffix
            End If
            Me.createForUnappliedAmt = createLineForUnappliedAmt
        End If
        ' Only a ready exporter looks, since Directory.GetFiles throws on an empty or missing
        ' outfilePath.
        If Me.exportReady Then Me.mostRecentFile = Me.GetMostRecentFile(Me.outfilePath, Me.outfilePrefix)
        ' Both names share prefix and stamp, so a finished temp file becomes the output file by a
        ' rename.
        Me.tempfileName = Me.outfilePath & Me.outfilePrefix & Me.timeStamp & Me.temporarySuffix
        Me.copyfileName = Me.outfilePath & Me.outfilePrefix & Me.timeStamp & Me.outfileSuffix
    End Sub 'new

    ''' <summary>
    ''' Builds every record in memory and writes only at the end, so an exception before the write
    ''' leaves the files on disk untouched.
    ''' </summary>
    Public Function exportPayments(ByRef _Payment As PaymentSend, ByRef _PmtReturn As PaymentReturn) As Boolean
        Dim requiredStrings As New StringBuilder
        Dim mostRecentFileDate As DateTime
        Dim bankEffectiveDate As DateTime
        Dim header1 As StringBuilder

        Dim daysToEffDate As Integer = 0
        ' Counts and sums start with the new payment already in them (one payment, its amount);
        ' the read loop adds what the newest file holds.
        Dim pmtCount As Integer = 1
        Dim totalPmtCount As Integer = 1

        'BAI Counts
        Dim lockboxCount As Integer = 1
        ' totalCredits sums every 7 record of the reloaded file and feeds the 8 record. totalLines
        ' sums only 6 records under lockboxes dated on the payment's day and feeds the new 7
        ' record.
        Dim totalCredits As Decimal = _Payment.PmtAmount
        Dim totalLines As Decimal = _Payment.PmtAmount

        If requiredStrings.Length > 0 Then
            _PmtReturn.Result = False
            _PmtReturn.Value = "Error Code 7FF642: Required Header fields missing: " & requiredStrings.ToString.Substring(0, requiredStrings.ToString.Length - 1)
            Return False
        End If

        Dim BAIstrs As New List(Of StringBuilder)

        If Me.mostRecentFile IsNot Nothing Then
            ' The stamp is the piece after the last underscore: a name ending "_<17 digits>.txt"
            ' yields that piece, and splitting on the dot leaves the digits.
            Dim mostRecentStrs As String() = Me.mostRecentFile.Split(New Char() {"_"c})
            Dim timeStampOfRecent As String = mostRecentStrs.Last
            Dim outFileDate As String() = timeStampOfRecent.Split(New Char() {"."c})
            mostRecentFileDate = DateTime.ParseExact(outFileDate(0), "yyyyMMddHHmmssfff", CultureInfo.InvariantCulture)
            bankEffectiveDate = DateTime.ParseExact(Me.timeStamp, "yyyyMMddHHmmssfff", CultureInfo.InvariantCulture)
            ' Only calendar dates count: a file stamped late yesterday and a run early today
            ' differ by 1.
            Me.recentCurrentDiff = DateDiff("d", mostRecentFileDate.Date, bankEffectiveDate.Date)
        End If

        ' Starts fresh with file header and group records when the gap has reached cutoffDays,
        ' there is no earlier file, or the run is past hourCutoff; otherwise it reloads the newest
        ' file.
        If Me.recentCurrentDiff >= Me.cutoffDays Or Me.mostRecentFile Is Nothing Or Me.afterCutoff Then
            header1 = New StringBuilder("1")
            header1.Append("00")
            header1.Append(Me.GetValidString(Me.bankOrigin, 10, " ", kRight))
            header1.Append(Me.GetValidString(Me.bankRouting, 10, " ", kRight))
            ' kRight keeps the rightmost characters, so only the last two digits of the year are
            ' kept.
            header1.Append(Me.GetValidString(Me.fileDate.Year.ToString, 2, " ", kRight))
            header1.Append(Me.GetValidString(Me.fileDate.Month.ToString, 2, "0", kRight))
            header1.Append(Me.GetValidString(Me.fileDate.Day.ToString, 2, "0", kRight))
            header1.Append(Me.GetValidString(procAcctNum, 4, "0", kRight))
            header1.Append(Me.GetValidString("", 57, " ", kRight))
            BAIstrs.Add(header1)

            Dim group As New StringBuilder("2")
            group.Append("00")
            group.Append(Me.GetValidString(Me.bankOrigin, 10, " ", kRight))
            group.Append(" ")
            group.Append(Me.GetValidString(Me.bankRouting, 10, " ", kRight))
            group.Append(Me.GetValidString("", 10, " ", kRight)) 'group credit
            group.Append(Me.GetValidString("0", 10, "0", kRight)) 'group debit
            group.Append("400")
            group.Append("080")
            group.Append("0080")
            group.Append("2")
            group.Append(Me.GetValidString("", 38, " ", kRight))
            BAIstrs.Add(group)
        Else
            ' The newest file becomes the target, so the write below finds it and replaces it.
            Me.copyfileName = Me.mostRecentFile
            Using mostRecentReader As New StreamReader(Me.mostRecentFile)
                Dim lineFile As String = Nothing
                While mostRecentReader.Peek >= 0
                    lineFile = mostRecentReader.ReadLine
                    Dim newLine As New StringBuilder
                    Dim writeHeader As Boolean = True

                    ' A 5 record holds its date as yymmdd at offset 14, after "5", the three-digit
                    ' number, three spaces and the seven-character bank lockbox. daysToEffDate
                    ' keeps the gap from the last 5 record seen to the payment. lockboxCount rises
                    ' once per 5 record, so it ends one past the number of lockboxes.
                    If lineFile.StartsWith("5") Then
                        Dim dt As String = lineFile.Substring(14, 6)
                        Dim yy As String = dt.Substring(0, 2)
                        Dim mm As String = dt.Substring(2, 2)
                        Dim dd As String = dt.Substring(4, 2)
                        Dim pmtDate As Date = mm & "/" & dd & "/" & yy
                        daysToEffDate = DateDiff("d", pmtDate.Date, _Payment.PmtDate.Date)
                        lockboxCount += 1
                    End If
                    If lineFile.StartsWith("6") Then
                        ' Only payments under a lockbox dated on the payment's day count toward
                        ' its 7 total. The amount is ten digits at offset 7, the last two being
                        ' cents, so "0000012345" reads as 123.45.
                        If daysToEffDate = 0 Then
                            Dim wholeDollars As String = lineFile.Substring(6 + 1, 8)
                            Dim pennies As String = lineFile.Substring(6 + 9, 2)
                            Dim pmtAmt As Decimal = wholeDollars & "." & pennies
                            totalLines += pmtAmt
                            pmtCount += 1
                        End If
                    End If
                    ' A 7 record has its date at offset 15, its count at 21 and its ten-digit
                    ' amount at 24. The record for the payment's day is dropped because a new one
                    ' is written below. Its count and amount still enter the file totals, which is
                    ' why the new payment adds only itself.
                    If lineFile.StartsWith("7") Then
                        Dim dt As String = lineFile.Substring(14 + 1, 6)
                        Dim yy As String = dt.Substring(0, 2)
                        Dim mm As String = dt.Substring(2, 2)
                        Dim dd As String = dt.Substring(4, 2)
                        Dim pmtDate As Date = mm & "/" & dd & "/" & yy
                        If DateDiff("d", pmtDate.Date, _Payment.PmtDate.Date) = 0 Then
                            writeHeader = False
                        End If
                        Dim lbxPmtTot As Int16 = lineFile.Substring(21, 3)
                        Dim wholeDollars As String = lineFile.Substring(21 + 3, 8)
                        Dim pennies As String = lineFile.Substring(21 + 11, 2)
                        Dim lbxTotalAmt As Decimal = wholeDollars & "." & pennies
                        totalCredits += lbxTotalAmt
                        totalPmtCount += lbxPmtTot
                    End If
                    If lineFile.StartsWith("8") Then
                    End If
                    If lineFile.StartsWith("9") Then
                    End If
                    ' 8 and 9 records are never copied; new ones with updated totals close the
                    ' file.
                    If writeHeader And Not lineFile.StartsWith("8") And Not lineFile.StartsWith("9") Then
                        newLine.Append(lineFile)
                        BAIstrs.Add(newLine)
                    End If
                End While
            End Using
        End If

        ' A new lockbox opens for a new file or when the last lockbox is dated before the payment;
        ' a payment dated on or before that day joins it.
        If Me.recentCurrentDiff >= Me.cutoffDays Or daysToEffDate >= 1 Or Me.mostRecentFile Is Nothing Or Me.afterCutoff Then
            Dim lockboxHeader As New StringBuilder("5") 'lockbox header 010
            ' In a new file lockboxCount is 1, giving "001"; when appending it is one past the
            ' last lockbox.
            lockboxHeader.Append(Me.GetValidString(lockboxCount, 3, "0", kRight)) 'lockbox number
            lockboxHeader.Append("   ")
            lockboxHeader.Append(Me.GetValidString(Me.bankLockbox, 7, " ", kRight)) 'bank lockbox
            lockboxHeader.Append(Me.GetValidString(_Payment.PmtDate.Year.ToString, 2, " ", kRight))
            lockboxHeader.Append(Me.GetValidString(_Payment.PmtDate.Month.ToString, 2, "0", kRight))
            lockboxHeader.Append(Me.GetValidString(_Payment.PmtDate.Day.ToString, 2, "0", kRight))
            lockboxHeader.Append(Me.GetValidString(Me.bankOrigin, 10, " ", kRight))
            ' Unlike the other bank fields here, bankRouting is left-aligned.
            lockboxHeader.Append(Me.GetValidString(Me.bankRouting, 10, " ", kLeft))
            lockboxHeader.Append(Me.GetValidString("", 50, " ", kRight))
            BAIstrs.Add(lockboxHeader)
        Else
            ' The payment joins the latest lockbox, the last 5 record read.
            lockboxCount -= 1
        End If
        'pmtDetailHeader
        Dim pmtDetailHeader As New StringBuilder("6") 'Detail header 070
        pmtDetailHeader.Append(Me.GetValidString(lockboxCount, 3, "0", kRight))
        ' The payment's position in its lockbox: 1 in a new lockbox, or one past the same-day 6
        ' records when joining one.
        pmtDetailHeader.Append(Me.GetValidString(pmtCount, 3, "0", kRight)) 'pmtid in lockbox
        ' The decimal point is dropped and the digits right-aligned in ten zeros, so 123.45
        ' becomes "0000012345", the form the read loop parses back.
        pmtDetailHeader.Append(Me.GetValidString(Replace(_Payment.PmtAmount.ToString("0.00"), ".", ""), 10, "0", kRight))
        pmtDetailHeader.Append(Me.GetValidString("0", 9, "0", kLeft)) 'Item Sequence Num
        pmtDetailHeader.Append(Me.GetValidString("0", 14, "0", kLeft)) 'BAI2.0 checknum
        pmtDetailHeader.Append(Me.GetValidString(" ", 3, " ", kLeft)) 'Customer Reference
        ' The account letters and customer fill 27 characters, cut at the end if longer.
        pmtDetailHeader.Append(Me.GetValidString(Me.procAcct & _Payment.Customer, 27, " ", kLeft))

        BAIstrs.Add(pmtDetailHeader)

        ' Each detail subtracts its amount; what remains is the unapplied part.
        Dim pmtAppliedAmt As Decimal = _Payment.PmtAmount
        Dim dtlsOrInvcUsed As Boolean = False

        If Not _Payment.PmtDetails Is Nothing Then
            If _Payment.PmtDetails.Count > 0 Then
                For Each Details As PaymentSendDetails In _Payment.PmtDetails
                    Dim tranStructure As String = safeAppSettings("tranName")
                    ' Details are numbered from "01" by list position.
                    Dim tn As Integer = _Payment.PmtDetails.IndexOf(Details) + 1
                    Dim tranNum As String = tn.ToString("00")
                    ' Only the text before the first hyphen of InvoiceToPay reaches the record.
                    Dim splitInvoices As String() = Split(Details.InvoiceToPay, "-")
                    If tranStructure.ToUpper = "TRANNO" Then
                        If splitInvoices.Count > 2 Then
                            Dim combineInvoices As String = ""
                            For invcIndex As Integer = 0 To splitInvoices.Length - 1
                                Dim invcPart As String = splitInvoices(invcIndex)
                                If invcIndex = splitInvoices.Length - 2 Then
                                    combineInvoices &= invcPart
                                ElseIf invcIndex <> splitInvoices.Length - 1 Then
                                    combineInvoices &= invcPart & "-"
                                End If
                            Next
                        Else
                            Dim tmptestInvc As String = splitInvoices(0)
                        End If
                    Else
                        Dim invcPart = Details.InvoiceToPay
                    End If
                    Dim pmtDetailLine As New StringBuilder("4") 'pmt detail 075
                    pmtDetailLine.Append(Me.GetValidString(lockboxCount, 3, "0", kRight))
                    pmtDetailLine.Append(Me.GetValidString(pmtCount, 3, "0", kRight))
                    pmtDetailLine.Append(Me.GetValidString("6", 1, "0", kRight))
                    pmtDetailLine.Append(Me.GetValidString(tranNum, 2, " ", kRight))
                    ' Account and invoice together always take 17 characters. A first part of 10
                    ' or more characters is cut to 10 behind a seven-character "0" field. A
                    ' shorter one is right-aligned, so "12345" follows "0" and eleven spaces.
                    If splitInvoices(0).Length >= 10 Then
                        pmtDetailLine.Append(Me.GetValidString("0", 7, " ", kLeft)) 'account 
                        pmtDetailLine.Append(Me.GetValidString(Replace(splitInvoices(0), "-", ""), 10, "0", kLeft))
                    Else
                        pmtDetailLine.Append(Me.GetValidString("0", 17 - splitInvoices(0).Length, " ", kLeft))
                        pmtDetailLine.Append(Me.GetValidString(Replace(splitInvoices(0), "-", ""), splitInvoices(0).Length, "0", kLeft))
                    End If
                    pmtDetailLine.Append(Me.GetValidString(Replace(Details.AmountToApply.ToString("0.00"), ".", ""), 10, "0", kRight)) 'lineAmt
                    pmtDetailLine.Append(Me.GetValidString("0", 10, "0", kLeft))

                    BAIstrs.Add(pmtDetailLine)
                    pmtAppliedAmt = Decimal.Subtract(pmtAppliedAmt, Details.AmountToApply)


                Next
                dtlsOrInvcUsed = True
                ' Reset only when details exist; with none, the value from earlier calls on this
                ' instance stays.
                _pmtCount = _Payment.PmtDetails.Count
            End If

        End If

        'create line for UNAPPLIED amount
        If Me.createForUnappliedAmt AndAlso pmtAppliedAmt > 0 AndAlso pmtAppliedAmt <> _Payment.PmtAmount OrElse dtlsOrInvcUsed = False Then
            ' Continues the detail numbers: after three details this line is "04".
            Dim unappliedPmts As String = (_pmtCount + 1).ToString("00")

            'unapplied amount
            Dim pmtUnapplied As New StringBuilder("4")
            pmtUnapplied.Append(Me.GetValidString(lockboxCount, 3, "0", kRight))
            pmtUnapplied.Append(Me.GetValidString(pmtCount, 3, "0", kRight))
            pmtUnapplied.Append(Me.GetValidString("6", 1, "0", kRight))
            pmtUnapplied.Append(Me.GetValidString(unappliedPmts, 2, " ", kRight))
            pmtUnapplied.Append(Me.GetValidString("0", 7, " ", kLeft)) 'account
            pmtUnapplied.Append(Me.GetValidString("9", 10, "9", kLeft)) 'Tran#
            pmtUnapplied.Append(Me.GetValidString(Replace(pmtAppliedAmt.ToString("0.00"), ".", ""), 10, "0", kRight))
            pmtUnapplied.Append(Me.GetValidString("0", 10, "0", kLeft))

            BAIstrs.Add(pmtUnapplied)
            _pmtCount += 1
        End If

        'pmtDetailTotal
        Dim pmtDetailTotal As New StringBuilder("7") 'detail total 080
        pmtDetailTotal.Append(Me.GetValidString(lockboxCount, 3, "0", kRight))
        ' With kRight the space stays last, giving "000 ".
        pmtDetailTotal.Append(Me.GetValidString(" ", 4, "0", kRight))
        pmtDetailTotal.Append(Me.GetValidString(Me.bankLockbox, 7, " ", kLeft))
        pmtDetailTotal.Append(Me.GetValidString(_Payment.PmtDate.Year.ToString, 2, " ", kRight))
        pmtDetailTotal.Append(Me.GetValidString(_Payment.PmtDate.Month.ToString, 2, "0", kRight))
        pmtDetailTotal.Append(Me.GetValidString(_Payment.PmtDate.Day.ToString, 2, "0", kRight))
        ' The same pmtCount as the 6 record, the number of that lockbox's payments on the day.
        pmtDetailTotal.Append(Me.GetValidString(pmtCount, 3, "0", kRight)) 'count of records
        pmtDetailTotal.Append(Me.GetValidString(Replace(totalLines.ToString("0.00"), ".", ""), 10, "0", kRight))
        pmtDetailTotal.Append(Me.GetValidString(" ", 47, " ", kLeft))
        BAIstrs.Add(pmtDetailTotal)

        'lockboxTotal
        Dim lockboxTotal As New StringBuilder("8") 'lockbox total 088
        ' The 8 record's lockbox and item fields are zero; its count and amount cover every
        ' lockbox in the file.
        lockboxTotal.Append(Me.GetValidString("0", 3, "0", kRight))
        lockboxTotal.Append(Me.GetValidString("0", 3, "0", kRight))
        lockboxTotal.Append(Me.GetValidString(Me.bankLockbox, 7, " ", kLeft))
        lockboxTotal.Append(Me.GetValidString(_Payment.PmtDate.Year.ToString, 2, " ", kRight))
        lockboxTotal.Append(Me.GetValidString(_Payment.PmtDate.Month.ToString, 2, "0", kRight))
        lockboxTotal.Append(Me.GetValidString(_Payment.PmtDate.Day.ToString, 2, "0", kRight))
        lockboxTotal.Append(Me.GetValidString(totalPmtCount, 3, "0", kRight)) 'count of records in lockbox
        lockboxTotal.Append(Me.GetValidString(Replace(totalCredits.ToString("0.00"), ".", ""), 10, "0", kRight))
        lockboxTotal.Append(Me.GetValidString("9", 1, " ", kLeft))
        lockboxTotal.Append(Me.GetValidString(" ", 47, " ", kLeft))
        BAIstrs.Add(lockboxTotal)

        'fileTotal
        Dim fileTotal As New StringBuilder("9") 'file total 88
        ' Count is read before this record is added, so it covers the records above it.
        fileTotal.Append(Me.GetValidString(BAIstrs.Count, 6, "0", kRight)) 'count of records incl. this one
        fileTotal.Append(Me.GetValidString(" ", 73, " ", kLeft))
        BAIstrs.Add(fileTotal)

        ' When appending, copyfileName is the newest file. The full record list goes to the temp
        ' file, the old file is deleted, and the temp file takes its name.
        If File.Exists(copyfileName) Then
            Dim fileNum As Long = FreeFile()
            FileOpen(fileNum, Me.tempfileName, OpenMode.Output)

            For Each bls As StringBuilder In BAIstrs
                PrintLine(fileNum, bls.ToString)
            Next
            FileClose(fileNum)

            File.Delete(copyfileName)
            File.Move(Me.tempfileName, copyfileName)
        Else 'create new output file
            Dim fileNum As Long = FreeFile()
            FileOpen(fileNum, Me.tempfileName, OpenMode.Output)

            For Each bls In BAIstrs
                PrintLine(fileNum, bls.ToString)
            Next
            FileClose(fileNum)

            ' With an output suffix of ".tmp" the temp file already is the output file, so it is
            ' not renamed.
            If Me.outfileSuffix <> Me.temporarySuffix Then
                Me.copyfileName = Me.outfilePath & Me.outfilePrefix & Me.timeStamp & Me.outfileSuffix
                File.Move(Me.tempfileName, Me.copyfileName)
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Pads or cuts sValue to exactly iLength characters of CharToReplace: ("12", 3, "0", kRight)
    ''' gives "012", and ("ABCDEFGHIJK", 10, " ", kLeft) gives "ABCDEFGHIJ". Numbers passed in
    ''' become text first. An exception, such as from a negative length, gives "". An iLeftorRight
    ''' other than kLeft or kRight returns sValue unchanged.
    ''' </summary>
    Private Function GetValidString(ByVal sValue As String, ByVal iLength As Integer, ByVal CharToReplace As String, ByVal iLeftorRight As Int16) As String

        Dim sTemp As String = StrDup(iLength, CharToReplace)

        Try
            Select Case iLeftorRight
                Case kLeft
                    sValue = Left(sValue & sTemp, iLength)

                Case kRight
                    sValue = Right(sTemp & sValue, iLength)
            End Select
        Catch ex As Exception
            sValue = ""
        Finally
            GetValidString = sValue
        End Try
    End Function
    ''' <summary>
    ''' Also stores the result in mostRecentFile. It takes the last name, in name order, that
    ''' Directory.GetFiles returns for prefix*outfileSuffix, or Nothing when none match.
    ''' </summary>
    Private Function GetMostRecentFile(ByVal filepath As String, ByVal prefix As String) As String
        Dim lbxDirectory As String() = Directory.GetFiles(filepath, prefix & "*" & Me.outfileSuffix)
        ' Every match has the same prefix followed by a 17-digit stamp and the suffix, so ordinal
        ' order is time order and the last name is the newest.
        Array.Sort(lbxDirectory, StringComparer.Ordinal)
        If lbxDirectory.Length = 0 Then
            Return Nothing
        End If
        Me.mostRecentFile = lbxDirectory.LastOrDefault()

        Return Me.mostRecentFile
    End Function
    Private Function commaSafe(ByVal toCheck As String, Optional ByVal separator As String = ",", Optional ByVal quote As String = """") As String
        If IsNothing(toCheck) Then
            Return ""
        End If
        If InStr(toCheck, separator) Then
            Return quote & toCheck & quote
        End If
        Return toCheck
    End Function
    ''' <summary>
    ''' Any exception while reading configuration also yields "", so callers can compare with "" and
    ''' call string methods without a null check.
    ''' </summary>
    Private Function safeAppSettings(ByRef appKey As String) As String
        Dim retValue As String

        Try
            retValue = ConfigurationManager.AppSettings(appKey)
        Catch ex As Exception
            retValue = ""
        End Try
        If IsNothing(retValue) Then
            retValue = ""
        End If
        Return retValue
    End Function

End Class
