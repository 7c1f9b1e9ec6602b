' Posts one incoming payment into the ERP as a cash receipt through the client adapters. The
' constructor reads connection settings from the app config, decrypts the credentials and builds
' one ImportILaunch session, which exportPayments and dispose share; exportReady reports whether
' that session exists. exportPayments sets the payment's company on the session, connects the cash
' receipt, cash group and customer adapters in turn, and looks up the customer. It then creates or
' reuses a cash group, saves a receipt header, and adds one detail line per invoice or marks the
' receipt on account. Failures fill the PaymentReturn with a coded message, with HandleError
' turning exceptions into readable text, and dispose releases the session after exporting.
Imports System.Configuration
Imports Erp.Adapters.Customer
Imports Erp.Adapters.CashGrp
Imports Erp.Adapters.CashRec
Imports Ice.Lib.EpiClientLib
Imports EncryptionClassLibrary
Imports SARA.Common.Security4._6

Public Class ExportEpicorBO
    ''' <summary>
    ''' Set by the constructor to reflect whether lLaunch holds a session; exportPayments does not
    ''' test it itself, so that check is left to callers.
    ''' </summary>
    Public exportReady As Boolean = False
    ''' <summary>
    ''' Copied from the constructor argument only when the session was created.
    ''' </summary>
    Private createForUnappliedAmt As Boolean
    Private oCommon As New Common
    ''' <summary>
    ''' The one session every adapter in exportPayments is built on; its Company is set per payment,
    ''' and dispose releases it and sets it to Nothing.
    ''' </summary>
    Private lLaunch As ImportILaunch
    ''' <summary>
    ''' Builds the session from configuration alone. A missing or unparsable KINETICCONNECTION
    ''' setting leaves usesKinetic False, which selects the shorter ImportILaunch constructor.
    ''' </summary>
    Public Sub New(ByRef _Payment As PaymentSend, ByVal createLineForUnappliedAmt As Boolean)
        Dim usesKinetic As Boolean = False
        Dim dsnUID As String
        Dim dsnPWD As String
        Dim Kinetic_DSN As String

        ' TryParse ignores case, so "True" or "TRUE" turns the flag on, while an empty string or
        ' "yes" leaves it False.
        Boolean.TryParse(safeAppSettings("KINETICCONNECTION"), usesKinetic)
        ' The credentials and the Kinetic connection string are stored encrypted in app settings;
        ' a missing key reaches DecryptInfo as an empty string, because safeAppSettings never
        ' returns Nothing.
        dsnUID = oCommon.DecryptInfo(safeAppSettings(appKey:="DSN_EPICOR_UID"), "YOUR_DECRYPTION_KEY")
        dsnPWD = oCommon.DecryptInfo(safeAppSettings(appKey:="DSN_EPICOR_PWD"), "YOUR_DECRYPTION_KEY")
        Kinetic_DSN = oCommon.DecryptInfo(safeAppSettings(appKey:="KINETICCONNECTIONSTRING"), "YOUR_DECRYPTION_KEY")

        ' The two constructor forms take different argument lists. The Kinetic form adds the
        ' connection string and the flag and passes CLIENTPATH before CLIENTSYSCONFIGPATH, while
        ' the other form takes the config path first.
        If usesKinetic Then
            lLaunch = New ImportILaunch(dsnUID, dsnPWD, Kinetic_DSN, safeAppSettings(appKey:="CLIENTPATH"), safeAppSettings(appKey:="CLIENTSYSCONFIGPATH"), usesKinetic)
        Else
            lLaunch = New ImportILaunch(dsnUID, dsnPWD, safeAppSettings(appKey:="CLIENTSYSCONFIGPATH"), safeAppSettings(appKey:="CLIENTPATH"))
        End If

        exportReady = Not IsNothing(lLaunch)
        If exportReady Then createForUnappliedAmt = createLineForUnappliedAmt
    End Sub
    ''' <summary>
    ''' Returns True only when the header save and the final detail save both succeed; every failure
    ''' path sets _PmtReturn.Result to False with a coded Value. Value is left untouched on success,
    ''' and errors on single detail lines are only logged, so True can come back even when some
    ''' lines were not added.
    ''' </summary>
    Public Function exportPayments(ByRef _Payment As PaymentSend, ByRef _PmtReturn As PaymentReturn) As Boolean
        ' errItem and errSub record how far the method got, so the outer catch can name the last
        ' point reached; for example, an exception while filling the cash group row reports
        ' Location [15].
        Dim errItem As Integer = 0
        Dim errSub As String = ""

        WebhookService.sendMessageToSocket("exportPayments for Epicor")
        Try
            errItem = 1
            Dim CashRecAdapter As New Erp.Adapters.CashRecAdapter(lLaunch)
            errItem = 2
            Dim CashGrpAdapter As New Erp.Adapters.CashGrpAdapter(lLaunch)
            errItem = 3
            Dim CustomerAdapter As New Erp.Adapters.CustomerAdapter(lLaunch)

            errItem = 4
            Dim sMsg As New System.Text.StringBuilder
            ' Used as a stop flag rather than a connection state: after each successful BOConnect
            ' it is reset to False so the next block runs, and every failure sets it True before
            ' returning.
            Dim bConnected As Boolean = False
            Dim cashGrpId As String = ""
            'Determine CashGRP
            If _Payment.WHParameter4 <> "" Then
                cashGrpId = "LS" & _Payment.ProcAcctType & _Payment.Currency
            Else
                cashGrpId = "ATC" & _Payment.Currency  'new for TalraBex
            End If
            ' GroupID is cut to 8 characters. With Currency "USD", ProcAcctType "CC" gives
            ' "LSCCUSD" (7, kept) and "CHCK" gives "LSCHCKUSD" (9), stored as "LSCHCKUS"; without
            ' WHParameter4 it is "ATCUSD".
            If cashGrpId.Length > 8 Then cashGrpId = cashGrpId.Substring(0, 8)

            errItem = 5
            ' Company is the only header field checked. sMsg holds "Company," and the Substring
            ' drops the trailing comma, so the message ends in "Company".
            If IsNothing(_Payment.Company) OrElse _Payment.Company.ToString = "" Then
                'Company not in record
                sMsg.Append("Company,")
                _PmtReturn.Result = False
                _PmtReturn.Value = "Error Code 1333EP: Required Header fields missing: " & sMsg.ToString().Substring(0, sMsg.ToString().Length - 1)
                Return False
            End If
            errItem = 6
            Try
                ' Done before any adapter connects; an exception here is reported under its own
                ' code with HandleError's text appended.
                lLaunch.Company = _Payment.Company
                WebhookService.sendMessageToSocket("Epicor Company Set")
            Catch ex As Exception
                sMsg.Append(HandleError(ex))
                bConnected = True
                _PmtReturn.Result = False
                _PmtReturn.Value = "Error Code 13335EP: lLaunch Error connecting to Epicor: " & sMsg.ToString().Substring(0, sMsg.ToString().Length - 1)
                Return False
            End Try

            errItem = 7
            Try
                ' The adapters connect in a fixed order: cash receipts, then cash group, then
                ' customer. The first one that returns False or throws ends the method with its
                ' own error code.
                bConnected = CashRecAdapter.BOConnect
                If Not bConnected Then
                    _PmtReturn.Result = False
                    _PmtReturn.Value = "Error Code 1334EP: Unable to connect to Cash Receipts Adapter: "
                    Return False
                Else
                    bConnected = False
                End If
            Catch ex As Exception
                sMsg.Append(HandleError(ex))
                bConnected = True
                _PmtReturn.Result = False
                _PmtReturn.Value = "Error Code 1334EP: Error connecting to Cash Receipts Adapter: " & sMsg.ToString().Substring(0, sMsg.ToString().Length - 1)
                Return False
            End Try

            errItem = 8
            If Not bConnected Then
                Try
                    bConnected = CashGrpAdapter.BOConnect
                    If Not bConnected Then
                        _PmtReturn.Result = False
                        _PmtReturn.Value = "Error Code 1335EP: Unable to connect to Cash Group Adapter: "
                        Return False
                    Else
                        bConnected = False
                    End If
                Catch ex As Exception
                    sMsg.Append(HandleError(ex))
                    bConnected = True
                    _PmtReturn.Result = False
                    _PmtReturn.Value = "Error Code 1335EP: Error connecting to Cash Group Adapter: " & sMsg.ToString().Substring(0, sMsg.ToString().Length - 1)
                    Return False
                End Try
            End If

            errItem = 9
            If Not bConnected Then
                Try
                    bConnected = CustomerAdapter.BOConnect
                    If Not bConnected Then
                        _PmtReturn.Result = False
                        _PmtReturn.Value = "Error Code 13351EP: Unable to connect to Customer Adapter: "
                        Return False
                    Else
                        bConnected = False
                    End If
                Catch ex As Exception
                    sMsg.Append(HandleError(ex))
                    bConnected = True
                    _PmtReturn.Result = False
                    _PmtReturn.Value = "Error Code 13351EP: Error connecting to Customer Adapter: " & sMsg.ToString().Substring(0, sMsg.ToString().Length - 1)
                    Return False
                End Try
            End If

            errItem = 10
            If Not bConnected Then
                errItem = 11
                errItem = 12
                errItem = 13
                ' GetCustomer loads the customer into CustomerData; a False result ends the export
                ' and names the customer id in the message.
                If Not CustomerAdapter.GetCustomer(_Payment.Customer) Then
                    bConnected = True
                    _PmtReturn.Result = False
                    _PmtReturn.Value = "Error Code 13351EP: Requested Customer Not Found: " & _Payment.Customer
                    Return False
                End If

                errItem = 14
                ' Even after GetCustomer succeeds, a missing or empty Customer table falls to the
                ' 13352EP branch at the end. Otherwise the last row is taken, and its CustNum goes
                ' onto the receipt header.
                If Not IsNothing(CustomerAdapter.CustomerData) AndAlso CustomerAdapter.CustomerData.Customer.Count <> 0 Then
                    Dim CustomerRow As Erp.BO.CustomerDataSet.CustomerRow
                    CustomerRow = CustomerAdapter.CustomerData.Customer(CustomerAdapter.CustomerData.Customer.Count - 1)

                    ' The code treats the last CashGrp row after GetNewCashGrp as the new group
                    ' and fills it below.
                    If Not CashGrpAdapter.GetNewCashGrp Then
                        bConnected = True
                        _PmtReturn.Result = False
                        _PmtReturn.Value = "Error Code 1336EP: Creating New Cash Group Header Failed: "
                        Return False
                    End If
                    errItem = 15
                    Dim CashGrpRow As Erp.BO.CashGrpDataSet.CashGrpRow
                    With CashGrpAdapter.CashGrpData
                        CashGrpRow = .CashGrp(.CashGrp.Count - 1)
                        CashGrpRow.GroupID = cashGrpId
                        ' With WHParameter4 set, ProcAcctType "CC" takes its bank account from
                        ' WHParameter1 and any other type from WHParameter4; without WHParameter4,
                        ' WHParameter1 is used.
                        If _Payment.WHParameter4 <> "" Then
                            If _Payment.ProcAcctType = "CC" Then
                                CashGrpRow.BankAcctID = _Payment.WHParameter1
                            Else
                                CashGrpRow.BankAcctID = _Payment.WHParameter4
                            End If
                        Else
                            CashGrpRow.BankAcctID = _Payment.WHParameter1
                        End If
                    End With
                    Try
                        CashGrpAdapter.Update()
                    Catch ex As Exception
                        ' A failure whose message contains "duplicate entry" is ignored, so the
                        ' receipt below is still created under that GroupID; any other failure
                        ' ends the export.
                        If Not ex.Message.Contains("duplicate entry") Then
                            sMsg.Append(HandleError(ex))
                            bConnected = True
                            _PmtReturn.Result = False
                            _PmtReturn.Value = "Error Code 1337EP: Error creating Cash Group : " & sMsg.ToString().Substring(0, sMsg.ToString().Length - 1)
                            Return False
                        End If
                    End Try

                    errItem = 16
                    Dim aCashHeadData As New Erp.BO.CashRecDataSet
                    Dim CashHeadRow As Erp.BO.CashRecDataSet.CashHeadRow

                    errItem = 17
                    errItem = 18
                    errItem = 19
                    ' Asks for a receipt header of type "PayInv" in the group named by cashGrpId;
                    ' the last CashHead row is then filled from the payment.
                    If Not CashRecAdapter.GetNewCashHeadType(cashGrpId, "PayInv") Then
                        bConnected = True
                        _PmtReturn.Result = False
                        _PmtReturn.Value = "Error Code 1345EP: Creating New Cash Rec Header Failed: "
                        Return False
                    End If
                    errItem = 20
                    aCashHeadData = CashRecAdapter.CashRecData
                    errItem = 21
                    CashHeadRow = aCashHeadData.CashHead(aCashHeadData.CashHead.Count - 1)
                    errItem = 22
                    CashHeadRow.CustID = _Payment.Customer
                    errItem = 23
                    CashHeadRow.CustNum = CustomerRow.CustNum
                    errItem = 24
                    CashHeadRow.DocTranAmt = _Payment.PmtAmount
                    ' The Receipt fields are set inside empty catches, so a failure on any of them
                    ' is skipped and only the matching DocTranAmt, TranDate or CurrencyCode value
                    ' is kept.
                    Try
                        CashHeadRow.ReceiptAmt = _Payment.PmtAmount
                    Catch ex As Exception

                    End Try
                    errItem = 25
                    CashHeadRow.TranDate = _Payment.PmtDate
                    Try
                        CashHeadRow.ReceiptDate = _Payment.PmtDate
                    Catch ex As Exception

                    End Try
                    errItem = 26
                    CashHeadRow.CurrencyCode = _Payment.Currency
                    Try
                        CashHeadRow.ReceiptCurrencyCode = _Payment.Currency
                    Catch ex As Exception

                    End Try
                    errItem = 27
                    CashHeadRow.CheckRef = _Payment.PmtID
                    errItem = 28
                    ' The header is saved before any detail line is added; the detail lines below
                    ' read GroupID and HeadNum from this row.
                    Try
                        CashRecAdapter.Update()
                        errItem = 29
                    Catch ex As Exception
                        errItem = 30
                        Dim msg As String = HandleError(ex)
                        bConnected = True
                        _PmtReturn.Result = False
                        _PmtReturn.Value = "Error Code 1346EP: Updating Cash Rec Header Failed: " & msg
                        Return False
                    End Try

                    errItem = 31
                    ' One CashDtl line is added per PaymentSendDetails entry. When PmtDetails is
                    ' Nothing or empty, the header is flagged OnAccount instead.
                    If Not IsNothing(_Payment.PmtDetails) AndAlso _Payment.PmtDetails.Count > 0 Then
                        errItem = 32
                        ' lineNum is 1-based and is used only in the errSub progress tags.
                        Dim lineNum As Integer = 1
                        WebhookService.sendMessageToSocket("Payment Details count: " & _Payment.PmtDetails.Count)
                        For Each p As PaymentSendDetails In _Payment.PmtDetails
                            Try
                                ' errSub is tagged errItem.step.line, so the second detail reads
                                ' "32.2.2" just after GetNewCashDtl. The first tag also carries
                                ' GroupID|HeadNum|invoice, and a failure building it is only
                                ' logged.
                                errSub = errItem.ToString.Trim & ".1." & lineNum.ToString.Trim & " - " & CashHeadRow.GroupID & "|" & CashHeadRow.HeadNum & "|" & p.InvoiceToPay
                            Catch ex As Exception
                                WebhookService.sendMessageToSocket("Detail Exception: " & ex.Message)
                            End Try
                            Try
                                ' The code treats the last CashDtl row after this call as the new
                                ' line and gives it the payment date and this detail's
                                ' AmountToApply.
                                CashRecAdapter.GetNewCashDtl(CashHeadRow.GroupID, CashHeadRow.HeadNum, p.InvoiceToPay)
                                errSub = errItem.ToString.Trim & ".2." & lineNum.ToString.Trim
                                With aCashHeadData.CashDtl(aCashHeadData.CashDtl.Count - 1)
                                    errSub = errItem.ToString.Trim & ".3." & lineNum.ToString.Trim
                                    .ApplyDate = _Payment.PmtDate
                                    errSub = errItem.ToString.Trim & ".4." & lineNum.ToString.Trim
                                    .DocTranAmt = p.AmountToApply
                                    errSub = errItem.ToString.Trim & ".5." & lineNum.ToString.Trim
                                End With
                            Catch ex As Ice.BLException
                                WebhookService.sendMessageToSocket("Ice.BLException Title: " & ex.Title)
                                WebhookService.sendMessageToSocket("Ice.BLException Source: " & ex.Source)
                                WebhookService.sendMessageToSocket("Ice.BLException ExcType: " & ex.ExceptionType.ToString)
                                WebhookService.sendMessageToSocket("Ice.BLException Header: " & ex.Header)
                                WebhookService.sendMessageToSocket("Ice.BLException HelpLink: " & ex.HelpLink)
                                WebhookService.sendMessageToSocket("Ice.BLException StackTrace: " & ex.StackTrace)
                                WebhookService.sendMessageToSocket("Ice.BLException fulltext: " & ex.GetFullText())
                                WebhookService.sendMessageToSocket("Ice.BLException messagetext: " & ex.GetMessageText())
                                If Not IsNothing(ex.ExceptionMessageList) AndAlso ex.ExceptionMessageList.Count > 0 Then
                                    For Each bom As Ice.Common.BusinessObjectMessage In ex.ExceptionMessageList
                                        If Not String.IsNullOrWhiteSpace(bom.Message) Then
                                            WebhookService.sendMessageToSocket("Detail Exception: " & bom.Message)
                                        End If
                                    Next
                                End If
                            Catch ex As Exception
                                WebhookService.sendMessageToSocket("Detail Exception Type : " & ex.GetType.ToString)
                                WebhookService.sendMessageToSocket("Detail Exception: " & ex.Message)
                            End Try
                            ' Incremented even after a failed line, so the tags keep matching each
                            ' detail's position in PmtDetails.
                            lineNum += 1
                        Next
                    Else
                        errItem = 33
                        CashHeadRow.OnAccount = True

                    End If
                    errItem = 34
                    Try
                        ' A second Update saves the detail lines or the OnAccount flag;
                        ' LeaveCashGrp is reached only if that save succeeds.
                        CashRecAdapter.Update()
                        CashGrpAdapter.LeaveCashGrp(cashGrpId)
                        errItem = 35
                    Catch ex As Exception
                        errItem = 36
                        Dim msg As String = HandleError(ex)
                        bConnected = True
                        _PmtReturn.Result = False
                        _PmtReturn.Value = "Error Code 1347EP: Updating Cash Rec Details Failed: " & msg
                        Return False
                    End Try
                Else
                    errItem = 37
                    bConnected = True
                    _PmtReturn.Result = False
                    _PmtReturn.Value = "Error Code 13352EP: Requested Customer Not Retrieved: " & _Payment.Customer
                    Return False
                End If
            End If
        Catch ex As Exception
            ' Catches anything not handled above, such as adapter construction or field
            ' assignment, and reports the last errItem and errSub.
            WebhookService.sendMessageToSocket("exportPayments exception - Location [" & errItem.ToString.Trim & "] and Sub [" & errSub & "] : " & ex.Message)
            _PmtReturn.Result = False
            _PmtReturn.Value = "Error Code 13462EP: exportPayments exception - Location [" & errItem.ToString.Trim & "] and Sub [" & errSub & "] : " & ex.Message
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Returns the setting for appKey, or an empty string when the key is absent or reading throws,
    ''' so callers never get Nothing.
    ''' </summary>
    Private Function safeAppSettings(ByRef appKey As String) As String
        Dim result As String

        Try
            result = ConfigurationManager.AppSettings.Item(appKey)
        Catch ex As Exception
            result = ""
        End Try

        If IsNothing(result) Then result = ""

        Return result
    End Function
    ''' <summary>
    ''' With no inner exception this returns the outer message, and an inner exception of any other
    ''' type gives that inner message. For an inner exception whose type name is
    ''' Epicor.Mfg.Common.BusinessObjectException, it reads the BusinessObjectMessages property and
    ''' formats each entry. When both warning and error text exist, the warning text is returned.
    ''' </summary>
    Private Function HandleError(err As Exception) As String
        Dim sWarnings As String = ""
        Dim sErrors As String = ""
        Dim iex As Exception

        'Unwrap the inner exception to see if it is specific type we care about
        iex = err.InnerException
        If iex Is Nothing Then
            'no inner exception just use the original
            sErrors = err.Message
        ElseIf iex.GetType.FullName = "Epicor.Mfg.Common.BusinessObjectException" Then
            'Inner is business object exception object -- expand array of messages it contains
            Dim boe As Exception = iex
            If boe IsNot Nothing Then
                ' The exception type is matched by its name only, so its messages are reached
                ' through reflection rather than a typed reference.
                Dim piMessages As Reflection.PropertyInfo = boe.GetType.GetProperty("BusinessObjectMessages", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                Dim argLen As Integer = piMessages.GetIndexParameters().Length
                ' A property without index parameters is read once as an array; an indexed one is
                ' read once for each index from 0 up to its parameter count minus one.
                If argLen = 0 Then
                    'Not an indexed collection property
                    Dim bosa As Array
                    bosa = TryCast(piMessages.GetValue(boe, Nothing), Array)
                    If bosa IsNot Nothing Then
                        For b As Long = 0 To bosa.Length - 1
                            Dim iBom As Object = bosa.GetValue(b)
                            Dim bIsError As Boolean = False
                            ' Each message is classified only until the first Information or
                            ' Warning sets sWarnings; after that bIsError stays False and every
                            ' later message goes to the warnings text. For messages Error,
                            ' Warning, Error, the first lands in sErrors and the last two in
                            ' sWarnings, and sWarnings is what gets returned.
                            If sWarnings.Length = 0 Then
                                Dim iType As String = iBom.GetType().GetProperty("Type").GetValue(iBom, Nothing).ToString
                                If iType = "Information" OrElse iType = "Warning" Then
                                    sWarnings = "The following was reported:"
                                Else
                                    bIsError = True
                                    If sErrors = "" Then sErrors = "The following backend error occurred:"
                                End If
                            End If
                            ' Each entry starts a new tabbed line as "Table: Field - Message", and
                            ' empty parts are left out; Table "CashHead", empty Field and Message
                            ' "X" give "CashHead: X".
                            If bIsError Then sErrors &= vbCrLf & vbTab Else sWarnings &= vbCrLf & vbTab
                            Dim sTable As String = iBom.GetType().GetProperty("Table").GetValue(iBom, Nothing).ToString
                            If sTable.Length > 0 Then
                                If bIsError Then sErrors &= sTable & ": " Else sWarnings &= sTable & ": "
                            End If
                            Dim sField As String = iBom.GetType().GetProperty("Field").GetValue(iBom, Nothing).ToString
                            If sField.Length > 0 Then
                                If bIsError Then sErrors &= sField & " - " Else sWarnings &= sField & " - "
                            End If
                            Dim sMessage As String = iBom.GetType().GetProperty("Message").GetValue(iBom, Nothing).ToString
                            If sMessage.Length > 0 Then
                                If bIsError Then sErrors &= sMessage Else sWarnings &= sMessage
                            End If
                        Next
                    End If
                Else
                    'One parm is special BO property -- BusinessObjectMessages(index)
                    For i As Integer = 0 To argLen - 1
                        Dim bosa As Array
                        bosa = TryCast(piMessages.GetValue(boe, New Object() {i}), Array)
                        If bosa IsNot Nothing Then
                            For b As Long = 0 To bosa.Length - 1
                                Dim iBom As Object = bosa.GetValue(b)
                                Dim bIsError As Boolean = False
                                If sWarnings.Length = 0 Then
                                    Dim iType As String = iBom.GetType().GetProperty("Type").GetValue(iBom, Nothing).ToString
                                    If iType = "Information" OrElse iType = "Warning" Then
                                        sWarnings = "The following was reported:"
                                    Else
                                        bIsError = True
                                        If sErrors = "" Then sErrors = "The following backend error occurred:"
                                    End If
                                End If
                                If bIsError Then sErrors &= vbCrLf & vbTab Else sWarnings &= vbCrLf & vbTab
                                Dim sTable As String = iBom.GetType().GetProperty("Table").GetValue(iBom, Nothing).ToString
                                If sTable.Length > 0 Then
                                    If bIsError Then sErrors &= sTable & ": " Else sWarnings &= sTable & ": "
                                End If
                                Dim sField As String = iBom.GetType().GetProperty("Field").GetValue(iBom, Nothing).ToString
                                If sField.Length > 0 Then
                                    If bIsError Then sErrors &= sField & " - " Else sWarnings &= sField & " - "
                                End If
                                Dim sMessage As String = iBom.GetType().GetProperty("Message").GetValue(iBom, Nothing).ToString
                                If sMessage.Length > 0 Then
                                    If bIsError Then sErrors &= sMessage Else sWarnings &= sMessage
                                End If
                            Next
                        End If
                    Next i
                End If
            Else
                'No reflection handle of inner message object
                sErrors = iex.Message
            End If
        Else
            'As nice as we can format.
            sErrors = iex.Message
        End If

        ' An empty sWarnings means no Information or Warning message was met, so the error text,
        ' or the plain message, is returned.
        If String.IsNullOrEmpty(sWarnings) Then
            Return sErrors
        Else
            Return sWarnings
        End If
    End Function

    ''' <summary>
    ''' Releases the session and clears the field, so a second call does nothing; exportPayments has
    ''' no session to use afterwards.
    ''' </summary>
    Public Sub dispose()
        If Not IsNothing(lLaunch) Then
            lLaunch.dispose()
            lLaunch = Nothing
        End If
    End Sub
End Class
