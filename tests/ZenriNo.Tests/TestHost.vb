Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.Serialization.Json
Imports System.ServiceModel.Web
Imports System.Text

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hosts ZenriNo.WebhookService in this process on 127.0.0.1 as the ASP.NET host does, sets the
''' appSettings that a test needs and posts payments to it as JSON.
''' </summary>
Public Module TestHost
    ' "demo-token" and "demo-secret", encrypted by openssl with CRYPTO_KEY_PLACEHOLDER.
    Public Const EncryptedToken As String = "U2FsdGVkX1+7Hwz66EwvYJt9Yq3+2aOd6Cl6FOe+nt8="
    Public Const EncryptedSecret As String = "U2FsdGVkX1/jlKJhxYzt3/2hL4AdDDY2qDVPKdtuNm8="

    Private host As WebServiceHost
    Private baseUri As String

    ''' <summary>
    ''' Replaces all appSettings with the valid credentials and the given key/value pairs.
    ''' </summary>
    Public Sub Configure(ByVal ParamArray keysAndValues As String())
        Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        config.AppSettings.Settings.Clear()
        config.AppSettings.Settings.Add("AuthToken", EncryptedToken)
        config.AppSettings.Settings.Add("AuthTokenSecret", EncryptedSecret)
        For i As Integer = 0 To keysAndValues.Length - 1 Step 2
            config.AppSettings.Settings.Remove(keysAndValues(i))
            config.AppSettings.Settings.Add(keysAndValues(i), keysAndValues(i + 1))
        Next
        config.Save(ConfigurationSaveMode.Modified)
        ConfigurationManager.RefreshSection("appSettings")
        ' Mono's RefreshSection does nothing and its configuration system keeps the file as first
        ' read, so that copy is dropped too.
        Dim system As Object = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        system.GetType().GetField("cfg", BindingFlags.Instance Or BindingFlags.NonPublic)?.SetValue(system, Nothing)
    End Sub

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "webhook-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' The checkout's folder of the given path, found upward from the test assembly.
    ''' </summary>
    Public Function RepoPath(ByVal relative As String) As String
        Dim folder As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not Directory.Exists(Path.Combine(folder.FullName, "stubs"))
            folder = folder.Parent
        End While
        Return Path.Combine(folder.FullName, relative)
    End Function

    Public Function Payment(ByVal company As String, ByVal amount As Decimal, ByVal ParamArray invoices As Object()) As PaymentSend
        Dim pmt As New PaymentSend With {.PmtID = "P-1001", .Customer = "CUST100", .Company = company, .PmtDate = New Date(2026, 12, 1),
            .PmtMethod = "CC", .PmtAmount = amount, .Currency = "USD", .ProcAcctType = "CC", .ProcAcctID = "4111", .WHParameter1 = "BANK1",
            .TotalSurchargeAmount = 0D, .PmtDetails = New List(Of PaymentSendDetails)}
        For i As Integer = 0 To invoices.Length - 1 Step 2
            pmt.PmtDetails.Add(New PaymentSendDetails With {.InvoiceToPay = CStr(invoices(i)), .AmountToApply = CDec(invoices(i + 1)),
                .InvoiceDate = New Date(2026, 11, 1), .SurchargeFee = 0D, .SurchargeFeePercentage = 0D})
        Next
        Return pmt
    End Function

    ''' <summary>
    ''' Posts {"Payment": …} with the two headers (the valid ones unless given) and reads the answer.
    ''' </summary>
    Public Function Post(ByVal pmt As PaymentSend, Optional ByVal token As String = "demo-token", Optional ByVal secret As String = "demo-secret") As PaymentReturn
        Dim json As String = "null"
        If pmt IsNot Nothing Then
            Using buffer As New MemoryStream()
                Call New DataContractJsonSerializer(GetType(PaymentSend)).WriteObject(buffer, pmt)
                json = Encoding.UTF8.GetString(buffer.ToArray())
            End Using
        End If
        Using client As New WebClient()
            client.Headers(HttpRequestHeader.ContentType) = "application/json"
            If token IsNot Nothing Then client.Headers("AuthToken") = token
            If secret IsNot Nothing Then client.Headers("AuthTokenSecret") = secret
            Dim answer As Byte() = client.UploadData(ServiceUri() & "PostPayment", "POST", Encoding.UTF8.GetBytes("{""Payment"":" & json & "}"))
            Using reader As New MemoryStream(answer)
                Return DirectCast(New DataContractJsonSerializer(GetType(PaymentReturn)).ReadObject(reader), PaymentReturn)
            End Using
        End Using
    End Function

    Public Function FreePort() As Integer
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>
    ''' A listener where the service sends its diagnostics: port 11000 of the host name's first address.
    ''' </summary>
    Public Function DiagnosticsListener() As Sockets.TcpListener
        Dim listener As New Sockets.TcpListener(Dns.GetHostEntry(Dns.GetHostName()).AddressList(0), 11000)
        listener.Start()
        Return listener
    End Function

    Private Function ServiceUri() As String
        If host Is Nothing Then
            baseUri = "http://127.0.0.1:" & FreePort() & "/"
            host = New WebServiceHost(GetType(WebhookService), New Uri(baseUri))
            host.Open()
        End If
        Return baseUri
    End Function
End Module
