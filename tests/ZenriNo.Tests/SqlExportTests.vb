Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports Xunit

''' <summary>
''' SQL and SAGE500 against the SQL Server stand-in, started for each test on a free port with a
''' new database made from the shipped schema.
''' </summary>
Public Class SqlExportTests
    Implements IDisposable

    ''' <summary>
    ''' A new server process runs for each test instance and is killed in Dispose.
    ''' </summary>
    Private ReadOnly standIn As Process
    Private ReadOnly connectionString As String

    Public Sub New()
        ' The port is taken from a short-lived probe listener that is then released, so the server
        ' can bind to it.
        Dim port As Integer = FreePort()
        ' A new database file in a new temporary folder means each test starts with empty tables.
        Dim database As String = Path.Combine(NewFolder(), "staging.db")
        ' The arguments are the port, the database file, and the schema script that creates the
        ' staging tables.
        standIn = Process.Start(New ProcessStartInfo("mono", String.Join(" ", {RepoPath("stubs/SqlServer/bin/SqlServer.exe"), port.ToString(), database,
                                RepoPath("src/Sql/StagingTables.sql")})) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server prints a line, used here as the cue that it is ready.
        standIn.StandardOutput.ReadLine()
        connectionString = "Server=127.0.0.1," & port & ";Database=Staging;User ID=sa;Password=stand-in;Encrypt=false;Enlist=false"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled connections are cleared before the process is killed, so none survive into the
        ' next test.
        SqlConnection.ClearAllPools()
        standIn.Kill()
        standIn.WaitForExit()
    End Sub

    Private Sub Use(ByVal exportType As String, ByVal connection As String)
        ' The SQL type and the other type are given different passphrases for their
        ' ConnectionString setting.
        Dim key As String = If(exportType = "SQL", "YOUR_ENCRYPTION_KEY", "YOUR-DECRYPTION-KEY")
        ' openssl encrypts with AES-256-CBC using a salted PBKDF2 key (SHA-256, 10000 iterations).
        ' -a -A emits base64 on a single line.
        Dim openssl As New ProcessStartInfo("openssl", "enc -aes-256-cbc -pbkdf2 -md sha256 -iter 10000 -salt -a -A -pass pass:" & key) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using encrypt As Process = Process.Start(openssl)
            encrypt.StandardInput.Write(connection)
            ' Closing stdin gives openssl end of input, so it finishes and ReadToEnd can return.
            encrypt.StandardInput.Close()
            ' Trim drops the trailing newline from openssl's output.
            Configure("exportType", exportType, "ConnectionString", encrypt.StandardOutput.ReadToEnd().Trim(), "CreateLineForUnappliedAmt", "Y")
        End Using
    End Sub

    Private Function Query(ByVal sql As String) As DataTable
        Dim result As New DataTable
        Using connection As New SqlConnection(connectionString)
            ' Fill opens and closes the connection itself.
            Call New SqlDataAdapter(sql, connection).Fill(result)
        End Using
        Return result
    End Function

    Private Shared Function TableOf(ByVal exportType As String) As String
        Return If(exportType = "SQL", "stgLSApprovedPayments", "stgATApprovedPayments")
    End Function

    <Theory, InlineData("SQL"), InlineData("SAGE500")>
    Public Sub StagesARowPerLineAndTheRemainder(ByVal exportType As String)
        Use(exportType, connectionString)
        Dim answer As PaymentReturn = Post(Payment("ACME", 150D, "INV-1", 100D, "INV-2", 40D))
        Assert.Equal("Result Code 000001: Payment stored.", answer.Value)
        Dim rows As DataTable = Query("SELECT InvoiceToPay, AmountToApply, ProcessStatus, PmtAmount, ProcAcctType FROM " & TableOf(exportType))
        ' There are three rows: two details plus the remainder 150 - 100 - 40 = 10 with an empty
        ' InvoiceToPay. Every row repeats the PmtAmount of 150 and ProcessStatus 0.
        Assert.Equal({"INV-1|100.00|0|150.00|CC", "INV-2|40.00|0|150.00|CC", "|10.00|0|150.00|CC"},
                     rows.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))))
    End Sub

    <Fact>
    Public Sub RemainderRowCarriesNoInvoiceSurchargeOrUDF()
        Use("SQL", connectionString)
        Dim pmt As PaymentSend = Payment("ACME", 150D, "INV-1", 100D, "INV-2", 40D)
        ' The surcharge and UDF are set on the second detail only, and must not carry over to the
        ' remainder row.
        pmt.PmtDetails(1).SurchargeFee = 2D
        pmt.PmtDetails(1).UDF1 = "X"
        Assert.True(Post(pmt).Result)
        ' The remainder row is the one with an empty InvoiceToPay.
        Dim remainder As DataRow = Query("SELECT SurchargeFee, InvcUDF1 FROM stgLSApprovedPayments WHERE InvoiceToPay = ''").Rows(0)
        Assert.Equal(0D, CDec(remainder(0)))
        Assert.Equal("", remainder(1))
    End Sub

    <Theory, InlineData("SQL"), InlineData("SAGE500")>
    Public Sub StagesPaymentWithoutLinesAsOneRow(ByVal exportType As String)
        Use(exportType, connectionString)
        ' With no details there is a single row whose AmountToApply is the full 25.
        Assert.Equal("Result Code 000001: Payment stored.", Post(Payment("ACME", 25D)).Value)
        Dim rows As DataTable = Query("SELECT AmountToApply, ProcessStatus FROM " & TableOf(exportType))
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal(25D, CDec(rows.Rows(0)(0)))
        Assert.Equal(0L, CLng(rows.Rows(0)(1)))
    End Sub

    <Theory, InlineData("SQL"), InlineData("SAGE500")>
    Public Sub RefusesPaymentWithoutCompany(ByVal exportType As String)
        Use(exportType, connectionString)
        Dim answer As PaymentReturn = Post(Payment(Nothing, 25D))
        Assert.False(answer.Result)
        ' Nothing is inserted when the header check fails.
        Assert.Equal("Error Code 1233AF: Required Header fields missing: Company", answer.Value)
        Assert.Equal(0, Query("SELECT * FROM " & TableOf(exportType)).Rows.Count)
    End Sub

    <Theory, InlineData("SQL"), InlineData("SAGE500")>
    Public Sub TableWithoutProcessorAccountColumnsStillTakesTheInsert(ByVal exportType As String)
        ' Both processor-account columns are dropped before the exporter is configured, and the
        ' insert must still succeed.
        Query("ALTER TABLE " & TableOf(exportType) & " DROP COLUMN ProcAcctType; ALTER TABLE " & TableOf(exportType) & " DROP COLUMN ProcAcctID")
        Use(exportType, connectionString)
        Assert.Equal("Result Code 000001: Payment stored.", Post(Payment("ACME", 25D, "INV-1", 25D)).Value)
        Assert.Equal("INV-1", Query("SELECT InvoiceToPay FROM " & TableOf(exportType)).Rows.Cast(Of DataRow).Single()(0))
    End Sub

    <Theory, InlineData("SQL"), InlineData("SAGE500")>
    Public Sub ServerThatIsNotRunningGivesAnError(ByVal exportType As String)
        ' Nothing listens on port 1. Connect Timeout 3 keeps the failure short, and only the error
        ' code prefix is fixed.
        Use(exportType, "Server=127.0.0.1,1;Database=Staging;User ID=sa;Password=stand-in;Encrypt=false;Enlist=false;Connect Timeout=3")
        Dim answer As PaymentReturn = Post(Payment("ACME", 25D))
        Assert.False(answer.Result)
        Assert.StartsWith("Error Code 96AF32", answer.Value)
    End Sub
End Class
