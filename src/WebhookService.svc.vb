' Receives payment posts through a WCF web endpoint, checks the caller's credentials and hands the
' payment to one exporter chosen by the exportType app setting. PostPayment reads its settings
' through safeAppSettings and exits early on failed authorization or an empty payment. It then
' builds the chosen exporter, checks exportReady and calls exportPayments, which may fill the
' shared PaymentReturn on failure. The Epicor branch registers ResolveEventHandler on the app
' domain while exportEpicor runs, so the ERP client's assemblies can be found in the CLIENTPATH
' folder. Diagnostics go through sendMessageToSocket, gated by a shared logging flag that each
' call refreshes from configuration.
Imports System.ServiceModel.Web

' NOTE: You can use the "Rename" command on the "Refactor" menu to change the class name "WebhookService" in code, svc and config file together.
Public Class WebhookService
    Implements IWebhookService
    ''' <summary>
    ''' Checks the decrypted token pair before any payment work is done.
    ''' </summary>
    Private _requestValidationService As IATCRequestValidationService
    ''' <summary>
    ''' Supplies DecryptInfo for the token settings, which are stored encrypted.
    ''' </summary>
    Private oCommon As Common


    ''' <summary>
    ''' Shared by all instances and read by the shared sendMessageToSocket. Each PostPayment call
    ''' may overwrite it, so concurrent calls see whichever value was set last.
    ''' </summary>
    Friend Shared _LoggingEnabled As Boolean = False

    ''' <summary>
    ''' Creates the helpers anew for each service instance; nothing here reads configuration.
    ''' </summary>
    Public Sub New()
        oCommon = New Common()
        _requestValidationService = New ATCRequestValidationService()
    End Sub


    ''' <summary>
    ''' Result is True only after a stored payment or a VERSION request. Every failure path returns
    ''' early with Result False and an error-coded message in Value.
    ''' </summary>
    Public Function PostPayment(ByVal _Payment As PaymentSend) As PaymentReturn Implements IWebhookService.PostPayment

        Dim oReturn As New PaymentReturn

        Dim sTmpVal As String
        Dim sExportType As String
        Dim sAuthToken As String
        Dim sAuthTokenSecret As String

        ' A blank or missing EnableLogging keeps the flag from the previous call, while a value
        ' TryParse cannot read sets it to False.
        sTmpVal = safeAppSettings("EnableLogging")
        If String.IsNullOrWhiteSpace(sTmpVal) = False Then
            Boolean.TryParse(sTmpVal, _LoggingEnabled)
        End If

        sendMessageToSocket("Start of PostPayment.")


        ' Both settings are decrypted on every call, before validation.
        sAuthToken = oCommon.DecryptInfo(safeAppSettings("AuthToken"), "CRYPTO_KEY_PLACEHOLDER")
        sAuthTokenSecret = oCommon.DecryptInfo(safeAppSettings("AuthTokenSecret"), "CRYPTO_KEY_PLACEHOLDER")

        ' With logging off, a fixed message replaces the validator's text; with logging on, Value
        ' keeps whatever it holds after the validator call.
        If _requestValidationService.IsValidRequest(sAuthToken, sAuthTokenSecret, oReturn.Value) = False Then
            oReturn.Result = False
            If _LoggingEnabled = False Then
                oReturn.Value = "Error Code 9C10FC: Authorization Failed."
            End If
            Return oReturn
        End If


        ' Preset failure, so a later return that sets no message of its own still reports an
        ' error.
        oReturn.Result = False
        oReturn.Value = "Error Code F43CD4: Unknown Issue has occurred attempting to Post Payments"

        ' Checked after authorization, so an unauthorized caller gets the authorization error even
        ' when the body is empty.
        If IsNothing(_Payment) Then
            oReturn.Result = False
            oReturn.Value = "Error Code 238A62: Incoming Payment was empty."
            Return oReturn
        End If



        ' The Y appended below keeps the string at least one character long, so the Substring(0,
        ' 1) test never fails. An empty setting becomes "Y" and turns bCreateLine on, "NO" becomes
        ' "NOY" and leaves it off, and "true" becomes "TRUEY", whose T turns it on.
        Dim sCreateLine As String
        Dim bCreateLine As Boolean = False


        ' Load the export type
        sExportType = safeAppSettings("exportType").ToUpper
        ' Cehck to see if DB transation for unapplied should be created?
        sCreateLine = safeAppSettings("CreateLineForUnappliedAmt").ToUpper() & "Y"

        ' safeAppSettings never returns Nothing, so the ToUpper above cannot fail; an empty type
        ' falls back to CSV, and any other unknown value reaches Case Else.
        If sExportType = "" Then sExportType = "CSV" ' Set default method

        ' First char of unapplied field should be Y or T
        If InStr("YT1", sCreateLine.Substring(0, 1)) > 0 Then bCreateLine = True

        ' Export the data
        Try
            ' Each exporter branch keeps the same order: construct with the payment and
            ' bCreateLine, stop if exportReady is False, then call exportPayments, which returns
            ' False with its own message already in oReturn. On success, control falls through to
            ' the stored-payment result after the Select.
            Select Case sExportType

                Case "VERSION"
                    ' Reports the assembly's file and product versions without exporting anything,
                    ' so a configured VERSION type works as a status check.
                    Dim versionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)
                    oReturn.Result = True
                    oReturn.Value = "Message Code 000000: Version " & versionInfo.FileVersion.ToString() + "/" & versionInfo.ProductVersion.ToString()
                    Return oReturn

                Case "TOUCHPOINT"
                    Dim objExport As New ExportTouchpoint(_Payment, bCreateLine)
                    If objExport.exportReady = False Then
                        oReturn.Result = False
                        oReturn.Value = "Error Code 7FE8CB: Could not save data"
                        Return oReturn
                    Else
                        If objExport.exportPayments(_Payment, oReturn) = False Then
                            Return oReturn
                        End If
                    End If

                Case "CSV"
                    Dim objExport As New ExportCSV(_Payment, bCreateLine)
                    If objExport.exportReady = False Then
                        oReturn.Result = False
                        oReturn.Value = "Error Code 7FE8CB: Could not save data"
                        Return oReturn
                    Else
                        If objExport.exportPayments(_Payment, oReturn) = False Then
                            Return oReturn
                        End If
                    End If

                Case "SQL"
                    Dim bHasError As Boolean = False
                    sendMessageToSocket("Calling SQL Export.")
                    ' The error flag carries the outcome past End Using, so the exporter is
                    ' disposed before the early return.
                    Using objExport As New ExportSQL(_Payment, bCreateLine)
                        If objExport.exportReady = False Then
                            sendMessageToSocket("SQL Export is not ready.")
                            oReturn.Result = False
                            oReturn.Value = "Error Code 98A31B: Could not connect to database"
                            bHasError = True
                        ElseIf objExport.exportPayments(_Payment, oReturn) = False Then
                            sendMessageToSocket("SQL ExportPayments failed.")
                            bHasError = True
                        End If
                    End Using

                    If bHasError Then
                        Return oReturn
                    End If

                Case "SAGE500"
                    Dim bHasError As Boolean = False
                    sendMessageToSocket("Calling SQL Export.")
                    ' Follows the SQL branch's pattern and uses the same messages and error code.
                    Using objExport As New ExportSage500(_Payment, bCreateLine)
                        If objExport.exportReady = False Then
                            sendMessageToSocket("SQL Export is not ready.")
                            oReturn.Result = False
                            oReturn.Value = "Error Code 98A31B: Could not connect to database"
                            bHasError = True
                        ElseIf objExport.exportPayments(_Payment, oReturn) = False Then
                            sendMessageToSocket("SQL ExportPayments failed.")
                            bHasError = True
                        End If
                    End Using

                    If bHasError Then
                        Return oReturn
                    End If

                Case "EPICOR"
                    sendMessageToSocket("Calling Epicor Export.")
                    ' Registered just before exportEpicor runs, so the ERP client's assemblies can
                    ' be found when that method is compiled and executed; the Finally removes it
                    ' even when the export throws.
                    AddHandler AppDomain.CurrentDomain.AssemblyResolve, New ResolveEventHandler(AddressOf ResolveEventHandler)
                    sendMessageToSocket("Ready to resolve.")
                    Try
                        If exportEpicor(_Payment, bCreateLine, oReturn) = False Then
                            Return oReturn
                        End If
                    Finally
                        ' A new delegate for the same method on the same instance compares equal,
                        ' so this removes the handler added above.
                        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, New ResolveEventHandler(AddressOf ResolveEventHandler)
                    End Try
                Case "CUSTOM"
                    Dim objExport As New ExportCustom(_Payment, bCreateLine)
                    If objExport.exportReady = False Then
                        oReturn.Result = False
                        oReturn.Value = "Error Code 7FE8CB: Could not save data"
                        Return oReturn
                    Else
                        If objExport.exportPayments(_Payment, oReturn) = False Then
                            Return oReturn
                        End If
                    End If

                Case "SAGEX3"
                    Dim objExport As New ExportSageX3(_Payment, bCreateLine)
                    If objExport.exportReady = False Then
                        oReturn.Result = False
                        oReturn.Value = "Error Code 7FE8CB: Could not save data"
                        Return oReturn
                    Else
                        If objExport.exportPayments(_Payment, oReturn) = False Then
                            Return oReturn
                        End If
                    End If

                Case "LOCKBOX"
                    Dim objExport As New ExportLockbox(_Payment, bCreateLine)
                    If objExport.exportReady = False Then
                        oReturn.Result = False
                        oReturn.Value = "Error Code 7FE8CB: Could not save data"
                        Return oReturn
                    Else
                        If objExport.exportPayments(_Payment, oReturn) = False Then
                            Return oReturn
                        End If
                    End If

                Case "SAGE100"
                    Dim objExport As New ExportSage100(_Payment, bCreateLine)
                    If objExport.exportReady = False Then
                        oReturn.Result = False
                        oReturn.Value = "Error Code 7FE8CB: Could not save data"
                        Return oReturn
                    Else
                        If objExport.exportPayments(_Payment, oReturn) = False Then
                            Return oReturn
                        End If
                    End If

                ' Result stays False from the preset above.
                Case Else
                    oReturn.Value = "Error Code 75B6D2: Unknown or Unimplemented exportType [" & sExportType & "]"
                    Return oReturn

            End Select

        Catch ex As Exception
            ' Exceptions from any branch land here, constructors included. The message becomes the
            ' code, then the exception message and the inner exception message, each followed by a
            ' colon, for example "Error Code 96AF32: Outer text:Inner text:".
            oReturn.Result = False
            oReturn.Value = "Error Code 96AF32: "

            If Not IsNothing(ex.Message) AndAlso String.IsNullOrWhiteSpace(ex.Message) = False Then
                oReturn.Value &= ex.Message & ":"
            End If

            If Not IsNothing(ex.InnerException) AndAlso String.IsNullOrWhiteSpace(ex.InnerException.Message) = False Then
                oReturn.Value &= ex.InnerException.Message & ":"
            End If

            sendMessageToSocket("PostPayment Ex: " & oReturn.Value)
            Return oReturn
        End Try

        ' Overwrites any message an exporter left in oReturn on success.
        oReturn.Result = True
        oReturn.Value = "Result Code 000001: Payment stored."
        Return oReturn

    End Function

    ''' <summary>
    ''' Kept out of PostPayment, which Mono compiles whole on its first call: compiling a use of
    ''' ExportEpicorBO loads the ERP client's types, and that works only once the CLIENTPATH handler is
    ''' registered. Returns False when PostPayment is to return oReturn as it is.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function exportEpicor(ByRef _Payment As PaymentSend, ByVal bCreateLine As Boolean, ByRef oReturn As PaymentReturn) As Boolean
        ' Each return path below disposes the exporter before leaving.
        Dim objExport As New ExportEpicorBO(_Payment, bCreateLine)

        sendMessageToSocket("Ready to export.")
        If objExport.exportReady = False Then
            sendMessageToSocket("Epicor Export is not ready.")
            oReturn.Result = False
            oReturn.Value = "Error Code 98A31B: Could not connect to Epicor"
            objExport.Dispose()
            Return False
        Else
            If objExport.exportPayments(_Payment, oReturn) = False Then
                sendMessageToSocket("SQL ExportPayments failed.")
                objExport.Dispose()
                Return False
            End If
        End If
        objExport.Dispose()
        objExport = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Runs when the runtime cannot resolve an assembly while the Epicor branch has this handler
    ''' registered. It looks for a matching file in the CLIENTPATH folder and returns Nothing when
    ''' none matches, so the load fails as it would without the handler.
    ''' </summary>
    Public Function ResolveEventHandler(sender As Object, args As ResolveEventArgs) As System.Reflection.Assembly
        Dim assemblyResult As System.Reflection.Assembly = Nothing

        ' Check if assembly was found in a certain path
        If assemblyResult Is Nothing Then
            Const CLIENTPATH As String = "CLIENTPATH"
            ' The folder is read from configuration again on every resolve request.
            Dim assemblyPath As String = safeAppSettings(CLIENTPATH)

            Dim assemblyToResolve = args.Name
            Dim di As New IO.DirectoryInfo(assemblyPath)
            Dim aryFi As IO.FileInfo() = Nothing
            Dim aryFi2 As IO.FileInfo() = Nothing
            Dim fi As IO.FileInfo = Nothing

            ' Both library and executable files count as candidates.
            aryFi = di.GetFiles("*.dll")
            aryFi2 = di.GetFiles("*.exe")

            Dim fiAll As IEnumerable(Of IO.FileInfo) = aryFi.Concat(aryFi2)

            ' Keeps the simple name before the first comma and lowercases it, so
            ' "Ice.Lib.EpiClientLib.resources, Culture=en-US" becomes
            ' "ice.lib.epiclientlib.resources"; a name with no comma is kept as it is, without
            ' lowercasing.
            assemblyToResolve = If(args.Name.Contains(","), args.Name.Substring(0, args.Name.IndexOf(","c)).ToLower(), args.Name)
            ' Drops ".resources" from the request and the extension from each lowercased file
            ' name, so the request above matches Ice.Lib.EpiClientLib.dll; the first match in
            ' directory order wins.
            fi = fiAll.FirstOrDefault(Function(f) assemblyToResolve.Replace(".resources", "").Equals(f.Name.ToLower().Replace(".dll", "").Replace(".exe", "")))

            assemblyPath = System.IO.Path.Combine(assemblyPath, If(args.Name.Contains(","), args.Name.Substring(0, args.Name.IndexOf(",")), args.Name) & ".dll")

            ' A satellite resource request is answered from the matched main assembly's embedded
            ' resources instead of from a separate file.
            If assemblyToResolve.Contains(".resources") AndAlso fi IsNot Nothing Then
                'Load the assembly from the specified path.                    
                assemblyResult = Reflection.Assembly.LoadFrom(fi.FullName)

                ' Tries the exact lowercased name first.
                Dim resourcesStream = assemblyResult.GetManifestResourceStream(assemblyToResolve)

                If resourcesStream Is Nothing Then
                    Dim resourceNames = assemblyResult.GetManifestResourceNames()

                    ' Removing "resources" leaves a prefix such as "ice.lib.epiclientlib.",
                    ' compared without regard to case; when several names match, the loop keeps
                    ' the last one.
                    Dim baseName = assemblyToResolve.ToLowerInvariant().Replace("resources", "")

                    For Each resourceName As String In resourceNames
                        If resourceName.StartsWith(baseName, StringComparison.OrdinalIgnoreCase) Then
                            resourcesStream = assemblyResult.GetManifestResourceStream(resourceName)
                        End If
                    Next

                    ' Try to get resource from Strings.resources.dll
                    If resourcesStream Is Nothing AndAlso assemblyToResolve.Contains("ice.lib.epiclientlib.") Then
                        ' Falls back to the client library's string table when no prefix matched.
                        resourcesStream = assemblyResult.GetManifestResourceStream("Ice.Lib.Resources.Strings.resources")
                    End If
                End If

                ' With no stream there is nothing to load, so the runtime continues down its own
                ' failure path.
                If resourcesStream Is Nothing Then
                    Return Nothing
                End If

                'Now, load the assembly based on the Byte Array... 
                Dim assembly As Byte() = New Byte(resourcesStream.Length - 1) {}
                ' The buffer is sized to the full stream length, and the bytes are loaded as
                ' an assembly. Resources that are not an assembly give Nothing, and the runtime
                ' falls back to the main assembly's own resources.
                resourcesStream.Read(assembly, 0, assembly.Length)
                ' The stream is closed once its bytes are in the buffer.
                resourcesStream.Close()
                Try
                    assemblyResult = System.Reflection.Assembly.Load(assembly)
                Catch ex As BadImageFormatException
                    ' Embedded resources that are not assembly images end here.
                    Return Nothing
                End Try

                Return assemblyResult
            ElseIf fi IsNot Nothing Then
                ' Ordinary assembly requests load the matching file directly.
                assemblyResult = Reflection.Assembly.LoadFrom(fi.FullName)
            End If

        End If

        Return assemblyResult
    End Function

    ''' <summary>
    ''' Returns an empty string for a missing key or for any configuration error, so callers can
    ''' apply ToUpper or compare with "" without a null check.
    ''' </summary>
    Private Function safeAppSettings(ByRef appKey As String) As String
        Dim sTmpVal As String
        Try
            sTmpVal = System.Configuration.ConfigurationManager.AppSettings().Item(appKey)
        Catch ex As Exception
            sTmpVal = ""

        End Try
        If IsNothing(sTmpVal) Then sTmpVal = ""

        Return sTmpVal

    End Function
    Private Function checkWebConfigSettings() As String
        Return ""
    End Function


    ''' <summary>
    ''' Sends one diagnostic line to a TCP listener on port 11000 of the local host, only while
    ''' logging is enabled. The text goes as ASCII with "&lt;EOF&gt;" appended as a terminator, and
    ''' any failure is swallowed so that logging never stops a payment.
    ''' </summary>
    Friend Shared Sub sendMessageToSocket(Message As String)
        If _LoggingEnabled = True Then
            Try
                ' The host name is resolved for every message, so each log line costs a DNS lookup
                ' and a new connection.
                Dim ipHostInfo As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())
                ' Takes the first address the lookup returns, which may be IPv4 or IPv6; the
                ' socket's address family follows it.
                Dim ipAddress As System.Net.IPAddress = ipHostInfo.AddressList(0)
                Dim ipEndPoint As New System.Net.IPEndPoint(ipAddress, 11000)
                ' Create one Tcp/Ip socket for this message, closed by End Using even when a step fails
                Using socketSender As New Net.Sockets.Socket(ipAddress.AddressFamily, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
                    ' Connect the socket to the specified end point
                    socketSender.Connect(ipEndPoint)

                    ' Message sent to the listener
                    Dim msgToServer As String = Message & "<EOF>"
                    ' Encodes message in order to be sent
                    Dim encMsg As Byte() = System.Text.Encoding.ASCII.GetBytes(msgToServer)
                    ' Sends encoded message
                    socketSender.Send(encMsg)

                    ' Disables a Socket to send and receive data
                    socketSender.Shutdown(System.Net.Sockets.SocketShutdown.Both)
                    ' Closes opened Socket
                    socketSender.Close()
                End Using
            Catch ex As Exception

            End Try

        End If
    End Sub


End Class
