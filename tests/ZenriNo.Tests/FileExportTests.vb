Imports System.IO
Imports Xunit

''' <summary>
''' The file exporters, chosen by exportType and writing into outfilePath.
''' </summary>
Public Class FileExportTests
    ''' <summary>
    ''' Each test gets its own new temporary folder, so Written starts empty.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()

    Private Sub Use(ByVal exportType As String, ByVal ParamArray more As String())
        ' The extra pairs in more come after these defaults. Because Configure removes a key
        ' before adding it, a later pair overrides, for example dailyCutoff 0.
        Configure({"exportType", exportType, "outfilePath", folder, "outfileSuffix", "txt", "CreateLineForUnappliedAmt", "Y",
                   "dailyCutoff", "1", "hourCutoff", "24"}.Concat(more).ToArray())
    End Sub

    Private Function Written() As String()
        ' Ordinal sorting fixes the order. For two names sharing a base, ".appl" sorts before
        ' ".cr", so index 0 is the application file.
        Return Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
    End Function

    Private Function Lines(ByVal name As String) As String()
        Return File.ReadAllLines(Path.Combine(folder, name))
    End Function

    Private Shared Function Dated(ByVal pmt As PaymentSend) As PaymentSend
        ' Changes the object in place and returns it, so it can wrap a Payment call inline.
        pmt.PmtDate = Today
        Return pmt
    End Function

    <Fact>
    Public Sub TouchpointWritesReceiptAndApplicationFiles()
        ' One suffix is given without a dot and one with a dot; the ".appl" lookup below shows the
        ' dotted form still works.
        Use("TOUCHPOINT", "touchpointCRSuffix", "cr", "touchpointApplSuffix", ".appl")
        Assert.True(Post(Payment("ACME", 150D, "INV-1", 100D, "INV-2", 40D)).Result)
        Dim names As String() = Written()
        Assert.Equal(2, names.Length)
        ' The receipt file and the application file share one base name.
        Assert.Equal(Path.GetFileNameWithoutExtension(names(0)), Path.GetFileNameWithoutExtension(names(1)))
        Assert.EndsWith(",P-1001,1,,12/01/2026,USD,0,0,,150,,,BANK1,1,1,ACME,,,150,,", Lines(names(1))(1))
        ' The application rows are 100 and 40. Because CreateLineForUnappliedAmt is Y, a third row
        ' carries 150 - 100 - 40 = 10 with an empty document type and invoice.
        Assert.Equal({"ACME,CUST100,Cash Receipt,P-1001,Sales/Invoice,INV-1,12/01/2026,100,",
                      "ACME,CUST100,Cash Receipt,P-1001,Sales/Invoice,INV-2,12/01/2026,40,",
                      "ACME,CUST100,Cash Receipt,P-1001,,,12/01/2026,10,"}, Lines(names(0)).Skip(1))

        ' The folder is emptied so the next Written call lists only the second post's files.
        Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Assert.True(Post(Payment("ACME", 25D)).Result)
        ' With no details, all 25 becomes one unapplied row.
        Assert.Equal({"ACME,CUST100,Cash Receipt,P-1001,,,12/01/2026,25,"},
                     Lines(Written().First(Function(n) n.EndsWith(".appl"))).Skip(1))
    End Sub

    <Fact>
    Public Sub CustomAppendsToTheDailyFile()
        ' dailyCutoff 0 overrides the default of 1, so the daily stamp stays at today's date.
        Use("CUSTOM", "setTimeStamp", "daily", "dailyCutoff", "0", "delimiter", ";", "tranName", "TRANNO", "USDCurrencyConversion", "US$")
        Assert.True(Post(Payment("ACME", 150D, "SC1-2-SC1", 100D, "INV-7", 40D)).Result)
        Assert.True(Post(Payment("ACME", 25D)).Result)
        ' Both posts append to one file named from the company and today's date.
        Assert.Equal({"ACME_" & Now.ToString("yyyyMMdd") & ".txt"}, Written())
        Dim rows As String() = Lines(Written()(0))
        ' The count is 5: 1 header, 3 rows from the first post (2 details plus a remainder of 10),
        ' and 1 row for the 25 payment.
        Assert.Equal(5, rows.Length)
        Assert.StartsWith("PmtID;Customer;Company;", rows(0))
        Assert.StartsWith("P-1001;CUST100;ACME;12/01/2026;CC;;150;US$;BANK1;", rows(1))
        ' The invoice is written as SC1-2, without its last hyphenated part. INV-7 likewise
        ' becomes INV on the next row.
        Assert.EndsWith(";CC;4111;0;;;;;;;;;;;SC1-2;100;11/01/2026;;;;;0;0;;;;;;;;;;;;", rows(1))
        Assert.Contains(";;;INV;40;11/01/2026;", rows(2))
        Assert.EndsWith(";CC;4111;0;;;;;;;;;;;;10;;;;;", rows(3))
        Assert.EndsWith(";CC;4111;0;;;;;;;;;;;;25;;;;;", rows(4))
    End Sub

    <Fact>
    Public Sub CustomNamesFilesBySetTimeStamp()
        ' Expected stamps per mode: none is empty, and hourly is the date followed by the unpadded
        ' hour. Daily moves to tomorrow once the hour reaches dailyCutoff 1. For example, at 00:30
        ' daily is today, and at 09:00 it is tomorrow.
        Dim stamps As New Dictionary(Of String, String) From {{"none", ""}, {"hourly", Now.ToString("yyyyMMdd") & Now.Hour},
            {"daily", If(Now.Hour >= 1, Today.AddDays(1), Today).ToString("yyyyMMdd")}}
        For Each mode As KeyValuePair(Of String, String) In stamps
            ' A prefix per mode keeps each mode's file separate in the shared folder.
            Use("CUSTOM", "setTimeStamp", mode.Key, "outfilePrefix", mode.Key)
            Assert.True(Post(Payment("ACME", 10D)).Result)
            Assert.Contains(mode.Key & "_ACME_" & mode.Value & ".txt", Written())
        Next
        Use("CUSTOM", "setTimeStamp", "full", "outfilePrefix", "full")
        Post(Payment("ACME", 10D))
        ' The full stamp is only checked by its date prefix and by a name longer than the
        ' template.
        Assert.Contains(Written(), Function(n) n.StartsWith("full_ACME_" & Now.ToString("yyyyMMdd")) AndAlso n.Length > "full_ACME_yyyyMMddHms.txt".Length)
    End Sub

    <Fact>
    Public Sub SageX3WritesPaymentAndDetailLines()
        ' With setTimeStamp none the name is company plus "_", so both posts append to ACME_.txt.
        Use("SAGEX3", "setTimeStamp", "none")
        ' The credit memo CM9 of -5 is written as 5 with code CSMEM. The remainder is 100 - (60 -
        ' 5 + 30) = 15, which gives the "D;15" line.
        Assert.True(Post(Payment("ACME", 100D, "SC1-2-SC1", 60D, "CM9", -5D, "INV-7", 30D)).Result)
        Dim credit As PaymentSend = Payment("ACME", 25D)
        ' ACH changes the P-line codes to REACH and LSACH, instead of RECCL and LCKS for CC.
        credit.ProcAcctType = "ACH"
        Assert.True(Post(credit).Result)
        Assert.Equal({"P;;RECCL;;P-1001;CUST100;BANK1;;;LCKS;;;2;USD;100;20261201;20261201;",
                      "D;;;BANK1;CUST100;CSSCI;SC1-2;;CUST100;;;USD;60;;;;",
                      "D;;;BANK1;CUST100;CSMEM;CM9;;CUST100;;;USD;5;;;;",
                      "D;;;BANK1;CUST100;CSINV;INV;;CUST100;;;USD;30;;;;",
                      "D;15;;;;;",
                      "P;;REACH;;P-1001;CUST100;BANK1;;;LSACH;;;2;USD;25;20261201;20261201;",
                      "D;25;;;;;"}, Lines("ACME_.txt"))
    End Sub

    <Fact>
    Public Sub LockboxExtendsTheLatestFile()
        ' Bank origin, routing and lockbox are keyed by company and currency.
        Use("LOCKBOX", "ACME_USD_bankOrigin", "ORIG1", "ACME_USD_bankRouting", "ROUT1", "ACME_USD_bankLockbox", "LBX1")
        Assert.True(Post(Payment("ACME", 150D, "INV-1", 100D, "INV-2", 40D)).Result)
        Dim name As String = Written().Single()
        Assert.StartsWith("ACME_USD_CC_" & Now.ToString("yyyyMMdd"), name)
        Assert.Equal({"100     ORIG1     ROUT1" & Now.ToString("yyMMdd") & "0001", "200     ORIG1      ROUT1          000000000040008000802",
                      "5001      LBX1261201     ORIG1ROUT1", "6001001000001500000000000000000000000000   CCCUST100",
                      "40010016010             INV00000100000000000000", "40010016020             INV00000040000000000000",
                      "40010016030      999999999900000010000000000000", "7001000 LBX1   2612010010000015000",
                      "8000000LBX1   26120100100000150009", "9000009"}, Lines(name).Select(Function(l) l.TrimEnd()))

        Assert.True(Post(Payment("ACME", 1234567.89D)).Result)
        Assert.Equal({name}, Written())
        Dim records As String() = Lines(name)
        ' The first characters of the records are 1,2,5, the batch 6 with its 4s, a new 6 with one
        ' 4, then rewritten 7, 8 and 9 trailers.
        Assert.Equal("125644464789", String.Concat(records.Select(Function(l) l(0))))
        Assert.StartsWith("6001002", records(7))
        ' The trailer totals now cover both payments: 150 + 1234567.89 = 1234717.89, written in
        ' cents as 0123471789, with an item count of 002.
        Assert.StartsWith("7001000 LBX1   2612010020123471789", records(9))
        Assert.StartsWith("8000000LBX1   26120100201234717899", records(10))
        ' The 9 record counts the records before it: 11 of the 12 lines. Before the second post it
        ' was 9 of 10.
        Assert.StartsWith("9000011", records(11))
    End Sub

    <Fact>
    Public Sub LockboxStartsANewFileAtTheCutoffs()
        ' Each cutoff pair on its own forces the second post into a new file.
        For Each cutoffs As String() In {New String() {"dailyCutoff", "0", "hourCutoff", "24"}, New String() {"dailyCutoff", "1", "hourCutoff", "0"}}
            Directory.Delete(folder, True)
            Directory.CreateDirectory(folder)
            Use("LOCKBOX", cutoffs)
            Post(Dated(Payment("ACME", 10D)))
            ' The short pause gives the second file a different stamp from the first.
            Threading.Thread.Sleep(5)
            Assert.True(Post(Dated(Payment("ACME", 20D))).Result)
            Assert.Equal(2, Written().Length)
        Next
        Dim nextDay As String() = Lines(Written()(1))
        ' The second file's header carries tomorrow's date as yyMMdd in characters 23 to 28.
        Assert.Equal(Now.AddDays(1).ToString("yyMMdd"), nextDay(0).Substring(23, 6))
        ' The new file holds only the 20 payment: one 6 record, one remainder 4, and its own
        ' trailers.
        Assert.Equal("12564789", String.Concat(nextDay.Select(Function(l) l(0))))
    End Sub

    <Fact>
    Public Sub Sage100ExtendsTheLatestFileAndItsTotal()
        Use("SAGE100", "tranName", "TRANNO")
        ' tranName TRANNO is set, and the invoices appear cut at their last hyphen, as SC1-2 and
        ' INV.
        Assert.True(Post(Payment("ACME", 150D, "SC1-2-SC1", 100D, "INV-7", 40D)).Result)
        Assert.True(Post(Payment("ACME", 1234567.89D)).Result)
        Dim name As String = Written().Single()
        ' The header total is rewritten on append as 150 + 1234567.89 = 1234717.89. Amounts beyond
        ' the details become UNAPPLIED lines.
        Assert.Equal({"H," & Now.ToString("MM/dd/yyyy") & ",1234717.89", "D,CUST100,P-1001,150.00", "L,CUST100,SC1-2,100.00",
                      "L,CUST100,INV,40.00", "L,CUST100,UNAPPLIED,10.00", "D,CUST100,P-1001,1234567.89", "L,CUST100,UNAPPLIED,1234567.89"}, Lines(name))

        ' An empty dailyCutoff makes a new file. tranName is no longer set, so INV-7 is kept
        ' whole.
        Use("SAGE100", "dailyCutoff", "")
        Assert.True(Post(Payment("ACME", 5D, "INV-7", 5D)).Result)
        Assert.Equal({"H," & Now.ToString("MM/dd/yyyy") & ",5.00", "D,CUST100,P-1001,5.00", "L,CUST100,INV-7,5.00"},
                     Lines(Written().Single(Function(n) n <> name)))
    End Sub

    <Fact>
    Public Sub LatestFileIsTheNewestStampNotTheLastListed()
        ' The newest stamp is today's date. It is created second, so neither creation order nor
        ' list order puts it last.
        Dim newest As String = Now.ToString("yyyyMMdd") & "000000000"
        For Each exportType As String In {"LOCKBOX", "SAGE100"}
            Directory.Delete(folder, True)
            Directory.CreateDirectory(folder)
            For Each stamp As String In {"20250101000000000", newest, "20250301000000000", "20250201000000000"}
                ' Each seeded file has one header line and one payment line.
                File.WriteAllLines(Path.Combine(folder, "ACME_USD_CC_" & stamp & ".txt"), {"H,01/01/2025,1.00", "D,CUST100,P-0,1.00"})
            Next
            ' This file has a newer stamp but a .tmp extension, and it must not be picked.
            File.WriteAllText(Path.Combine(folder, "ACME_USD_CC_" & Now.ToString("yyyyMMdd") & "000000001.tmp"), "")
            Use(exportType, "ACME_USD_bankLockbox", "LBX1")
            Assert.True(Post(Dated(Payment("ACME", 10D))).Result)
            ' The count is still five (four .txt files and one .tmp), so the post extended an
            ' existing file instead of creating one.
            Assert.Equal(5, Written().Length)
            ' Only the newest stamped file may gain lines beyond its two seeded ones.
            Assert.True(Lines("ACME_USD_CC_" & newest & ".txt").Length > 2, exportType)
        Next
    End Sub

    <Fact>
    Public Sub RemainderLineFollowsCreateLineForUnappliedAmt()
        ' "no" turns the remainder row off: 1 header plus 1 detail gives 2 lines, even though 50
        ' is unapplied.
        Use("CSV", "CreateLineForUnappliedAmt", "no")
        Post(Payment("ACME", 150D, "INV-1", 100D))
        Assert.Equal(2, Lines(Written().Single()).Length)

        Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Use("CSV", "CreateLineForUnappliedAmt", "")
        ' Here 100 is applied to a 50 payment. With the setting empty, no remainder row is added.
        Post(Payment("ACME", 50D, "INV-1", 100D))
        Assert.Equal(2, Lines(Written().Single()).Length)

        Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Use("CSV", "CreateLineForUnappliedAmt", "false")
        Post(Payment("ACME", 50D))
        ' Even with the setting false, a payment with no details is still written as one row of
        ' 50.
        Assert.EndsWith(",,50,,,,,", Lines(Written().Single())(1))
    End Sub

    <Fact>
    Public Sub ExporterThatIsNotReadyCannotSave()
        ' For every type listed, an outfilePath that does not exist ends in the same save error.
        For Each exportType As String In {"TOUCHPOINT", "CUSTOM", "SAGEX3", "LOCKBOX", "SAGE100"}
            Configure("exportType", exportType, "outfilePath", Path.Combine(folder, "missing"), "outfileSuffix", "txt",
                      "touchpointCRSuffix", "cr", "touchpointApplSuffix", "appl", "hourCutoff", "24")
            Assert.Equal("Error Code 7FE8CB: Could not save data", Post(Payment("ACME", 10D)).Value)
        Next
        ' The folder exists, but outfileSuffix and touchpointApplSuffix are not set, and that also
        ' fails without writing anything.
        Configure("exportType", "TOUCHPOINT", "outfilePath", folder, "touchpointCRSuffix", "cr")
        Assert.Equal("Error Code 7FE8CB: Could not save data", Post(Payment("ACME", 10D)).Value)
        Assert.Empty(Written())
    End Sub
End Class
