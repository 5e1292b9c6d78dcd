' Connects POS requests arriving over a TCP server to a PsdkInstance payment device and sends the
' device's events back to the POS. ProcessPosRequest parses each JSON request and stores the
' listen port, printing mode, device mode and request args in fields. It reconnects the outgoing
' client and then branches on the message type. For transactions and PayAtTable starts,
' AddHandlers attaches this object's handlers to the device's events. Those handlers forward
' status, card-presented and transaction-sent notices through SendMessage, route button-prompt
' answers back to the device, and build the final TransactionResult JSON. RemoveHandlers detaches
' them again on session end, on RespondError, on a device-mode switch or on endpayattable.
Imports Integral
Imports Integral.Library
Imports EFTConnectV3.EftConnectv3

Namespace EFTConnectV3
Public Class cVerifonePdskTransaction
    Inherits cTransactionBase
    ''' <summary>
    ''' Supplies device lookups through GetPsdkInstance, keyed by terminal IP, comms mode and EFT
    ''' number.
    ''' </summary>
    Private m_objForm As Form1
    Private m_szSessionId As String = ""
    ''' <summary>
    ''' Overwritten by every POS request from its EFTPrinting value; receipts are forwarded for
    ''' printing only while this is ePDQ.
    ''' </summary>
    Private m_eftPrinting As eEFTPrinting = eEFTPrinting.ePDQ
    ''' <summary>
    ''' Overwritten by every request from EftMode. It is passed to InitInstance and the session
    ''' args, and compared with the device's current mode to detect a mode switch.
    ''' </summary>
    Private m_eDeviceMode As PsdkInstance.DeviceModes = PsdkInstance.DeviceModes.PayAtCounter
    ''' <summary>
    ''' Kept from the last request's ListenPortNo so the PayAtTable event handler can reconnect
    ''' outside of any request; it stays 0 until a request has been processed.
    ''' </summary>
    Private m_iListenPort As Integer = 0
    ''' <summary>
    ''' The most recent request's args, reused by the PayAtTable event handler for Connect; it is
    ''' Nothing until ProcessPosRequest has run once.
    ''' </summary>
    Private m_objTCPServerEventArgs As TcpServerEx.TCPServerEventArgs

    Public Sub New(ByVal objForm As Form1, szSessionId As String)
        m_objForm = objForm
        m_szSessionId = szSessionId
    End Sub

    ''' <summary>
    ''' Reconnects with the args and port saved by the latest request, forwards the enquiry to the
    ''' POS and waits for the reply. The outcome goes back through fields on e rather than through a
    ''' return value.
    ''' </summary>
    Private Sub Instance_OnPayAtTableEvent(sender As Object, e As PsdkInstance.PatEventArgs)
        Connect(m_objTCPServerEventArgs, m_iListenPort)
        ' The stage enum is sent as its integer value in text form in the item-data slot, and the
        ' query data is sent in the response-message slot.
        Dim objResponse As TCPClientEx.cGetPacketResult = SendMessage(eInstructionType.PATEnquiry, e.m_szQueryData, True, "", "", "", "", False, CStr(CInt(e.m_ePatStage)), e.m_szTerminalIP, e.m_iEftNo, e.m_iResponseTimeout)
        If objResponse.m_bError = False Then
            ' When the reply arrives intact, the error flag and response data are taken straight
            ' from the POS JSON.
            Dim objResponseData As New SimpleJSONRead(objResponse.Data)
            e.m_bIsError = objResponseData.GetBool("IsErrror")
            e.m_szResponseData = objResponseData.Item("ResponseData")
        Else
            ' A transport failure is reported to the device as an error, with the transport's
            ' error text as the response data.
            e.m_bIsError = True
            e.m_szResponseData = objResponse.m_szError
        End If
    End Sub

    ''' <summary>
    ''' Forwards every status message to the POS and waits for its reply. Only a reply whose Message
    ''' is ShowButtonPrompt has any further effect. The target device is found from the reply's
    ''' TerminalIP and eftno, not from sender, so the POS must echo those back.
    ''' </summary>
    Private Sub Instance_OnStatusMessage(sender As Object, e As PsdkInstance.StatusEventArgs)
        'Send Status to POS
        Dim objResponse As TCPClientEx.cGetPacketResult = SendMessage(e.m_eMsgType, e.m_szResponseMessage, e.m_bReturnValue, e.m_szMessage1, e.m_szMessage2, e.m_szMessage3, e.m_szMessage4, e.m_bclearbuttons, e.m_szItemData, e.m_szTerminalIp, e.m_iEftNo, e.m_iResponseTimeout)
        If objResponse.m_bError = False Then
            Dim objResponseData As New SimpleJSONRead(objResponse.Data)
            Dim eMsgType As eInstructionType = CType(objResponseData.GetInteger("Message"), eInstructionType)
            Dim szItemData As String = objResponseData.Item("ItemData")
            Dim iRes As Integer = objResponseData.GetInteger("ButtonResponse")
            Dim iEftNo As Integer = objResponseData.GetInteger("eftno")
            Dim szTerminalIP As String = objResponseData.Item("TerminalIP")
            If eMsgType = eInstructionType.ShowButtonPrompt Then
                ' ItemData carries the input type as a numeric string. For example, a reply with
                ' ItemData "2" and ButtonResponse 1 calls HandleShowButtonPrompt with InputType 2
                ' and response 1.
                Dim eType As VerifoneSdk.InputType = CType(Utilities.StringToInt(szItemData), VerifoneSdk.InputType)
                Dim objVerifoneDevice As PsdkInstance = m_objForm.GetPsdkInstance(szTerminalIP, PsdkInstance.CommsMode.Tcpip, iEftNo)
                ' If no instance matches the echoed IP and EFT number, the button answer is
                ' dropped.
                If objVerifoneDevice IsNot Nothing Then objVerifoneDevice.HandleShowButtonPrompt(eType, iRes)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A transaction start is relayed to the POS as CardPresented, and the POS reply is ignored.
    ''' </summary>
    Private Sub Instance_OnTransactionStart(sender As Object, e As PsdkInstance.StatusEventArgs)
        SendMessage(eInstructionType.CardPresented, e.m_szResponseMessage, e.m_bReturnValue, e.m_szMessage1, e.m_szMessage2, e.m_szMessage3, e.m_szMessage4, e.m_bclearbuttons, e.m_szItemData, e.m_szTerminalIp, e.m_iEftNo, e.m_iResponseTimeout)
    End Sub

    ''' <summary>
    ''' Tears down the instance, the outgoing client and this object's handlers. Unlike
    ''' OnSessionEnded, it makes no EndSession call first.
    ''' </summary>
    Private Sub Instance_OnPatSessionEnd(sender As Object)
        Dim objInstance As PsdkInstance = CType(sender, PsdkInstance)
        'closes the emulator
        objInstance.CloseInstance()
        CloseClient()
        RemoveHandlers(objInstance)
    End Sub

    ''' <summary>
    ''' Must detach the same seven events that AddHandlers attaches. An event left attached would
    ''' keep calling into this object after teardown.
    ''' </summary>
    Private Sub RemoveHandlers(objInstance As PsdkInstance)
        RemoveHandler objInstance.OnTransactionResult, AddressOf Instance_OnTransactionResult
        RemoveHandler objInstance.OnStatusMessage, AddressOf Instance_OnStatusMessage
        RemoveHandler objInstance.OnTransactionSent, AddressOf Instance_OnTransactionSent
        RemoveHandler objInstance.OnSessionEnded, AddressOf Instance_OnSessionEnded
        RemoveHandler objInstance.OnTransactionStart, AddressOf Instance_OnTransactionStart
        RemoveHandler objInstance.OnPayAtTableEvent, AddressOf Instance_OnPayAtTableEvent
        RemoveHandler objInstance.OnPatSessionEnd, AddressOf Instance_OnPatSessionEnd
    End Sub

    ''' <summary>
    ''' EndSession always runs. In PayAtTable mode the handler stops there, leaving the instance,
    ''' client and handlers in place; OnPatSessionEnd or endpayattable tears them down later.
    ''' </summary>
    Private Sub Instance_OnSessionEnded(sender As Object, e As PsdkInstance.SessionEventArgs)
        Dim objInstance As PsdkInstance = CType(sender, PsdkInstance)
        'Logout
        objInstance.EndSession()
        If e.m_eDeviceMode = PsdkInstance.DeviceModes.PayAtTable Then Exit Sub
        'closes the emulator
        CloseClient()
        objInstance.CloseInstance()
        RemoveHandlers(objInstance)
    End Sub

    ''' <summary>
    ''' Sends the notice with clear-buttons set and a fixed timeout of 300, and ignores the reply.
    ''' </summary>
    Private Sub Instance_OnTransactionSent(sender As Object)
        Dim objInstance As PsdkInstance = CType(sender, PsdkInstance)
        SendMessage(eInstructionType.TransactionSent, "", True, "", "", "", "", True, "", objInstance.TerminalIp, objInstance.EftNo, 300)
    End Sub

    ''' <summary>
    ''' Gives readable text for an authorisation result and becomes ResponseMessage1 for non-success
    ''' outcomes; any value not listed here maps to "Unknown".
    ''' </summary>
    Private Function AuthResultString(ByVal eResult As VerifoneSdk.AuthorizationResult) As String
        Select Case eResult
            Case VerifoneSdk.AuthorizationResult.AUTHORIZED
                Return "AUTHORIZED"
            Case VerifoneSdk.AuthorizationResult.DECLINED
                Return "DECLINED"
            Case VerifoneSdk.AuthorizationResult.USER_CANCELLED
                Return "USER CANCELLED"
            Case VerifoneSdk.AuthorizationResult.CANCELLED_EXTERNALLY
                Return "CANCELLED EXTERNALLY"
            Case VerifoneSdk.AuthorizationResult.AUTHORIZED_EXTERNALLY
                Return "AUTHORIZED EXTERNALLY"
            Case VerifoneSdk.AuthorizationResult.CASH_VERIFIED
                Return "CASH VERIFIED"
            Case VerifoneSdk.AuthorizationResult.VOIDED
                Return "VOIDED"
            Case VerifoneSdk.AuthorizationResult.VOID_DECLINED
                Return "VOID DECLINED"
            Case VerifoneSdk.AuthorizationResult.REFUNDED
                Return "REFUNDED"
            Case VerifoneSdk.AuthorizationResult.REFUND_DECLINED
                Return "REFUND DECLINED"
            Case VerifoneSdk.AuthorizationResult.IN_PROGRESS
                Return "IN PROGRESS"
            Case VerifoneSdk.AuthorizationResult.MERCHANT_ACTION_REQUIRED
                Return "MERCHANT ACTION REQUIRED"
            Case VerifoneSdk.AuthorizationResult.DEVICE_CANCELLED
                Return "DEVICE CANCELLED"
            Case VerifoneSdk.AuthorizationResult.HOST_RESPONSE_TIMEOUT
                Return "HOST RESPONSE TIMEOUT"
            Case VerifoneSdk.AuthorizationResult.REVERSED
                Return "REVERSED"
            Case Else
                Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Returns True when the line contains any non-empty entry anywhere in it, not only at its
    ''' start. Empty entries are skipped because Contains("") would match every line. An empty or
    ''' Nothing line always returns False.
    ''' </summary>
    Private Function StartsWithHeader(arrHeaders As ArrayList, szLine As String) As Boolean
        If String.IsNullOrEmpty(szLine) = False Then
            For Each szHeader As String In arrHeaders
                If String.IsNullOrEmpty(szHeader) = False AndAlso szLine.Contains(szHeader) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Every result variable starts at its failure value and is filled in only on success. The
    ''' steps run in this order: print receipts, classify the result, extract the amounts, build the
    ''' JSON, send it, then copy the POS reply back into the session args.
    ''' </summary>
    Private Sub Instance_OnTransactionResult(sender As Object, eventMsg As PsdkInstance.PaymentSession)
        Dim objInstance As PsdkInstance = CType(sender, PsdkInstance)
        'Failure Response
        Dim blnSuccess As Boolean = False
        Dim lAmount As Long = 0
        Dim lCashBackamount As Long = 0
        Dim lGratuity As Long = 0
        Dim szResponseMessage As String = ""
        Dim szTransactionRefNo As String = ""
        Dim szPanFirst6Digits As String = ""
        Dim iPanLength As Integer = 0
        Dim szPanLast4Digits As String = ""
        Dim szAuthorisationCode As String = ""
        Dim szToken As String = ""
        Dim szCardType As String = ""
        Dim szCurrencyCode As String = ""

        If eventMsg IsNot Nothing Then
            If eventMsg.PayMentResult IsNot Nothing Then

                'Print
                If m_eftPrinting = eEFTPrinting.ePDQ Then
                    If eventMsg.PayMentResult.Receipts IsNot Nothing Then
                        ' Each receipt type is sent as its own print message, identified by the
                        ' receipt type's integer value.
                        For Each key As VerifoneSdk.ReceiptType In eventMsg.PayMentResult.Receipts.Keys
                            Dim objReceipt As VerifoneSdk.Receipt = eventMsg.PayMentResult.Receipts(key)
                            If objReceipt Is Nothing = False Then

                                Dim arrReceiptBody As New ArrayList

                                Dim arrMerchantInfo As New ArrayList


                                ' Only BusinessInfo lines ending in "<br>" count as header lines,
                                ' with the br and bold tags stripped; for example
                                ' "<b>Shop</b><br>" becomes "Shop". Lines without that ending are
                                ' neither printed as headers nor used to filter the body.
                                Dim arrMerchantLines As String() = objReceipt.BusinessInfo.Split(vbLf)
                                Dim arrAllLines As String() = objReceipt.AsPlainText.Split(vbLf)

                                For Each szLine As String In arrMerchantLines
                                    If szLine.EndsWith("<br>") Then
                                        szLine = szLine.Replace("<br>", "")
                                        szLine = szLine.Replace("<b>", "")
                                        szLine = szLine.Replace("</b>", "")
                                        arrMerchantInfo.Add(szLine)
                                    End If
                                Next

                                ' The plain-text lines become the body, except any line containing
                                ' header text, so the header is not printed twice. A body line
                                ' that merely includes a header's words is dropped too.
                                For Each szLine As String In arrAllLines
                                    If StartsWithHeader(arrMerchantInfo, szLine) = False Then
                                        arrReceiptBody.Add(szLine)
                                    End If
                                Next

                                ' The print layout puts all headers first, bold and centred,
                                ' followed by the body lines, left-justified and not bold.
                                Dim arrLines As New List(Of ReceiptDataRec)
                                For Each szHeader As String In arrMerchantInfo
                                    Dim objLine As New ReceiptDataRec
                                    objLine.m_bBold = True
                                    objLine.m_eJustification = ReceiptDataRec.eJustify.eCentre
                                    objLine.m_eLineType = ReceiptDataRec.eLineType.eText
                                    objLine.m_szText = szHeader
                                    arrLines.Add(objLine)
                                Next

                                For Each szLine As String In arrReceiptBody
                                    Dim objLine As New ReceiptDataRec
                                    objLine.m_bBold = False
                                    objLine.m_eJustification = ReceiptDataRec.eJustify.eLeft
                                    objLine.m_eLineType = ReceiptDataRec.eLineType.eText
                                    objLine.m_szText = szLine
                                    arrLines.Add(objLine)
                                Next

                                SendPrintDataMessage(arrLines, CStr(CInt(objReceipt.ReceiptType.Value)), objInstance.TerminalIp, objInstance.EftNo, True)
                            End If
                        Next
                    End If
                End If

                ' Only AUTHORIZED, AUTHORIZED_EXTERNALLY and REFUNDED count as success; any other
                ' result leaves success False and sets its text as the response message.
                Select Case eventMsg.PayMentResult.AuthResult.Value
                    Case VerifoneSdk.AuthorizationResult.AUTHORIZED
                        blnSuccess = True
                    Case VerifoneSdk.AuthorizationResult.AUTHORIZED_EXTERNALLY
                        blnSuccess = True
                    Case VerifoneSdk.AuthorizationResult.REFUNDED
                        blnSuccess = True
                    Case Else
                        szResponseMessage = AuthResultString(eventMsg.PayMentResult.AuthResult.Value)
                End Select

                If blnSuccess = True Then
                    ' Amounts are sent in minor units. CLng rounds to the nearest whole number
                    ' rather than truncating, so a 12.35 that becomes 1234.9999 after the Double
                    ' multiply still gives 1235.
                    lAmount = CLng(GetDecimalValue(eventMsg.PayMentResult.Amounts.Total) * 100)
                    lCashBackamount = CLng(GetDecimalValue(eventMsg.PayMentResult.Amounts.Cashback) * 100)
                    lGratuity = CLng(GetDecimalValue(eventMsg.PayMentResult.Amounts.Gratuity) * 100)
                    szTransactionRefNo = eventMsg.PayMentResult.RetrievalReferenceNumber
                    szAuthorisationCode = eventMsg.PayMentResult.AuthCode
                    szCurrencyCode = eventMsg.PayMentResult.Currency

                    ' The token defaults to AppSpecificData in base64. For an INCREMENT_PREAUTH
                    ' with a non-empty token, the token passed in is returned instead.
                    szToken = Utilities.ToBase64String(eventMsg.PayMentResult.AppSpecificData)
                    If eventMsg.PaySessionArgs IsNot Nothing AndAlso eventMsg.PaySessionArgs.TransType = VerifoneSdk.TransactionType.INCREMENT_PREAUTH AndAlso eventMsg.PaySessionArgs.Token.Length > 0 Then
                        szToken = eventMsg.PaySessionArgs.Token
                    End If

                    ' Card fields stay empty when the result carries no card information.
                    If eventMsg.PayMentResult.CardInformation Is Nothing = False Then
                        szPanFirst6Digits = eventMsg.PayMentResult.CardInformation.CardPan
                        szPanLast4Digits = eventMsg.PayMentResult.CardInformation.PanLast4
                        szCardType = eventMsg.PayMentResult.CardInformation.PaymentSchemeName
                    End If
                End If
            Else
                ' A session with no payment result fails with the session's own error text. If
                ' eventMsg itself is Nothing, the JSON goes out with every default: failure and an
                ' empty message.
                blnSuccess = False
                szResponseMessage = eventMsg.ErrorMessage
            End If
        End If

        ' The JSON is assembled by hand. In every call here, AddJSONField's third argument is True
        ' for text values and False for numbers and booleans, and its fourth is False only for the
        ' last field before the closing brace.
        Dim szOutGoing As String = String.Empty
        szOutGoing &= "{"
        szOutGoing &= Utilities.AddJSONField("Message", CStr(CInt(eInstructionType.TransactionResult)), False, True)
        szOutGoing &= Utilities.AddJSONField("ResponseMessage1", szResponseMessage, True, True)
        ' CStr of a Boolean gives "True" or "False".
        szOutGoing &= Utilities.AddJSONField("returnValue", CStr(blnSuccess), False, True)
        ' Session-arg and merchant fields are included only when those objects exist, so the POS
        ' must tolerate their absence.
        If eventMsg IsNot Nothing AndAlso eventMsg.PaySessionArgs IsNot Nothing Then
            szOutGoing &= Utilities.AddJSONField("TrackType", CStr(eventMsg.PaySessionArgs.TrackType), True, True)
            szOutGoing &= Utilities.AddJSONField("TrackOffset", CStr(eventMsg.PaySessionArgs.TrackOFfset), True, True)
            szOutGoing &= Utilities.AddJSONField("TransPos", CStr(eventMsg.PaySessionArgs.TransPos), True, True)
            szOutGoing &= Utilities.AddJSONField("TrackType", CStr(eventMsg.PaySessionArgs.TrackType), False, True)
            szOutGoing &= Utilities.AddJSONField("TrackOffset", CStr(eventMsg.PaySessionArgs.TrackOFfset), False, True)
            szOutGoing &= Utilities.AddJSONField("TransPos", CStr(eventMsg.PaySessionArgs.TransPos), False, True)
            szOutGoing &= Utilities.AddJSONField("IsCash", CStr(eventMsg.PaySessionArgs.IsCash), False, True)
        End If
        If eventMsg IsNot Nothing AndAlso eventMsg.PayMentResult IsNot Nothing Then
            szOutGoing &= Utilities.AddJSONField("MerchantId", eventMsg.PayMentResult.MerchantId, True, True)
            szOutGoing &= Utilities.AddJSONField("TerminalId", eventMsg.PayMentResult.TerminalId, True, True)
        End If
        szOutGoing &= Utilities.AddJSONField("PanFirst6Digits", szPanFirst6Digits, True, True)
        szOutGoing &= Utilities.AddJSONField("PanLength", CStr(iPanLength), False, True)
        szOutGoing &= Utilities.AddJSONField("PanLast4Digits", szPanLast4Digits, True, True)
        szOutGoing &= Utilities.AddJSONField("AuthorisationCode", szAuthorisationCode, True, True)
        szOutGoing &= Utilities.AddJSONField("Token", szToken, True, True)
        szOutGoing &= Utilities.AddJSONField("TransactionRefNo", szTransactionRefNo, True, True)
        szOutGoing &= Utilities.AddJSONField("SchemeName", szCardType, True, True)
        szOutGoing &= Utilities.AddJSONField("CurrencyCode", szCurrencyCode, True, True)
        ' TerminalIp and EftNo come from sender, which must be a PsdkInstance; the CType at the
        ' top fails otherwise.
        szOutGoing &= Utilities.AddJSONField("TerminalIp", objInstance.TerminalIp, True, True)
        szOutGoing &= Utilities.AddJSONField("EftNo", CStr(objInstance.EftNo), False, True)
        ' All three amounts are 0 unless the result was a success.
        szOutGoing &= Utilities.AddJSONField("TransactionAmount", CStr(lAmount), False, True)
        szOutGoing &= Utilities.AddJSONField("CashbackAmount", CStr(lCashBackamount), False, True)
        szOutGoing &= Utilities.AddJSONField("GratuityAmount", CStr(lGratuity), False, False)
        szOutGoing &= "}"

        'Send Response to POS
        Dim objResponse As TCPClientEx.cGetPacketResult = SendMessage(szOutGoing)
        ' The POS reply is fed back into the session: TransactionComplete is set, and ReceiptText
        ' is decoded from base64. If the send fails, or there is no client or no session
        ' arguments to keep them, both are left unchanged.
        If objResponse IsNot Nothing AndAlso objResponse.m_bError = False AndAlso eventMsg IsNot Nothing AndAlso eventMsg.PaySessionArgs IsNot Nothing Then
            Dim objResponseData As New SimpleJSONRead(objResponse.Data)
            eventMsg.PaySessionArgs.TransactionComplete = objResponseData.GetBool("TransactionComplete")
            eventMsg.PaySessionArgs.ReceiptText = Utilities.FromBase64String(objResponseData.Item("ReceiptText"))
        End If
    End Sub

    ''' <summary>
    ''' Converts a scaled integer to a Double as Value divided by ten to the power Scale. The
    ''' divisor is built as the text "1" followed by Scale zeros and then parsed. For example, Value
    ''' 1999 with Scale 2 gives "100" and 19.99. A Scale of 0 or less, or a divisor that parses to 0
    ''' or less, returns Value unscaled, and Nothing returns 0.
    ''' </summary>
    Private Function GetDecimalValue(ByVal obj As VerifoneSdk.Decimal) As Double
        Dim dblReturn As Double = 0
        If obj IsNot Nothing Then
            Dim lVal As Long = obj.Value
            Dim szDivider As String = ""
            Dim iDivider As Integer
            If obj.Scale > 0 Then
                szDivider = szDivider.PadLeft(obj.Scale, "0"c)
                szDivider = "1" & szDivider
                iDivider = Utilities.StringToInt(szDivider)
            End If
            If iDivider > 0 Then
                dblReturn = lVal / iDivider
            Else
                dblReturn = lVal
            End If
        End If
        Return dblReturn
    End Function

    ''' <summary>
    ''' Every request first refreshes the shared fields and reconnects the outgoing client, then
    ''' branches on the lower-cased messagetype; an unrecognised type gets no reply here.
    ''' SendClientResponse answers on the request connection, while SendMessage pushes data over the
    ''' outgoing client.
    ''' </summary>
    Public Overrides Sub ProcessPosRequest(ByRef e As TcpServerEx.TCPServerEventArgs, objServer As TcpServerEx)
        Dim objParams As New SimpleJSONRead(e.Message)
        Dim szOutGoing As String = String.Empty
        Dim iEftNo As Integer = objParams.GetInteger("eftno")
        Dim szMessageType As String = objParams.Item("messagetype")
        Dim szTerminalIP As String = objParams.Item("TerminalIP")
        Dim szClientID As String = objParams.Item("ClientID")
        Dim szMerchantId As String = objParams.Item("MerchantId")
        Dim szPassword As String = objParams.Item("Password")
        ' MainMode chooses the chip-and-PIN mode, which later decides the transaction type in
        ' starttransaction.
        Dim ChipPinMode As enumChipPinMode = CType(objParams.GetInteger("MainMode"), enumChipPinMode)
        Dim blnPromptForGratuityOnPED As Boolean = objParams.GetBool("PromptForGratuityOnPED")
        Dim iCashMediaNo As Integer = objParams.GetInteger("CashMediaNo")
        m_iListenPort = objParams.GetInteger("ListenPortNo")
        m_eftPrinting = CType(objParams.GetInteger("EFTPrinting"), eEFTPrinting)
        m_eDeviceMode = CType(objParams.GetInteger("EftMode"), PsdkInstance.DeviceModes)
        ' May be Nothing when no instance matches, and each branch below checks for that.
        Dim objVerifoneDevice As PsdkInstance = m_objForm.GetPsdkInstance(szTerminalIP, PsdkInstance.CommsMode.Tcpip, iEftNo)
        m_objTCPServerEventArgs = e
        Connect(e, m_iListenPort)

        Select Case szMessageType.ToLower
            Case "endofday"
                If objVerifoneDevice IsNot Nothing Then
                    ' Initialises without a gratuity prompt. The POS is told "done" whether or not
                    ' the init or the end of day succeeded.
                    If objVerifoneDevice.InitInstance(m_eDeviceMode, szClientID, szPassword, szMerchantId, False, iCashMediaNo).m_bIsError = False Then
                        objVerifoneDevice.EndOfDay()
                    End If
                End If
                szOutGoing &= "{"
                szOutGoing &= Utilities.AddJSONField("result", "done", True, False)
                szOutGoing &= "}"
                SendClientResponse(e, szOutGoing)
            Case "status"
                If objVerifoneDevice IsNot Nothing Then
                    szOutGoing &= "{"
                    ' ClientConnected reflects the outgoing client after the Connect call above.
                    szOutGoing &= Utilities.AddJSONField("connected", CStr(ClientConnected), True, False)
                    szOutGoing &= "}"
                    SendClientResponse(e, szOutGoing)
                Else
                    szOutGoing &= "{"
                    szOutGoing &= Utilities.AddJSONField("connected", CStr(False), True, False)
                    szOutGoing &= "}"
                    SendClientResponse(e, szOutGoing)
                End If
            Case "canceltransaction"
                Dim blnResult As Boolean = False
                If objVerifoneDevice IsNot Nothing Then
                    ' Reports False when no device was found.
                    blnResult = objVerifoneDevice.CancelTransaction()
                End If
                szOutGoing &= "{"
                szOutGoing &= Utilities.AddJSONField("result", CStr(blnResult), False, False)
                szOutGoing &= "}"
                SendClientResponse(e, szOutGoing)
            Case "starttask"
                ' The same ProcessStarted JSON is sent both as the reply and over the outgoing
                ' client. The request connection is then dropped and the client closed.
                szOutGoing = String.Empty
                szOutGoing &= "{"
                szOutGoing &= Utilities.AddJSONField("status", "ProcessStarted", True, False)
                szOutGoing &= "}"
                SendClientResponse(e, szOutGoing)
                SendMessage(szOutGoing)
                e.ReplyData = String.Empty
                e.Disconnect = True
                CloseClient()
            Case "startpayattable"
                Dim blnResult As Boolean = False
                Dim szReason As String = ""
                If objVerifoneDevice IsNot Nothing Then
                    ' A device already initialised in a different mode is torn down and the client
                    ' reconnected; the PATRunning check below then decides whether to initialise
                    ' it again.
                    If objVerifoneDevice.DeviceMode <> PsdkInstance.DeviceModes.NotSet AndAlso objVerifoneDevice.DeviceMode <> m_eDeviceMode Then
                        objVerifoneDevice.CloseInstance()
                        CloseClient()
                        RemoveHandlers(objVerifoneDevice)
                        Connect(e, m_iListenPort)
                    End If
                    ' A device that is already running is reported as running, with no new
                    ' initialisation and no extra handlers attached.
                    If objVerifoneDevice.PATRunning = False Then
                        Dim objInitres As PsdkInstance.InitResult = objVerifoneDevice.InitInstance(m_eDeviceMode, szClientID, szPassword, szMerchantId, blnPromptForGratuityOnPED, iCashMediaNo)
                        If objInitres.m_bIsError = False Then
                            AddHandlers(objVerifoneDevice)
                            blnResult = True
                        Else
                            blnResult = False
                            szReason = objInitres.m_szError
                        End If
                    Else
                        blnResult = True
                    End If
                Else
                    szReason = "Instance Not Found"
                End If
                szOutGoing = String.Empty
                szOutGoing &= "{"
                ' status carries the failure reason and is empty on success.
                szOutGoing &= Utilities.AddJSONField("isRunning", CStr(blnResult), False, True)
                szOutGoing &= Utilities.AddJSONField("status", szReason, True, False)
                szOutGoing &= "}"
                SendClientResponse(e, szOutGoing)
            Case "starttransaction"
                Dim eTransType As eSagePayTransType
                ' The transaction type defaults to PAYMENT and may be changed below according to
                ' the chip-and-PIN mode.
                Dim objPaySessionArgs As New PsdkInstance.PaymentSessionArgs(VerifoneSdk.TransactionType.PAYMENT)
                objPaySessionArgs.PreAuthVal = CDec(objParams.GetDouble("PreAuthVal"))
                objPaySessionArgs.TotalValue = CDec(objParams.GetDouble("TransactionAmount"))
                objPaySessionArgs.Gratuity = CDec(objParams.GetDouble("Gratuity"))
                objPaySessionArgs.Cnp = objParams.GetBool("CustomerNotPresent")
                objPaySessionArgs.InvId = objParams.Item("ReferenceText")
                objPaySessionArgs.Token = objParams.Item("Token")
                objPaySessionArgs.CurrencyCode = objParams.Item("CurrencyCode")
                objPaySessionArgs.ExpireDate = objParams.Item("ExpireDate")
                objPaySessionArgs.TrackOFfset = objParams.GetLong("TrackOFfset")
                objPaySessionArgs.TrackType = objParams.GetInteger("TrackType")
                objPaySessionArgs.TransPos = objParams.GetInteger("TransPos")
                objPaySessionArgs.PromptForGratuityOnPED = objParams.GetBool("PromptForGratuityOnPED")
                objPaySessionArgs.DeviceMode = m_eDeviceMode
                objPaySessionArgs.CashMediaNo = objParams.GetInteger("CashMediaNo")
                eTransType = CType(objParams.GetInteger("transactionType"), eSagePayTransType)
                szOutGoing = String.Empty
                szOutGoing &= "{"
                szOutGoing &= Utilities.AddJSONField("status", "ProcessStarted", True, False)
                szOutGoing &= "}"
                ' The POS is told ProcessStarted before any checks run. Later failures reach it
                ' through RespondError on the outgoing client, which also drops the request
                ' connection.
                SendClientResponse(e, szOutGoing)
                If objVerifoneDevice IsNot Nothing Then
                    ' Refuses the transaction while the device is initialised in a different mode.
                    If objVerifoneDevice.DeviceMode <> PsdkInstance.DeviceModes.NotSet AndAlso objVerifoneDevice.DeviceMode <> m_eDeviceMode Then
                        RespondError("This Is Running PAT Mode", e, objVerifoneDevice)
                        Exit Sub
                    End If
                Else
                    RespondError("Instance Not Found", e, objVerifoneDevice)
                    Exit Sub
                End If
                ' In eTransaction mode a token payment may not exceed the pre-auth value. For
                ' example, PreAuthVal 50 with TotalValue 60 and a token fails with "Exceeds Pre
                ' Auth Value".
                If ChipPinMode = enumChipPinMode.eTransaction AndAlso objPaySessionArgs.Token.Length > 0 AndAlso objPaySessionArgs.TotalValue > objPaySessionArgs.PreAuthVal Then
                    RespondError("Exceeds Pre Auth Value", e, objVerifoneDevice)
                    Exit Sub
                End If
                ' Handlers are attached before InitInstance. If init fails, RespondError detaches
                ' them again.
                AddHandlers(objVerifoneDevice)
                Dim objInitres As PsdkInstance.InitResult = objVerifoneDevice.InitInstance(m_eDeviceMode, szClientID, szPassword, szMerchantId, objPaySessionArgs.PromptForGratuityOnPED, objPaySessionArgs.CashMediaNo)
                If objInitres.m_bIsError = False Then
                    SendMessage(eInstructionType.DisplayMessage, "Status", False, "Connected", "", "", "", True, "", objVerifoneDevice.TerminalIp, objVerifoneDevice.EftNo, 300)
                    If ChipPinMode = enumChipPinMode.eGetTokenWithValue Then
                        objPaySessionArgs.TransType = VerifoneSdk.TransactionType.PREAUTH
                    End If
                    ' eGetTokenWithValue gives PREAUTH. eTransaction with a token gives
                    ' PAYMENT_TOKEN and without one stays PAYMENT. eIncrementPreAuth requires a
                    ' token and otherwise fails with "No Token". Any other mode stays PAYMENT.
                    Select Case ChipPinMode
                        Case enumChipPinMode.eGetTokenWithValue
                            objPaySessionArgs.TransType = VerifoneSdk.TransactionType.PREAUTH
                        Case enumChipPinMode.eTransaction
                            If objPaySessionArgs.Token.Length > 0 Then
                                objPaySessionArgs.TransType = VerifoneSdk.TransactionType.PAYMENT_TOKEN
                            End If
                        Case enumChipPinMode.eIncrementPreAuth
                            If objPaySessionArgs.Token.Length > 0 Then
                                objPaySessionArgs.TransType = VerifoneSdk.TransactionType.INCREMENT_PREAUTH
                            Else
                                RespondError("No Token", e, objVerifoneDevice)
                                Exit Sub
                            End If
                    End Select
                    ' The refund flag comes from transactionType and is set separately from
                    ' TransType.
                    If eTransType = eSagePayTransType.INT_TT_REFUND Then
                        objPaySessionArgs.IsRefund = True
                    End If
                    ' Only PayAtCounter logs in and starts the payment here; in other modes
                    ' nothing more happens after init. The outcome reaches the POS later through
                    ' Instance_OnTransactionResult, not from this method.
                    If m_eDeviceMode = PsdkInstance.DeviceModes.PayAtCounter Then
                        Dim objLoginEvent As Object = objVerifoneDevice.Login(szClientID, szPassword, szMerchantId)
                        If objLoginEvent IsNot Nothing Then
                            Dim objPayMentRes As PsdkInstance.Result = objVerifoneDevice.MakePayment(objPaySessionArgs)
                            If objPayMentRes.m_bError = True Then
                                RespondError(objPayMentRes.m_szError, e, objVerifoneDevice)
                                Exit Sub
                            End If
                        Else
                            RespondError("Failed To Login", e, objVerifoneDevice)
                            Exit Sub
                        End If
                    End If
                Else
                    RespondError(objInitres.m_szError, e, objVerifoneDevice)
                    Exit Sub
                End If
            Case "disconnect"
                CloseClient()
                szOutGoing &= "{"
                szOutGoing &= Utilities.AddJSONField("connected", CStr(ClientConnected), True, False)
                szOutGoing &= "}"
                SendClientResponse(e, szOutGoing)
                e.Disconnect = True
            Case "endpayattable"
                ' The instance and client are closed before the reply is built, so connected
                ' reports the state after closing; handlers are detached last.
                If objVerifoneDevice IsNot Nothing Then objVerifoneDevice.CloseInstance()
                CloseClient()
                szOutGoing &= "{"
                szOutGoing &= Utilities.AddJSONField("connected", CStr(ClientConnected), True, False)
                szOutGoing &= "}"
                SendClientResponse(e, szOutGoing)
                e.Disconnect = True
                If objVerifoneDevice IsNot Nothing Then RemoveHandlers(objVerifoneDevice)
        End Select
    End Sub

    ''' <summary>
    ''' AddHandler does not check for an existing subscription, so each call adds another full set
    ''' of handlers, and each RemoveHandlers call removes one set.
    ''' </summary>
    Private Sub AddHandlers(objInstance As PsdkInstance)
        AddHandler objInstance.OnTransactionResult, AddressOf Instance_OnTransactionResult
        AddHandler objInstance.OnStatusMessage, AddressOf Instance_OnStatusMessage
        AddHandler objInstance.OnTransactionSent, AddressOf Instance_OnTransactionSent
        AddHandler objInstance.OnSessionEnded, AddressOf Instance_OnSessionEnded
        AddHandler objInstance.OnTransactionStart, AddressOf Instance_OnTransactionStart
        AddHandler objInstance.OnPayAtTableEvent, AddressOf Instance_OnPayAtTableEvent
        AddHandler objInstance.OnPatSessionEnd, AddressOf Instance_OnPatSessionEnd
    End Sub

    ''' <summary>
    ''' Reports a failure in the same TransactionResult shape as a real result, with returnValue
    ''' false. It is pushed over the outgoing client rather than sent as a reply. It then drops the
    ''' request connection, closes the client and, when an instance exists, closes it and detaches
    ''' the handlers.
    ''' </summary>
    Private Sub RespondError(ResponseMessage1 As String, ByRef e As TcpServerEx.TCPServerEventArgs, ByRef objInstance As PsdkInstance)
        Dim szOutGoing As String = String.Empty
        szOutGoing &= "{"
        szOutGoing &= Utilities.AddJSONField("Message", CStr(CInt(eInstructionType.TransactionResult)), False, True)
        szOutGoing &= Utilities.AddJSONField("ResponseMessage1", ResponseMessage1, True, True)
        If objInstance IsNot Nothing Then
            szOutGoing &= Utilities.AddJSONField("TerminalIp", objInstance.TerminalIp, True, True)
            szOutGoing &= Utilities.AddJSONField("EftNo", CStr(objInstance.EftNo), False, True)
        End If
        ' This is the last field, so it is written without a trailing separator.
        szOutGoing &= Utilities.AddJSONField("returnValue", "false", False, False)
        szOutGoing &= "}"
        SendMessage(szOutGoing)
        e.ReplyData = String.Empty
        e.Disconnect = True
        CloseClient()
        If objInstance IsNot Nothing Then
            objInstance.CloseInstance()
            RemoveHandlers(objInstance)
        End If
    End Sub

End Class
End Namespace
