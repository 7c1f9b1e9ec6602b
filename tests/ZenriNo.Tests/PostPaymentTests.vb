Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>
''' Checks the authorization headers, the empty payment, the version and exportType handling, the
''' default CSV export and diagnostics sending.
''' </summary>
Public Class PostPaymentTests
    <Fact>
    Public Sub RefusesMissingHeadersOrWrongSecret()
        ' VERSION writes nothing, so only the header and secret checks matter here.
        Configure("exportType", "VERSION", "EnableLogging", "False")
        ' Passing Nothing for both means neither header is sent.
        Dim noHeaders As PaymentReturn = Post(Payment("ACME", 10D), Nothing, Nothing)
        Assert.False(noHeaders.Result)
        Assert.Equal("Error Code 9C10FC: Authorization Failed.", noHeaders.Value)
        Assert.Equal("Error Code 9C10FC: Authorization Failed.", Post(Payment("ACME", 10D), secret:="wrong").Value)

        ' With logging on, the refusal carries its reason instead of the bare code.
        Configure("exportType", "VERSION", "EnableLogging", "True")
        Dim reasoned As PaymentReturn = Post(Payment("ACME", 10D), secret:="wrong")
        Assert.False(reasoned.Result)
        Assert.Contains("does not match", reasoned.Value)
    End Sub

    <Fact>
    Public Sub RefusesWhenTokenSettingDoesNotDecrypt()
        ' AuthToken is set to plain text that does not decrypt. With logging on, the reply reports
        ' it as not configured.
        Configure("exportType", "VERSION", "EnableLogging", "True", "AuthToken", "demo-token")
        Assert.Contains("not configured", Post(Payment("ACME", 10D)).Value)
    End Sub

    <Fact>
    Public Sub ReportsEmptyPayment()
        Configure("exportType", "VERSION", "EnableLogging", "False")
        ' Post sends {"Payment":null} for Nothing.
        Dim answer As PaymentReturn = Post(Nothing)
        Assert.False(answer.Result)
        Assert.Equal("Error Code 238A62: Incoming Payment was empty.", answer.Value)
    End Sub

    <Fact>
    Public Sub ReportsVersion()
        ' The lowercase "version" is accepted, and "Fax" below is echoed as FAX, so exportType is
        ' upper-cased before it is matched.
        Configure("exportType", "version", "EnableLogging", "False")
        Dim answer As PaymentReturn = Post(Payment("ACME", 10D))
        Assert.True(answer.Result)
        Assert.StartsWith("Message Code 000000: Version 1.0.0.0/1.0.0", answer.Value)
    End Sub

    <Fact>
    Public Sub ReportsUnknownExportType()
        Configure("exportType", "Fax", "EnableLogging", "False")
        Dim answer As PaymentReturn = Post(Payment("ACME", 10D))
        Assert.False(answer.Result)
        Assert.Equal("Error Code 75B6D2: Unknown or Unimplemented exportType [FAX]", answer.Value)
    End Sub

    <Fact>
    Public Sub StoresCsvByDefault()
        Dim folder As String = NewFolder()
        ' An empty exportType falls back to CSV. With CreateLineForUnappliedAmt Y there are 4
        ' lines: a header, 100, 40 and the remaining 10.
        Configure("exportType", "", "outfilePath", folder, "outfileSuffix", "csv", "CreateLineForUnappliedAmt", "Y", "EnableLogging", "False")
        Dim answer As PaymentReturn = Post(Payment("ACME", 150D, "INV-1", 100D, "INV-2", 40D))
        Assert.True(answer.Result)
        Assert.Equal("Result Code 000001: Payment stored.", answer.Value)
        Dim written As String() = Directory.GetFiles(folder)
        Assert.Single(written)
        Assert.StartsWith("ACME_", Path.GetFileName(written(0)))
        Dim lines As String() = File.ReadAllLines(written(0))
        Assert.Equal(4, lines.Length)
        Assert.EndsWith(",CC,4111,INV-1,100,11/01/2026,,,,", lines(1))
        Assert.EndsWith(",CC,4111,INV-2,40,11/01/2026,,,,", lines(2))
        Assert.EndsWith(",CC,4111,,10,,,,,", lines(3))
    End Sub

    <Fact>
    Public Sub CsvWithoutFolderCannotSave()
        ' No outfilePath is configured, so the CSV exporter cannot save.
        Configure("exportType", "CSV", "outfileSuffix", "csv")
        Dim answer As PaymentReturn = Post(Payment("ACME", 10D))
        Assert.False(answer.Result)
        Assert.Equal("Error Code 7FE8CB: Could not save data", answer.Value)
    End Sub

    <Fact>
    Public Sub SendsDiagnosticsOnlyWithLogging()
        Dim listener As TcpListener = DiagnosticsListener()
        Try
            Configure("exportType", "VERSION", "EnableLogging", "False")
            Post(Payment("ACME", 10D))
            ' Pending stays false because no connection was attempted while logging was off.
            Assert.False(listener.Pending())

            Configure("exportType", "VERSION", "EnableLogging", "True")
            Post(Payment("ACME", 10D))
            ' One message, closed by <EOF>, for a post that only reports the version.
            Assert.Equal({"Start of PostPayment.<EOF>"}, Received(listener))
        Finally
            listener.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' The messages that reached the listener by now: each was sent on its own connection before
    ''' the answer came back.
    ''' </summary>
    Friend Shared Function Received(ByVal listener As TcpListener) As List(Of String)
        Dim messages As New List(Of String)
        ' The loop ends at the first moment no connection is waiting, so it relies on every
        ' message having been sent before Post returned.
        While listener.Pending()
            Using client As TcpClient = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream(), Encoding.ASCII)
                ' Each message is read until the sender closes its connection.
                messages.Add(reader.ReadToEnd())
            End Using
        End While
        Return messages
    End Function
End Class
