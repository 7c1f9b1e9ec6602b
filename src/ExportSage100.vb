' Builds comma-delimited payment export files of H (header with date and running total), D
' (payment) and L (applied or unapplied line) records. The constructor reads settings, builds the
' file prefix and finds the newest existing export. exportPayments then either starts a new file
' or rewrites that newest file with this payment appended. The choice depends on how many days old
' that file is compared with the dailyCutoff setting. Output is always written to a .tmp file
' first and then moved onto the final name.
Imports System.Text
Imports System.IO
Imports System.Linq
Imports System.Globalization

Public Class ExportSage100

   Public exportReady As Boolean = False
   Private outfilePath As String
   Private outfilePrefix As String
   Private outfileSuffix As String
   Private temporarySuffix As String
   ''' <summary>
   ''' Running header total. It is never reset between calls, so a reused instance carries earlier
   ''' payments into later headers.
   ''' </summary>
   Public fileTotal As Decimal = 0
   ''' <summary>
   ''' The header date in MM/dd/yyyy form, fixed when the instance is created.
   ''' </summary>
   Private pmtDate As String = Now.Month.ToString("00") + "/" + Now.Day.ToString("00") + "/" + Now.Year.ToString("0000")
   Private delimiter As String = ","
   ''' <summary>
   ''' Day gap at which a new file is started. At the default 0, any gap (0 or more) starts a new
   ''' file, so nothing is ever appended.
   ''' </summary>
   Private cutoffDays As Int16 = 0
   Private recentCurrentDiff As Int16 = 0
   Private timeStamp As String
   Private tempfileName As String
   Private copyfileName As String
   Private mostRecentFile As String
   Private createForUnappliedAmt As Boolean

   Public Sub New(ByRef _Payment As PaymentSend, ByVal createLineForUnappliedAmt As Boolean)
      ' A blank or missing dailyCutoff leaves the default 0. Any other value is converted
      ' implicitly to Int16.
      If safeAppSettings("dailyCutoff") <> "" Then cutoffDays = safeAppSettings("dailyCutoff")
      outfilePath = safeAppSettings("outfilePath")
      outfilePrefix = safeAppSettings("outfilePrefix")
      outfileSuffix = safeAppSettings("outfileSuffix")

      ' A fixed-width yyyyMMddHHmmssfff stamp. It ends every file name, which lets file names sort
      ' in time order and be parsed back in exportPayments.
      timeStamp = Now.Year.ToString("0000") + Now.Month.ToString("00") + Now.Day.ToString("00") + Now.Hour.ToString("00") + Now.Minute.ToString("00") + Now.Second.ToString("00") + Now.Millisecond.ToString("000")

      If Not IsNothing(_Payment.Company) Then
         If outfilePrefix = "" Then
            ' With no configured prefix, the prefix is Company_Currency_ProcAcctType_. With a
            ' configured one, those parts are added after it, and an underscore is inserted if
            ' needed.
            outfilePrefix = _Payment.Company.ToString + "_" + _Payment.Currency.ToString + "_" + _Payment.ProcAcctType.ToString + "_"
         Else
            If Not outfilePrefix.Substring(outfilePrefix.Length - 1, 1) = "_" Then outfilePrefix = outfilePrefix + "_"
            outfilePrefix = outfilePrefix + _Payment.Company.ToString + "_" + _Payment.Currency.ToString + "_" + _Payment.ProcAcctType + "_"
         End If
      End If
      ' Sanitize the prefix and suffix
      For Each invalidChar As Char In Path.GetInvalidFileNameChars()
         outfilePrefix = outfilePrefix.Replace(invalidChar, "_"c)
         outfileSuffix = outfileSuffix.Replace(invalidChar, "_"c)
      Next

      ' Export needs a path, a suffix and an existing directory. When any is missing, the
      ' normalising steps and the lookup of the most recent file are skipped.
      exportReady = outfilePath <> "" AndAlso outfileSuffix <> "" AndAlso Directory.Exists(outfilePath)

      If exportReady Then
         temporarySuffix = ".tmp"


         ' Guarantees a trailing backslash so the path, prefix and stamp can be joined by simple
         ' concatenation.
         If Not outfilePath.Substring(outfilePath.Length - 1, 1) = "\" Then outfilePath += "\"
         If Not outfileSuffix.Substring(0, 1) = "." Then outfileSuffix = "." + outfileSuffix

         createForUnappliedAmt = createLineForUnappliedAmt

      End If

      If exportReady Then mostRecentFile = GetMostRecentFile(outfilePath, outfilePrefix)
      ' Both names share the same stamp and differ only by suffix.
      tempfileName = outfilePath + outfilePrefix + timeStamp + temporarySuffix
      copyfileName = outfilePath + outfilePrefix + timeStamp + outfileSuffix

   End Sub

   Public Function exportPayments(ByRef _Payment As PaymentSend, ByRef _PmtReturn As PaymentReturn) As Boolean

      Dim lineMissing As New StringBuilder
      If lineMissing.Length > 0 Then
         _PmtReturn.Result = False
         _PmtReturn.Value = "Error Code 7FF642: Required Header fields missing: " + lineMissing.ToString.Substring(0, lineMissing.ToString.Length - 1)
         Return False
      End If

      Dim lines As New List(Of StringBuilder)  'The payment lines to be written

      ' Takes the text after the last underscore, up to the first dot, as the earlier file's
      ' stamp, then counts calendar days between it and now. For example, with a cutoff of 1, a
      ' file from yesterday gives 1 and starts a new file, while one from today gives 0 and is
      ' appended to.
      If Not mostRecentFile Is Nothing Then
         Dim recentDate As DateTime = DateTime.ParseExact(mostRecentFile.Split(New Char() {"_"}).Last().Split(New Char() {"."})(0), "yyyyMMddHHmmssfff", CultureInfo.InvariantCulture)
         Dim currentDate As DateTime = DateTime.ParseExact(timeStamp, "yyyyMMddHHmmssfff", CultureInfo.InvariantCulture)
         recentCurrentDiff = DateDiff("d", recentDate.Date, currentDate.Date)
      End If
      If recentCurrentDiff >= cutoffDays Or mostRecentFile Is Nothing Then
         fileTotal += _Payment.PmtAmount
         Dim headerTotal As New StringBuilder("H")
         headerTotal.Append(delimiter)
         headerTotal.Append(pmtDate)
         headerTotal.Append(delimiter)
         headerTotal.Append(fileTotal.ToString("0.00"))
         lines.Add(headerTotal)

      Else
         ' Append mode: the newest file becomes the target. Its lines are copied into memory so
         ' the whole file can be rewritten.
         copyfileName = mostRecentFile
         ' Read in current header and voucher lines
         Using sr As New System.IO.StreamReader(mostRecentFile)
            Dim line As String = Nothing
            Dim headerWritten As Boolean = False
            Dim dateHeader As String = ""

            While sr.Peek >= 0
               Dim writeLine As New StringBuilder
               line = sr.ReadLine

               ' The old header is not copied. Its total plus this payment becomes the new total,
               ' and its date is kept.
               If line.StartsWith("H") Then
                  Dim headerTotal = line.Split(New Char() {delimiter}).Last
                  dateHeader = line.Split(New Char() {delimiter})(1)
                  fileTotal = fileTotal + CDec(headerTotal) + _Payment.PmtAmount
               Else
                  ' The rebuilt header goes out just before the first non-header line, so it stays
                  ' at the top of the rewritten file.
                  If Not headerWritten Then
                     Dim headerTotal As New StringBuilder("H")
                     headerTotal.Append(delimiter)
                     headerTotal.Append(dateHeader)
                     headerTotal.Append(delimiter)
                     headerTotal.Append(fileTotal.ToString("0.00"))
                     lines.Add(headerTotal)
                     headerWritten = True

                  End If

                  writeLine.Append(line)
                  lines.Add(writeLine)
               End If


            End While
         End Using

      End If

      ' Write the document
      Dim writeDLine As New StringBuilder("D")
      writeDLine.Append(delimiter)
      writeDLine.Append(commaSafe(_Payment.Customer))
      writeDLine.Append(delimiter)
      writeDLine.Append(commaSafe(_Payment.PmtID))
      writeDLine.Append(delimiter)
      writeDLine.Append(_Payment.PmtAmount.ToString("0.00"))
      lines.Add(writeDLine)

      ' Write the payment details
      Dim totUnappliedAmt As Decimal = _Payment.PmtAmount
      Dim hasPmtDetailLine As Boolean = False
      If Not _Payment.PmtDetails Is Nothing AndAlso _Payment.PmtDetails.Count > 0 Then
         For Each pd As PaymentSendDetails In _Payment.PmtDetails
            Dim invoiceArry() As String
            Dim cleanInvoice As String
            Dim tranName As String = safeAppSettings("tranName")
            ' linePos and cleanLinePos are computed but not written to any line.
            Dim linePos As Int32 = _Payment.PmtDetails.IndexOf(pd) + 1
            Dim cleanLinePos As String = linePos.ToString("00")
            invoiceArry = Split(pd.InvoiceToPay, "-")

            ' TRANNO drops the last dash segment, so A-B-C becomes A-B, A-B becomes A, and A
            ' stays A.
            If tranName.ToUpper = "TRANNO" Then
               If invoiceArry.Count > 2 Then
                  Dim tempInvoice = ""
                  For segmentIndex As Integer = 0 To invoiceArry.Length - 1
                     Dim segment As String = invoiceArry(segmentIndex)
                     If segmentIndex = invoiceArry.Length - 2 Then
                        tempInvoice += segment
                     ElseIf Not segmentIndex = invoiceArry.Length - 1 Then
                        tempInvoice = tempInvoice + segment + "-"
                     End If

                  Next
                  cleanInvoice = tempInvoice

               Else
                  cleanInvoice = invoiceArry(0)

               End If
            Else
               cleanInvoice = pd.InvoiceToPay
            End If

            ' Write the line
            Dim writeLine As New StringBuilder("L")
            writeLine.Append(delimiter)
            writeLine.Append(commaSafe(_Payment.Customer))
            writeLine.Append(delimiter)
            writeLine.Append(commaSafe(cleanInvoice))
            writeLine.Append(delimiter)
            writeLine.Append(pd.AmountToApply.ToString("0.00"))
            lines.Add(writeLine)
            totUnappliedAmt -= pd.AmountToApply
         Next
         hasPmtDetailLine = True
      End If

      ' Write the unapplied line
      If createForUnappliedAmt AndAlso totUnappliedAmt > 0 AndAlso totUnappliedAmt <> _Payment.PmtAmount OrElse Not hasPmtDetailLine Then
         Dim writeUnappliedLine As New StringBuilder("L")
         writeUnappliedLine.Append(delimiter)
         writeUnappliedLine.Append(commaSafe(_Payment.Customer))
         writeUnappliedLine.Append(delimiter)
         writeUnappliedLine.Append("UNAPPLIED")
         writeUnappliedLine.Append(delimiter)
         writeUnappliedLine.Append(totUnappliedAmt.ToString("0.00"))
         lines.Add(writeUnappliedLine)
      End If

      ' True in append mode. The rebuilt content replaces the old file by deleting it and moving
      ' the temp file into its place.
      If File.Exists(copyfileName) Then
         Dim tempFileIndex As Int64 = FreeFile()
         FileOpen(tempFileIndex, tempfileName, OpenMode.Output)

         For Each line As StringBuilder In lines
            PrintLine(tempFileIndex, line.ToString)
         Next
         FileClose(tempFileIndex)
         File.Delete(copyfileName)
         File.Move(tempfileName, copyfileName)
      Else
         Dim tempFileIndex As Int64 = FreeFile()
         FileOpen(tempFileIndex, tempfileName, OpenMode.Output)

         For Each line As StringBuilder In lines
            PrintLine(tempFileIndex, line.ToString)
         Next
         FileClose(tempFileIndex)

         ' When the configured suffix is also .tmp, the temp file already has the final name and
         ' is left where it is.
         If outfileSuffix <> temporarySuffix Then
            copyfileName = outfilePath + outfilePrefix + timeStamp + outfileSuffix
            File.Move(tempfileName, copyfileName)
         End If

      End If

      Return True

   End Function

   Private Function GetMostRecentFile(ByVal filepath As String, ByVal prefix As String) As String
      ' The pattern matches any name that starts with the prefix and ends with the suffix. Because
      ' of the fixed-width stamp, an ordinal sort puts the newest file last. The result is also
      ' stored in the mostRecentFile field.
      Dim filePaths As String() = Directory.GetFiles(filepath, prefix + "*" + outfileSuffix)
      Array.Sort(filePaths, StringComparer.Ordinal)
      If filePaths.Length = 0 Then Return Nothing
      mostRecentFile = filePaths.LastOrDefault()
      Return mostRecentFile
   End Function

   ''' <summary>
   ''' Wraps the value in quotes only when it contains the separator, so a comma inside a customer
   ''' or invoice does not split the field. Nothing returns an empty string.
   ''' </summary>
   Private Function commaSafe(ByVal toCheck As String, Optional ByVal separator As String = ",", Optional ByVal quote As String = """") As String
      If IsNothing(toCheck) Then Return ""
      If InStr(toCheck, separator) <> 0 Then
         Return quote + toCheck + quote
      Else
         Return toCheck
      End If
   End Function

   ''' <summary>
   ''' Returns an empty string for a missing key or any configuration error, so callers only need to
   ''' compare against an empty string.
   ''' </summary>
   Private Function safeAppSettings(ByRef appKey As String) As String
      Try
         safeAppSettings = System.Configuration.ConfigurationManager.AppSettings.Item(appKey)
      Catch ex As Exception
         safeAppSettings = ""
      End Try
      If IsNothing(safeAppSettings) Then safeAppSettings = ""
   End Function

End Class
