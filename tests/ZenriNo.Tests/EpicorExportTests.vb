Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports Xunit

''' <summary>
''' EPICOR through the ERP client stand-in, loaded from CLIENTPATH as the service loads the real
''' client. Its saved groups and receipts are read back from its "posted" folder.
''' </summary>
Public Class EpicorExportTests
    ' "epicor", "epicor-pass" and the connection string, encrypted by openssl with YOUR_DECRYPTION_KEY.
    Private ReadOnly clientPath As String = RepoPath(Path.Combine("stubs", "Epicor", "bin"))
    ''' <summary>
    ''' Saved groups and receipts are read from this folder under clientPath. The constructor
    ''' deletes it before each test, so a test sees only what its own posts wrote.
    ''' </summary>
    Private ReadOnly posted As String = Path.Combine(clientPath, "posted")
    ''' <summary>
    ''' These are key/value pairs for Configure. Configure removes a key before re-adding it, so a
    ''' pair appended later overrides the one here. The logging and connection tests below use this
    ''' to change EnableLogging and KINETICCONNECTION.
    ''' </summary>
    Private ReadOnly settings As String() = {"exportType", "EPICOR", "KINETICCONNECTION", "True", "CLIENTPATH", clientPath, "EnableLogging", "False",
                  "DSN_EPICOR_UID", "U2FsdGVkX1/8wMow4sAoaxrL4EsQIqD4qiLKFW90H3M=",
                  "DSN_EPICOR_PWD", "U2FsdGVkX19n+4vX3fwidTCxSyPLMYQBdZFGkTGQYJQ=",
                  "KINETICCONNECTIONSTRING", "U2FsdGVkX19hJBMwE9kp1rKjzy2fbCz7V7ZCVKBTMkba39D1VAI9ldI7uDlsz0Pl"}

    Public Sub New()
        ' xUnit creates a new instance for each test, so this delete runs before every test.
        If Directory.Exists(posted) Then Directory.Delete(posted, True)
        ' Configure replaces every appSetting, so values set by earlier tests do not carry over.
        Configure(settings)
    End Sub

    ''' <summary>
    ''' Takes the file name without its ".txt". The tests use names built from the kind, the
    ''' company, the group and, for receipts, a running number.
    ''' </summary>
    Private Function Saved(ByVal name As String) As String()
        Return File.ReadAllLines(Path.Combine(posted, name & ".txt"))
    End Function

    <Fact>
    Public Sub PostsCashGroupAndReceiptWithLines()
        ' The payment is 150, with 100 and 40 applied. Unlike the file exporters, no detail line
        ' for the remaining 10 is expected.
        Dim pmt As PaymentSend = Payment("EPIC01", 150D, "INV-1", 100D, "INV-2", 40D)
        pmt.ProcAcctType = "CHECK"
        pmt.WHParameter4 = "BANK4"
        Dim answer As PaymentReturn = Post(pmt)
        Assert.Equal("Result Code 000001: Payment stored.", answer.Value)
        Assert.True(answer.Result)
        ' With ProcAcctType CHECK the group is LSCHECKU, and its bank account comes from
        ' WHParameter4.
        Assert.Equal({"GroupID=LSCHECKU", "BankAcctID=BANK4"}, Saved("CashGrp-EPIC01-LSCHECKU"))
        Dim receipt As String() = Saved("CashRec-EPIC01-LSCHECKU-1")
        Assert.Contains("CustNum=100", receipt)
        Assert.Contains("CheckRef=P-1001", receipt)
        Assert.Contains("OnAccount=False", receipt)
        ' Detail lines keep the input order, each written as invoice|date|amount.
        Assert.Equal({"CashDtl=INV-1|2026-12-01|100", "CashDtl=INV-2|2026-12-01|40"}, receipt.Where(Function(l) l.StartsWith("CashDtl=")))
    End Sub

    <Fact>
    Public Sub ChoosesBankAccountByWHParameter4AndAccountType()
        ' With the default ProcAcctType CC, WHParameter4 is ignored. The LSCCUSD group still takes
        ' BANK1 from WHParameter1.
        Dim card As PaymentSend = Payment("EPIC01", 10D, "INV-1", 10D)
        card.WHParameter4 = "BANK4"
        Post(card)
        Assert.Contains("BankAcctID=BANK1", Saved("CashGrp-EPIC01-LSCCUSD"))

        ' The same card payment for EPIC02 lands in group ATCUSD, so the group name depends on the
        ' company as well as on the account type.
        Post(Payment("EPIC02", 10D, "INV-1", 10D))
        Assert.Contains("BankAcctID=BANK1", Saved("CashGrp-EPIC02-ATCUSD"))
    End Sub

    <Fact>
    Public Sub PostsPaymentWithoutLinesOnAccount()
        ' No invoice pairs are given, so PmtDetails is an empty list.
        Assert.True(Post(Payment("EPIC01", 25D)).Result)
        Dim receipt As String() = Saved("CashRec-EPIC01-ATCUSD-1")
        Assert.Contains("OnAccount=True", receipt)
        Assert.DoesNotContain(receipt, Function(l) l.StartsWith("CashDtl="))
    End Sub

    <Fact>
    Public Sub SecondPaymentReusesTheGroup()
        Assert.True(Post(Payment("EPIC01", 10D, "INV-1", 10D)).Result)
        ' The second payment goes into the existing ATCUSD group. Its receipt is numbered 2, after
        ' the first post's 1.
        Dim second As PaymentReturn = Post(Payment("EPIC01", 20D, "INV-2", 20D))
        Assert.Equal("Result Code 000001: Payment stored.", second.Value)
        Assert.Contains("CashDtl=INV-2|2026-12-01|20", Saved("CashRec-EPIC01-ATCUSD-2"))
    End Sub

    <Fact>
    Public Sub RefusesUnknownCustomerAndMissingCompany()
        Dim stranger As PaymentSend = Payment("EPIC02", 10D)
        ' The only change from a valid payment is a customer the client does not know. The error
        ' message names that customer.
        stranger.Customer = "CUST200"
        Dim answer As PaymentReturn = Post(stranger)
        Assert.False(answer.Result)
        Assert.Equal("Error Code 13351EP: Requested Customer Not Found: CUST200", answer.Value)

        ' A Nothing company fails the header check.
        Assert.Equal("Error Code 1333EP: Required Header fields missing: Company", Post(Payment(Nothing, 10D)).Value)
        ' Neither refusal may leave a saved file behind.
        Assert.False(Directory.Exists(posted) AndAlso Directory.GetFiles(posted).Length > 0)
    End Sub

    <Fact>
    Public Sub ReportsEmptyInvoiceAndSavesTheRest()
        Dim listener As TcpListener = DiagnosticsListener()
        Try
            ' Appending EnableLogging True overrides the False in settings, so diagnostics reach
            ' the listener.
            Configure(settings.Concat({"EnableLogging", "True"}).ToArray())
            ' An empty invoice number does not fail the payment. The detail is reported to the
            ' listener and skipped, so only INV-2 is saved.
            Assert.True(Post(Payment("EPIC01", 30D, "", 10D, "INV-2", 20D)).Result)
            Assert.Contains(PostPaymentTests.Received(listener), Function(m) m.StartsWith("Detail Exception: Invoice number is required"))
            Assert.Equal({"CashDtl=INV-2|2026-12-01|20"}, Saved("CashRec-EPIC01-ATCUSD-1").Where(Function(l) l.StartsWith("CashDtl=")))
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub WithoutKineticConnectionTheAdaptersCannotConnect()
        ' With KINETICCONNECTION False the adapter cannot connect. The message ends with an empty
        ' reason after the colon.
        Configure(settings.Concat({"KINETICCONNECTION", "False"}).ToArray())
        Dim answer As PaymentReturn = Post(Payment("EPIC01", 10D))
        Assert.False(answer.Result)
        Assert.Equal("Error Code 1334EP: Unable to connect to Cash Receipts Adapter: ", answer.Value)
    End Sub

    <Fact>
    Public Sub LeavesNoAssemblyResolveHandlersBehind()
        ' Reads AppDomain's private AssemblyResolve delegate by reflection. The count is the
        ' length of its invocation list, or 0 when no handler is attached.
        Dim handlers As FieldInfo = GetType(AppDomain).GetField("AssemblyResolve", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim count As Func(Of Integer) = Function() If(CType(handlers.GetValue(AppDomain.CurrentDomain), [Delegate])?.GetInvocationList().Length, 0)
        Dim before As Integer = count()
        Assert.True(Post(Payment("EPIC01", 10D)).Result)
        ' A refused post must also remove any handler it attached.
        Assert.False(Post(Payment(Nothing, 10D)).Result)
        Assert.Equal(before, count())
    End Sub

    <Fact>
    Public Sub ResolveHandlerAnswersNothingForWhatItCannotLoad()
        Dim service As New WebhookService()
        ' Calls the handler directly, outside any post.
        Assert.Null(service.ResolveEventHandler(Nothing, New ResolveEventArgs("NoSuchAssembly")))
        ' The tests' own assembly holds Strings.resources, which is not an assembly.
        Configure("CLIENTPATH", AppDomain.CurrentDomain.BaseDirectory)
        ' A request for a culture resources file that is not an assembly must still return
        ' Nothing.
        Assert.Null(service.ResolveEventHandler(Nothing, New ResolveEventArgs("ZenriNo.Tests.resources, Version=1.0.0.0, Culture=de, PublicKeyToken=null")))
    End Sub
End Class
