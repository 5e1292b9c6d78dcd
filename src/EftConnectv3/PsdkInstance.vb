' Drives one card terminal through a payment SDK, either on demand from the host (pay at counter)
' or through a background pay-at-table loop that walks clerk PIN, table choice, amounts, gratuity
' and payment on the terminal itself. SDK callbacks reach listener1__Notification, which releases
' any blocking call waiting for that reply type and queues the event for EventQueue's worker
' thread, where m_objEventQueue_OnNewEvent dispatches it to the Handle methods. Blocking calls
' follow one pattern: reset the matching waiter for an expected event type, send the request, then
' wait with a timeout and return Nothing on refusal or timeout. A card payment runs
' StartPaymentSession, CreateBasket and CreatePayment in that order, and its outcome returns as
' PaymentCompleted events that raise OnTransactionResult and then, through a queued EndTheSession
' marker, OnSessionEnded. InitInstance must run before use, and CloseInstance stops the loop and
' releases the SDK.
Imports System.Threading
Imports Integral.Library.PaymentsdkClient
Imports VerifoneSdk

Namespace EFTConnectV3.EftConnectv3
''' <summary>
''' Each instance owns one SDK object, one listener and one event queue for the terminal at
''' TerminalIp, identified to the SDK by EftNo. Its state is touched by the caller's thread, the
''' thread the listener raises Notification on, the queue worker and, in pay-at-table mode, the loop
''' thread.
''' </summary>
Public Class PsdkInstance

    ''' <summary>
    ''' Declared WithEvents so listener1__Notification receives every SDK callback; created once in
    ''' Initialize and disposed only by CloseInstance.
    ''' </summary>
    Private WithEvents listener1_ As Listener
    ''' <summary>
    ''' Created lazily in Initialize and reused across TearDown and reconnects; set to Nothing only
    ''' by CloseInstance. Most methods call into it without a null check, so Initialize must have
    ''' run first.
    ''' </summary>
    Private payment_sdk_ As VerifoneSdk.PaymentSdk

    ''' <summary>
    ''' These values double as OptionsRec.ItemNo in the gratuity list. The four percentage entries
    ''' map to 5, 10, 12.5 and 15 percent of the outstanding balance, ManualEntry leads to a typed
    ''' amount, and None sets the gratuity to zero.
    ''' </summary>
    Public Enum GratuityOptions
        None = 0
        Five_Perc
        Ten_Perc
        Twelve_HalfPerc
        FiveTeen_Perc
        ManualEntry
    End Enum
    ''' <summary>
    ''' Choices on the pay prompt: PayInFull pays the whole outstanding balance, PartPay asks for an
    ''' amount, and Cancel returns to the clerk stage, which releases the held table.
    ''' </summary>
    Public Enum PayInFullOption
        None = 0
        PayInFull
        PartPay
        Cancel
    End Enum
    ''' <summary>
    ''' Choices on the payment type list; None is that list's Cancel entry and sends the loop back
    ''' to re-read the table. Outside that list a track left at None takes the card path, because
    ''' only Cash is tested when processing.
    ''' </summary>
    Public Enum PaymentTypeOptions
        None = 0
        Card
        Cash
    End Enum
    ''' <summary>
    ''' Stages of the pay-at-table loop. Flow follows explicit assignments, not numeric order: clerk
    ''' PIN, table list, confirm table, read table, pay prompt, optional amount, gratuity, payment
    ''' type, bill confirmation, process, wait, continue and receipt.
    ''' </summary>
    Public Enum PayAtTableStages
        None = 0
        RequestClerkId
        RequestTableList
        ConfirmTable
        GetTable
        TransactionPayPrompt
        EnterPaymentAmount
        PromptForGratuity
        EnterGratuityValue
        ConfimBillAmount
        SelectPaymentType
        ProcessTransaction
        WaitingForPayment
        ContinueTransaction
        ReleaseTable
        PrintReceipt
    End Enum

    ''' <summary>
    ''' Raised on the queue worker for each PaymentCompleted event and on the loop thread when a
    ''' cash payment is confirmed; subscribers receive the live session object, not a copy made
    ''' here.
    ''' </summary>
    Public Event OnTransactionResult(ByVal sender As Object, ByVal eventMsg As PaymentSession)

    ''' <summary>
    ''' Raised after each PaymentCompleted event has been handled, because the listener queues an
    ''' EndTheSession marker directly behind it.
    ''' </summary>
    Public Event OnSessionEnded(sender As Object, e As SessionEventArgs)

    Public Event OnStatusMessage(sender As Object, e As StatusEventArgs)
    ''' <summary>
    ''' Raised synchronously on the loop thread; subscribers must fill m_szResponseData and
    ''' m_bIsError before returning, since the loop reads them immediately afterwards.
    ''' </summary>
    Public Event OnPayAtTableEvent(sender As Object, e As PatEventArgs)

    ''' <summary>
    ''' Raised only when a SESSION_STARTED event arrives within StartPaymentSession's 10 second
    ''' wait.
    ''' </summary>
    Public Event OnTransactionSent(sender As Object)
    ''' <summary>
    ''' Raised instead of OnStatusMessage for the CardPresented and Starting notifications.
    ''' </summary>
    Public Event OnTransactionStart(sender As Object, e As StatusEventArgs)
    ''' <summary>
    ''' Raised once, when the pay-at-table loop leaves its While after Running turns False.
    ''' </summary>
    Public Event OnPatSessionEnd(sender As Object)

    ''' <summary>
    ''' NotSet is restored by CloseInstance. PayAtTable makes InitInstance start the background
    ''' loop; PayAtCounter makes it connect synchronously.
    ''' </summary>
    Public Enum DeviceModes
        NotSet = 0
        PayAtCounter
        PayAtTable
    End Enum

    ''' <summary>
    ''' Selects the connection type string handed to the SDK, "tcpip" or "usb".
    ''' </summary>
    Public Enum CommsMode
        Tcpip
        Usb
    End Enum

    ''' <summary>
    ''' Current loop stage. Written by the loop thread, by PresentCustomerContent, and by the queue
    ''' worker when EndTheSession arrives, which is the only way WaitingForPayment ends.
    ''' </summary>
    Private PatStage As PayAtTableStages = PayAtTableStages.RequestClerkId

    Private m_szIpAddress As String = String.Empty
    Private m_eDevice_Mode As DeviceModes
    ''' <summary>
    ''' Set by EndOfDay in pay-at-table mode instead of reconciling at once.
    ''' </summary>
    Private m_bNeedReconsile As Boolean
    Dim m_eCommsMode As CommsMode
    Private m_iInstanceId As Integer
    Dim m_szuserId As String = ""
    Dim m_szPassword As String = ""
    Private m_szMerchantId As String = ""
    ''' <summary>
    ''' When True the loop offers the gratuity list on the terminal; when False it goes straight to
    ''' payment type and leaves GratuityValue as it is.
    ''' </summary>
    Private m_bPromptForGratuityOnPED As Boolean = False
    ''' <summary>
    ''' A value above zero adds the Card/Cash choice to the loop; at zero or below only card
    ''' payments are offered.
    ''' </summary>
    Private m_iCashMediaNo As Integer
    ''' <summary>
    ''' Clerk id returned by the host for the entered PIN, or 0 when the PIN check was skipped; sent
    ''' as query data when the table list is requested.
    ''' </summary>
    Private Property CurrentClerkId As Long = 0
    Private Property CurrentTableNo As Long = 0
    ''' <summary>
    ''' Cleared by HandleTransactionEvent on a successful LOGIN_COMPLETED and set again by logout,
    ''' TearDown and CloseInstance. The loop keeps calling Login while it stays True.
    ''' </summary>
    Private Property NeedLogon As Boolean = True
    ''' <summary>
    ''' Set True by HandleStatusEvent on STATUS_INITIALIZED with a non-negative code; cleared by
    ''' TearDown, CloseInstance and the No_Active_Request notification. The loop calls Initialize
    ''' while it is False.
    ''' </summary>
    Private Property Connected As Boolean = False


    ''' <summary>
    ''' Marks the instance disconnected and logged out before tearing the SDK down, so the loop's
    ''' next pass initializes and logs in again. The SDK object and listener are kept, and
    ''' Initialize reuses them.
    ''' </summary>
    Public Sub TearDown()
        Connected = False
        NeedLogon = True
        If payment_sdk_ IsNot Nothing Then
            payment_sdk_.TearDown()
        End If
    End Sub
    ''' <summary>
    ''' Presents the descriptions of arrData on the terminal in list order and maps the chosen index
    ''' back to its record. Returns Nothing on timeout, on a non-zero status, or unless exactly one
    ''' entry is selected; every caller treats Nothing as a cancel.
    ''' </summary>
    Private Function ShowOptionsList(szTitle As String, arrData As List(Of OptionsRec), iTimeOut As Integer) As OptionsRec
        Dim results As OptionsRec = Nothing
        Dim arrDescriptions() As String = Nothing
        ' Builds a parallel array so entry i on the terminal is arrData(i); the array grows by one
        ' slot per record.
        For Each optRec As OptionsRec In arrData
            If arrDescriptions Is Nothing Then
                ReDim arrDescriptions(0)
                arrDescriptions(0) = optRec.ItemDesc
            Else
                ReDim Preserve arrDescriptions(UBound(arrDescriptions) + 1)
                arrDescriptions(UBound(arrDescriptions)) = optRec.ItemDesc
            End If
        Next
        Dim userInput As UserInputEvent = PresentUserOptions(szTitle, arrDescriptions, iTimeOut)
        If userInput IsNot Nothing Then
            ' Any non-zero status counts as a cancel, giving Nothing.
            If userInput.Status = 0 Then
                If userInput.Values.SelectedIndices IsNot Nothing Then
                    If userInput.Values.SelectedIndices.Count = 1 Then
                        Dim selectedIndice As Integer = userInput.Values.SelectedIndices(0)
                        results = arrData(selectedIndice)
                    End If
                End If
            Else
                results = Nothing
            End If
        End If
        Return results
    End Function
    ''' <summary>
    ''' Runs on its own background thread in pay-at-table mode. Each pass of the While reconnects or
    ''' logs in when needed and then executes one stage; most stages block on terminal input for up
    ''' to 100 seconds, so a single pass can last that long. PatStage carries the next step from one
    ''' pass to the next.
    ''' </summary>
    Private Sub CheckConnectionProc()
        ' The table currently held. It carries amounts and choices across stages and is cleared
        ' only when the table is released. Each run starts again from the clerk PIN, whatever
        ' stage an earlier run was closed in.
        Dim objTrack As TrackData = Nothing
        PatStage = PayAtTableStages.RequestClerkId
        While Running
            If Connected = False Then
                ' Initialize blocks while the SDK starts; on failure Connected stays False and the
                ' next pass tries again.
                Initialize()
            End If
            If Connected = True Then
                If NeedLogon Then
                    ' Login's result is not used. The stage step runs only once the queued
                    ' LOGIN_COMPLETED event has cleared NeedLogon; until then the pass sleeps one
                    ' second.
                    Login(m_szuserId, m_szPassword, m_szMerchantId)
                End If
                If Not NeedLogon Then
                    Select Case PatStage
                        Case PayAtTableStages.None
                            PatStage = PayAtTableStages.RequestClerkId
                        Case PayAtTableStages.RequestClerkId
                            ' Returning to the PIN prompt first releases any table still held,
                            ' sending the host the same key as GetTable under the ReleaseTable
                            ' stage.
                            If objTrack IsNot Nothing Then
                                Dim objReleaseEvent As New PatEventArgs(PayAtTableStages.ReleaseTable, objTrack.TrackType & "|" & objTrack.TrackOffset & "|" & objTrack.TransPos)

                                RaiseEvent OnPayAtTableEvent(Me, objReleaseEvent)
                                objTrack = Nothing
                            End If

                            ' PIN entry on the terminal keypad with a 100 second wait. A timeout
                            ' or cancel leaves the stage unchanged, so the prompt is shown again
                            ' on the next pass.
                            Dim userInput As UserInputEvent = RequestUserInput(InputType.PED_KEY_PAD_PIN, "Enter Clerk Pin", "", 100)
                            If userInput IsNot Nothing Then
                                If userInput.Status = 0 Then
                                    If Not String.IsNullOrEmpty(userInput.Values.Value) Then
                                        ' A PIN above zero is checked by the host, and the host's
                                        ' m_szResponseData becomes the clerk id. Example: PIN
                                        ' "1234" answered with "7" sets CurrentClerkId to 7.
                                        If Utilities.StringToLong(userInput.Values.Value) > 0 Then
                                            Dim objPatEvent As New PatEventArgs(PatStage, userInput.Values.Value)
                                            RaiseEvent OnPayAtTableEvent(Me, objPatEvent)
                                            If objPatEvent.m_bIsError = False Then
                                                CurrentClerkId = Utilities.StringToLong(objPatEvent.m_szResponseData)
                                                PatStage = PayAtTableStages.RequestTableList
                                            Else
                                                ' On rejection the host's text is shown for 5
                                                ' seconds and the stage stays at RequestClerkId, so
                                                ' the PIN is asked again.
                                                PresentCustomerContent(objPatEvent.m_szResponseData, 5, PatStage, DisplayType.Default)
                                            End If
                                        Else
                                            ' A PIN that parses to zero or less skips the host
                                            ' check and lists tables under clerk 0.
                                            CurrentClerkId = 0
                                            PatStage = PayAtTableStages.RequestTableList
                                        End If
                                    End If
                                End If
                            End If

                        Case PayAtTableStages.RequestTableList
                            ' Coming back to the list also releases the previously held table.
                            If objTrack IsNot Nothing Then
                                Dim objReleaseEvent As New PatEventArgs(PayAtTableStages.ReleaseTable, objTrack.TrackType & "|" & objTrack.TrackOffset & "|" & objTrack.TransPos)

                                RaiseEvent OnPayAtTableEvent(Me, objReleaseEvent)
                                objTrack = Nothing
                            End If
                            ' The clerk id is passed as query data in its string form, for example
                            ' "7".
                            Dim objPatEvent As New PatEventArgs(PatStage, CurrentClerkId)
                            RaiseEvent OnPayAtTableEvent(Me, objPatEvent)
                            If objPatEvent.m_bIsError = False Then
                                ' The host reply holds one record per table separated by "|", each
                                ' with comma-separated fields.
                                Dim arrTables() As String = objPatEvent.m_szResponseData.Split("|")
                                Dim arrDescriptions() As String = Nothing
                                Dim arrTableList As New List(Of TrackData)

                                For Each szTable In arrTables
                                    Dim arrFields() As String = szTable.Split(",")
                                    Dim objTable As New TrackData()
                                    ' Fields are read by position: type, position, offset,
                                    ' description, subtotal. Missing trailing fields keep their
                                    ' defaults and any after the fifth are ignored. Example:
                                    ' "2,1,14,,45.00" gives TrackType 2, TransPos 1, TrackOffset
                                    ' 14, empty Desc and SubTotal 45.00, listed as "Table 14".
                                    For iIndex As Integer = 0 To arrFields.Length - 1
                                        Select Case iIndex
                                            Case 0
                                                objTable.TrackType = Utilities.StringToInt(arrFields(iIndex))
                                            Case 1
                                                objTable.TransPos = Utilities.StringToInt(arrFields(iIndex))
                                            Case 2
                                                objTable.TrackOffset = Utilities.StringToLong(arrFields(iIndex))
                                            Case 3
                                                objTable.Desc = arrFields(iIndex)
                                            Case 4
                                                objTable.SubTotal = Utilities.StringToDouble(arrFields(iIndex))
                                        End Select
                                    Next
                                    arrTableList.Add(objTable)
                                    ' Grows the description array in step with arrTableList, so
                                    ' both share indices.
                                    If arrDescriptions Is Nothing Then
                                        ReDim arrDescriptions(0)
                                        arrDescriptions(0) = objTable.Description
                                    Else
                                        ReDim Preserve arrDescriptions(UBound(arrDescriptions) + 1)
                                        arrDescriptions(UBound(arrDescriptions)) = objTable.Description
                                    End If
                                Next
                                Dim userInput As UserInputEvent = PresentUserOptions("Select Table", arrDescriptions, 100)
                                ' A timeout, or a selection of other than one entry, leaves the
                                ' stage unchanged, so the list is fetched and shown again on the
                                ' next pass.
                                If userInput IsNot Nothing Then
                                    If userInput.Status = 0 Then
                                        If userInput.Values.SelectedIndices IsNot Nothing Then
                                            If userInput.Values.SelectedIndices.Count = 1 Then
                                                ' CurrentTableNo holds the list index, not the table
                                                ' number. arrTableList and arrDescriptions are built
                                                ' in the same order, so the index selects the
                                                ' matching record.
                                                CurrentTableNo = userInput.Values.SelectedIndices(0)
                                                objTrack = arrTableList(CurrentTableNo)
                                                PatStage = PayAtTableStages.ConfirmTable
                                            End If
                                        End If
                                    Else
                                        ' A non-zero status returns to the PIN prompt.
                                        PatStage = PayAtTableStages.RequestClerkId
                                    End If
                                End If
                            Else
                                ' A host error is shown for 5 seconds, and the stage passed here
                                ' returns the loop to the PIN prompt.
                                PresentCustomerContent(objPatEvent.m_szResponseData, 5, PayAtTableStages.RequestClerkId, DisplayType.Default)
                            End If
                        Case PayAtTableStages.ConfirmTable
                            ' Asks the operator to confirm the chosen table by its description; a
                            ' decline or timeout goes back to the table list, which releases it.
                            Dim userInput As UserInputEvent = RequestUserInput(InputType.CONFIRM, "Use " & objTrack.Description, "", 100)
                            If userInput IsNot Nothing Then
                                If userInput.Values.IsConfirmed Then
                                    PatStage = PayAtTableStages.GetTable
                                Else
                                    PatStage = PayAtTableStages.RequestTableList
                                End If
                            Else
                                PatStage = PayAtTableStages.RequestTableList
                            End If

                        Case PayAtTableStages.GetTable
                            If objTrack IsNot Nothing Then
                                ' The host key is TrackType|TrackOffset|TransPos, a different
                                ' order from the list record; for the table above it is "2|14|1".
                                ' Release and ContinueTransaction send the same key.
                                Dim objPatEvent As New PatEventArgs(PatStage, objTrack.TrackType & "|" & objTrack.TrackOffset & "|" & objTrack.TransPos)
                                RaiseEvent OnPayAtTableEvent(Me, objPatEvent)
                                If objPatEvent.m_bIsError = False Then
                                    ' The reply is subtotal|currency|refund flag, read by
                                    ' position; missing fields keep the values already on the
                                    ' track. This subtotal replaces the one from the table list.
                                    Dim ArrData() As String = objPatEvent.m_szResponseData.Split("|")
                                    For iIndex As Integer = 0 To ArrData.Length - 1
                                        Select Case iIndex
                                            Case 0
                                                objTrack.SubTotal = Utilities.StringToDouble(ArrData(iIndex))
                                            Case 1
                                                objTrack.Currency = Utilities.StringtoString(ArrData(iIndex))
                                            Case 2
                                                objTrack.IsRefund = Utilities.StringToBool(ArrData(iIndex))
                                        End Select
                                    Next
                                    PatStage = PayAtTableStages.TransactionPayPrompt
                                Else
                                    ' A host error is shown for 5 seconds, then the loop returns
                                    ' to the PIN prompt.
                                    PresentCustomerContent(objPatEvent.m_szResponseData, 5, PayAtTableStages.RequestClerkId, DisplayType.Default)
                                End If
                            Else
                                ' Without a held table a message is shown and the loop goes back
                                ' to the table list.
                                PresentCustomerContent("No Track Selected", 5, PayAtTableStages.RequestTableList, DisplayType.Default)
                            End If

                        Case PayAtTableStages.TransactionPayPrompt
                            If objTrack IsNot Nothing Then
                                Dim arrOpt As New List(Of OptionsRec)

                                ' The label shows the outstanding balance to two places with the
                                ' currency appended directly: 45.00 with currency EUR reads "Pay
                                ' 45.00EUR".
                                arrOpt.Add(New OptionsRec("Pay " & Utilities.FormatNumber(objTrack.OutStanding, 2) & objTrack.Currency, PayInFullOption.PayInFull))
                                arrOpt.Add(New OptionsRec("Partial Payment", PayInFullOption.PartPay))
                                arrOpt.Add(New OptionsRec("Cancel", PayInFullOption.Cancel))
                                Dim userOption As OptionsRec = ShowOptionsList("Select Full/Partial Payment", arrOpt, 100)
                                If userOption IsNot Nothing Then
                                    ' ItemNo holds the enum value given to OptionsRec, so it
                                    ' converts straight back to PayInFullOption.
                                    objTrack.PayMentOption = userOption.ItemNo
                                    Select Case objTrack.PayMentOption
                                        Case PayInFullOption.PayInFull
                                            ' A full payment takes the whole outstanding balance,
                                            ' SubTotal less Payments.
                                            objTrack.PaymentAmount = objTrack.OutStanding
                                            PatStage = PayAtTableStages.PromptForGratuity
                                        Case PayInFullOption.PartPay
                                            PatStage = PayAtTableStages.EnterPaymentAmount
                                        Case PayInFullOption.Cancel
                                            ' Cancel, and any unexpected value, go to the PIN
                                            ' stage, which releases the table.
                                            PatStage = PayAtTableStages.RequestClerkId
                                        Case Else
                                            PatStage = PayAtTableStages.RequestClerkId
                                    End Select
                                Else
                                    ' A timed-out or cancelled list goes back to the table list.
                                    PatStage = PayAtTableStages.RequestTableList
                                End If
                            Else
                                PatStage = PayAtTableStages.RequestTableList
                            End If

                        Case PayAtTableStages.EnterPaymentAmount
                            If objTrack IsNot Nothing Then
                                ' Amount entry on the terminal; the value arrives as a scaled SDK
                                ' decimal and GetDecimalValue turns it into currency units.
                                Dim userInput As UserInputEvent = RequestUserInput(InputType.AMOUNT, "Enter Amount", "", 100)
                                If userInput IsNot Nothing Then
                                    If userInput.Status = 0 Then
                                        objTrack.PaymentAmount = GetDecimalValue(userInput.Values.NumericValue)
                                        ' Zero or less returns to the pay prompt. An amount above
                                        ' the outstanding balance shows a 5 second message and,
                                        ' because None is passed as the stage, stays at
                                        ' EnterPaymentAmount so the entry is asked again. Example:
                                        ' 50.00 against 45.00 outstanding is refused, while 20.00
                                        ' moves on to gratuity.
                                        If objTrack.PaymentAmount > 0 Then
                                            If objTrack.PaymentAmount > objTrack.OutStanding Then
                                                PresentCustomerContent("Amount Cannot Exceed " & Utilities.FormatNumber(objTrack.OutStanding, 2), 5, PayAtTableStages.None, DisplayType.Default)
                                            Else
                                                PatStage = PayAtTableStages.PromptForGratuity
                                            End If
                                        Else
                                            PatStage = PayAtTableStages.TransactionPayPrompt
                                        End If
                                    Else
                                        PatStage = PayAtTableStages.TransactionPayPrompt
                                    End If
                                Else
                                    PatStage = PayAtTableStages.TransactionPayPrompt
                                End If
                            Else
                                PatStage = PayAtTableStages.TransactionPayPrompt
                            End If

                        Case PayAtTableStages.PromptForGratuity
                            If objTrack IsNot Nothing Then
                                If m_bPromptForGratuityOnPED Then
                                    ' With nothing outstanding the gratuity list is skipped.
                                    If objTrack.OutStanding > 0 Then
                                        Dim arrOpt As New List(Of OptionsRec)

                                        arrOpt.Add(New OptionsRec("No Gratuity", GratuityOptions.None))
                                        arrOpt.Add(New OptionsRec("5 %", GratuityOptions.Five_Perc))
                                        arrOpt.Add(New OptionsRec("10 %", GratuityOptions.Ten_Perc))
                                        arrOpt.Add(New OptionsRec("12.5 %", GratuityOptions.Twelve_HalfPerc))
                                        arrOpt.Add(New OptionsRec("15 %", GratuityOptions.FiveTeen_Perc))
                                        arrOpt.Add(New OptionsRec("Enter Amount", GratuityOptions.ManualEntry))
                                        Dim userOption As OptionsRec = ShowOptionsList("Select Gratuity", arrOpt, 100)
                                        If userOption IsNot Nothing Then
                                            Dim OnePercent As Decimal = 0
                                            objTrack.GratuityOption = userOption.ItemNo
                                            Dim GratuityAmount As Decimal = 0
                                            ' OnePercent is one percent of the outstanding balance, not
                                            ' of PaymentAmount, so on a part payment the tip is
                                            ' still worked from the whole balance. Example: 45.00
                                            ' outstanding at 12.5 % gives 0.45 * 12.5 = 5.625,
                                            ' which Utilities.RoundUp takes to two places.
                                            If objTrack.OutStanding <> 0 Then
                                                OnePercent = objTrack.OutStanding / 100
                                            End If
                                            ' Each percentage stores its rounded amount and moves
                                            ' to payment type; ManualEntry leaves the amount to
                                            ' EnterGratuityValue. Example: 45.00 outstanding gives
                                            ' OnePercent 0.45, so 10 percent is 4.50 and 5 percent
                                            ' is 2.25.
                                            Select Case objTrack.GratuityOption
                                                Case GratuityOptions.Five_Perc
                                                    GratuityAmount = OnePercent * 5
                                                    objTrack.GratuityValue = Utilities.RoundUp(GratuityAmount, 2)
                                                    PatStage = PayAtTableStages.SelectPaymentType
                                                Case GratuityOptions.Ten_Perc
                                                    GratuityAmount = OnePercent * 10
                                                    objTrack.GratuityValue = Utilities.RoundUp(GratuityAmount, 2)
                                                    PatStage = PayAtTableStages.SelectPaymentType
                                                Case GratuityOptions.Twelve_HalfPerc
                                                    GratuityAmount = OnePercent * 12.5
                                                    objTrack.GratuityValue = Utilities.RoundUp(GratuityAmount, 2)
                                                    PatStage = PayAtTableStages.SelectPaymentType
                                                Case GratuityOptions.FiveTeen_Perc
                                                    GratuityAmount = OnePercent * 15
                                                    objTrack.GratuityValue = Utilities.RoundUp(GratuityAmount, 2)
                                                    PatStage = PayAtTableStages.SelectPaymentType
                                                Case GratuityOptions.ManualEntry
                                                    PatStage = PayAtTableStages.EnterGratuityValue
                                                Case GratuityOptions.None
                                                    ' None clears any gratuity left on the track from an
                                                    ' earlier pass over the same table.
                                                    objTrack.GratuityValue = 0
                                                    PatStage = PayAtTableStages.SelectPaymentType
                                            End Select
                                        Else
                                            ' Cancelling the gratuity list goes back to the table
                                            ' list.
                                            PatStage = PayAtTableStages.RequestTableList
                                        End If
                                    Else
                                        PatStage = PayAtTableStages.SelectPaymentType
                                    End If
                                Else
                                    ' With terminal gratuity off, GratuityValue keeps whatever the
                                    ' track already holds, which is zero for a freshly listed
                                    ' table.
                                    PatStage = PayAtTableStages.SelectPaymentType
                                End If
                            Else
                                PatStage = PayAtTableStages.RequestClerkId
                            End If

                        Case PayAtTableStages.EnterGratuityValue
                            If objTrack IsNot Nothing Then
                                ' A cancelled or timed-out entry goes back to the tip list.
                                Dim userInput As UserInputEvent = RequestUserInput(InputType.AMOUNT, "Enter Gratuity", "", 100)
                                If userInput IsNot Nothing AndAlso userInput.Status = 0 Then
                                    ' The typed gratuity is used as entered, with no percentage or
                                    ' upper limit applied.
                                    objTrack.GratuityValue = GetDecimalValue(userInput.Values.NumericValue)
                                    PatStage = PayAtTableStages.SelectPaymentType
                                Else
                                    PatStage = PayAtTableStages.PromptForGratuity
                                End If
                            Else
                                PatStage = PayAtTableStages.RequestClerkId
                            End If

                        Case PayAtTableStages.SelectPaymentType
                            If objTrack IsNot Nothing Then
                                ' The Card/Cash list appears only when a cash media number above
                                ' zero is configured; otherwise the bill is confirmed at once and
                                ' the payment goes by card.
                                If m_iCashMediaNo > 0 Then
                                    Dim arrOpt As New List(Of OptionsRec)

                                    arrOpt.Add(New OptionsRec("Card", PaymentTypeOptions.Card))
                                    arrOpt.Add(New OptionsRec("Cash", PaymentTypeOptions.Cash))
                                    arrOpt.Add(New OptionsRec("Cancel", PaymentTypeOptions.None))
                                    Dim userOption As OptionsRec = ShowOptionsList("Select Payment Type", arrOpt, 100)
                                    If userOption IsNot Nothing Then
                                        objTrack.PayMentTypeOption = userOption.ItemNo
                                        ' Cancel re-reads the table from the host; a timed-out
                                        ' list moves on to the bill confirmation with whatever
                                        ' type the track already holds.
                                        If objTrack.PayMentTypeOption = PaymentTypeOptions.None Then
                                            PatStage = PayAtTableStages.GetTable
                                        Else
                                            PatStage = PayAtTableStages.ConfimBillAmount
                                        End If
                                    Else
                                        PatStage = PayAtTableStages.ConfimBillAmount
                                    End If
                                Else
                                    PatStage = PayAtTableStages.ConfimBillAmount
                                End If

                            Else
                                PatStage = PayAtTableStages.RequestClerkId
                            End If
                        Case PayAtTableStages.ProcessTransaction
                            If objTrack IsNot Nothing Then
                                ' Copies the track's amounts and table key into fresh session
                                ' args. TotalValue is the payment without gratuity; EftSendValue
                                ' adds the two.
                                Dim objSessionArgs As New PaymentSessionArgs(TransactionType.Payment)
                                objSessionArgs.TotalValue = objTrack.PaymentAmount
                                objSessionArgs.Gratuity = objTrack.GratuityValue
                                objSessionArgs.CurrencyCode = objTrack.Currency

                                objSessionArgs.IsRefund = objTrack.IsRefund
                                objSessionArgs.TrackOFfset = objTrack.TrackOffset
                                objSessionArgs.TrackType = objTrack.TrackType
                                objSessionArgs.TransPos = objTrack.TransPos
                                ' DeviceMode lets CreateItems send an explicit zero cashback total
                                ' in pay-at-table mode.
                                objSessionArgs.DeviceMode = m_eDevice_Mode
                                ' Cash is not sent to the SDK: once the operator confirms receipt,
                                ' an authorized result is built locally and reported to
                                ' subscribers.
                                If objTrack.PayMentTypeOption = PaymentTypeOptions.Cash Then
                                    objSessionArgs.PayType = PaymentType.Cash
                                    objSessionArgs.IsCash = True
                                    Dim PayIn As String = ""
                                    PayIn += "Recived Cash" & vbLf
                                    PayIn += "From Customer" & vbLf
                                    ' The amount shown is EftSendValue, so a 40.00 payment with
                                    ' 4.00 gratuity reads "Amount : 44.00" followed by the
                                    ' currency.
                                    PayIn += "Amount : " & Utilities.FormatNumber(objSessionArgs.EftSendValue, 2) & objTrack.Currency & vbLf
                                    Dim userInput As UserInputEvent = RequestUserInput(InputType.CONFIRM, PayIn, "", 100)
                                    ' A timeout leaves the stage at ProcessTransaction, so the
                                    ' cash confirmation is shown again on the next pass.
                                    If userInput IsNot Nothing Then
                                        If userInput.Values.IsConfirmed = True Then
                                            ' PaySessionArgs now points at these args, so
                                            ' ContinueTransaction reads TransactionComplete and
                                            ' ReceiptText from the object subscribers received.
                                            CurrentPaymentSession.PaySessionArgs = objSessionArgs
                                            CurrentPaymentSession.PayMentResult = New VerifoneSdk.Payment()
                                            CurrentPaymentSession.PayMentResult.AuthResult = AuthorizationResult.Authorized
                                            ' Amounts go to the SDK decimal in minor units at
                                            ' scale 2: 40.00 becomes 4000 and 4.00 becomes 400.
                                            CurrentPaymentSession.PayMentResult.Amounts.Total = New VerifoneSdk.Decimal(2, CLng(objTrack.PaymentAmount * 100))
                                            CurrentPaymentSession.PayMentResult.Amounts.Gratuity = New VerifoneSdk.Decimal(2, CLng(objTrack.GratuityValue * 100))
                                            RaiseEvent OnTransactionResult(Me, CurrentPaymentSession)
                                            PatStage = PayAtTableStages.ContinueTransaction
                                        Else
                                            PatStage = PayAtTableStages.RequestTableList
                                        End If

                                    End If
                                Else
                                    objSessionArgs.IsCash = False
                                    ' Card payments start a session, basket and payment on the
                                    ' SDK; the result arrives later through queued events.
                                    Dim objres As Result = MakePayment(objSessionArgs)
                                    If objres.m_bError Then
                                        PresentCustomerContent(objres.m_szError, 5, PayAtTableStages.RequestTableList, DisplayType.Default)
                                        PatStage = PayAtTableStages.RequestTableList
                                    Else
                                        ' The loop idles in WaitingForPayment until the
                                        ' EndTheSession marker, queued behind the PaymentCompleted
                                        ' event, sets ContinueTransaction.
                                        PatStage = PayAtTableStages.WaitingForPayment
                                    End If
                                End If

                            Else
                                PatStage = PayAtTableStages.RequestTableList
                            End If

                        Case PayAtTableStages.ConfimBillAmount
                            If objTrack IsNot Nothing Then
                                Dim strSummary As String = ""
                                ' The summary lists the amount and, only when a gratuity is set,
                                ' the gratuity and their sum: 40.00 and 4.00 show a total of
                                ' 44.00.
                                strSummary += objTrack.Desc & " Summary" & vbLf
                                strSummary += "Amount : " & Utilities.FormatNumber(objTrack.PaymentAmount, 2) & objTrack.Currency & vbLf
                                If objTrack.GratuityValue <> 0 Then
                                    strSummary += "Gratuity : " & Utilities.FormatNumber(objTrack.GratuityValue, 2) & objTrack.Currency & vbLf
                                    strSummary += "Total : " & Utilities.FormatNumber(objTrack.PaymentAmount + objTrack.GratuityValue, 2) & objTrack.Currency & vbLf
                                End If
                                ' Confirm moves on to processing and a decline goes to the table
                                ' list; a timeout leaves the stage, so the summary is shown again.
                                Dim userInput As UserInputEvent = RequestUserInput(InputType.CONFIRM, strSummary, "", 100)
                                If userInput IsNot Nothing Then
                                    If userInput.Values.IsConfirmed = True Then
                                        PatStage = PayAtTableStages.ProcessTransaction
                                    Else
                                        PatStage = PayAtTableStages.RequestTableList
                                    End If
                                End If
                            Else
                                PatStage = PayAtTableStages.RequestClerkId
                            End If
                        Case PayAtTableStages.WaitingForPayment
                            ' Polls every 500 ms; this stage is left only when the queue worker
                            ' changes PatStage.
                            Thread.Sleep(500)
                        Case PayAtTableStages.PrintReceipt


                            If CurrentPaymentSession IsNot Nothing Then
                                If CurrentPaymentSession.PaySessionArgs IsNot Nothing Then
                                    ' A print offer appears only when the session args hold
                                    ' receipt text.
                                    If CurrentPaymentSession.PaySessionArgs.ReceiptText.Length > 0 Then
                                        Dim userOption As UserInputEvent = RequestUserInput(InputType.CONFIRM, "Print Receipt", "", 100)
                                        ' A timeout leaves the stage at PrintReceipt so the
                                        ' question is asked again; both yes and no end at the PIN
                                        ' prompt.
                                        If userOption IsNot Nothing Then
                                            If userOption.Values.IsConfirmed Then

                                                ' Each receipt line becomes one line of a
                                                ' fixed-width HTML page, ended with a line break,
                                                ' which is sent through PrintText for display with a
                                                ' 10 second timeout.
                                                Dim ArrReceipt() As String = CurrentPaymentSession.PaySessionArgs.ReceiptText.Split(vbLf)

                                                Dim strReceipt As String = ""
                                                strReceipt += "<!DOCTYPE html>"
                                                strReceipt += "<html lang=" & Chr(34) & "en" & Chr(34) & ">"
                                                strReceipt += "<meta charset=" & Chr(34) & "utf-8" & Chr(34) & ">"
                                                strReceipt += "<title>Page Title</title>"
                                                strReceipt += "<body>"
                                                strReceipt += "<div style=" & Chr(34) & "font-family: Courier;" & Chr(34) & ">"

                                                For Each szLine As String In ArrReceipt
                                                    strReceipt += szLine & "<br>"
                                                Next
                                                strReceipt += "</div>"
                                                strReceipt += "</body>"
                                                strReceipt += "</html>"


                                                PrintText(strReceipt, 10, ContentType.Html, ReceiptType.Html, DeliveryMethod.Display)
                                                PatStage = PayAtTableStages.RequestClerkId
                                            Else
                                                PatStage = PayAtTableStages.RequestClerkId
                                            End If
                                        End If

                                    Else
                                        PatStage = PayAtTableStages.RequestClerkId
                                    End If

                                Else
                                    PatStage = PayAtTableStages.RequestClerkId
                                End If
                            Else
                                PatStage = PayAtTableStages.RequestClerkId
                            End If

                        Case PayAtTableStages.ContinueTransaction
                            If objTrack IsNot Nothing Then
                                ' TransactionComplete on the session args decides the next step;
                                ' these are the same args handed to subscribers with the payment
                                ' result.
                                If CurrentPaymentSession.PaySessionArgs.TransactionComplete = True Then
                                    If CurrentPaymentSession.PaySessionArgs.ReceiptText.Length > 0 Then
                                        PatStage = PayAtTableStages.PrintReceipt

                                    Else
                                        PatStage = PayAtTableStages.RequestClerkId
                                    End If
                                Else
                                    ' An incomplete transaction re-reads the table from the host
                                    ' with the GetTable key, refreshing subtotal, currency and
                                    ' refund flag.
                                    Dim objPatEvent As New PatEventArgs(PatStage, objTrack.TrackType & "|" & objTrack.TrackOffset & "|" & objTrack.TransPos)
                                    RaiseEvent OnPayAtTableEvent(Me, objPatEvent)

                                    If objPatEvent.m_bIsError = False Then
                                        Dim ArrData() As String = objPatEvent.m_szResponseData.Split("|")
                                        For iIndex As Integer = 0 To ArrData.Length - 1
                                            Select Case iIndex
                                                Case 0
                                                    objTrack.SubTotal = Utilities.StringToDouble(ArrData(iIndex))
                                                Case 1
                                                    objTrack.Currency = Utilities.StringtoString(ArrData(iIndex))
                                                Case 2
                                                    objTrack.IsRefund = Utilities.StringToBool(ArrData(iIndex))
                                            End Select
                                        Next
                                        ' A non-zero remaining subtotal offers to continue and, on
                                        ' confirmation, returns to the pay prompt for another
                                        ' payment on the same table; zero, a decline or a timeout
                                        ' end at the PIN prompt, which releases the table.
                                        If objTrack.SubTotal <> 0 Then
                                            Dim PayIn As String = ""
                                            PayIn += "Continue With Transaction" & vbLf
                                            PayIn += "Amount : " & Utilities.FormatNumber(objTrack.SubTotal, 2) & objTrack.Currency & vbLf
                                            Dim userInput As UserInputEvent = RequestUserInput(InputType.CONFIRM, PayIn, "", 100)
                                            If userInput IsNot Nothing Then
                                                If userInput.Values.IsConfirmed = True Then
                                                    PatStage = PayAtTableStages.TransactionPayPrompt
                                                Else
                                                    PatStage = PayAtTableStages.RequestClerkId
                                                End If
                                            Else
                                                PatStage = PayAtTableStages.RequestClerkId
                                            End If
                                        Else
                                            PatStage = PayAtTableStages.RequestClerkId
                                        End If


                                    Else
                                        ' A host error is shown for 5 seconds, then the loop
                                        ' returns to the PIN prompt.
                                        PresentCustomerContent(objPatEvent.m_szResponseData, 5, PayAtTableStages.RequestClerkId, DisplayType.Default)
                                    End If
                                End If
                            Else
                                PatStage = PayAtTableStages.RequestClerkId
                            End If
                        ' Sends the held table's release request, using this stage as the message
                        ' type and the usual table key.
                        Case PayAtTableStages.ReleaseTable
                            If objTrack IsNot Nothing Then
                                Dim objReleaseEvent As New PatEventArgs(PatStage, objTrack.TrackType & "|" & objTrack.TrackOffset & "|" & objTrack.TransPos)
                                RaiseEvent OnPayAtTableEvent(Me, objReleaseEvent)
                            End If

                    End Select
                Else
                    ' Waits one second between login checks while the terminal is connected but
                    ' not logged in.
                    Thread.Sleep(1000)
                End If
            Else
                ' Waits one second before the next connection attempt.
                Thread.Sleep(1000)
            End If
        End While
        ' Signals the host that the loop thread has finished.
        RaiseEvent OnPatSessionEnd(Me)
    End Sub

    ''' <summary>
    ''' Divides the SDK's scaled integer by ten to the power of Scale, built as the string "1"
    ''' followed by Scale zeros. Example: Value 1250 with Scale 2 divides by 100 to give 12.5; a
    ''' Scale of zero or less returns Value unchanged.
    ''' </summary>
    Private Function GetDecimalValue(obj As VerifoneSdk.Decimal) As Double
        Dim value As Long = obj.Value
        Dim results As Double = 0
        Dim szDiviser As String = ""
        Dim iDiviser As Integer
        If obj.Scale > 0 Then
            szDiviser = szDiviser.PadLeft(obj.Scale, "0")
            szDiviser = "1" & szDiviser
            iDiviser = Utilities.StringToInt(szDiviser)
        End If
        If iDiviser > 0 Then
            results = value / iDiviser
        Else
            results = value
        End If
        Return results
    End Function

    ''' <summary>
    ''' Runs three SDK steps in order, each needing the one before: start a session, add the basket,
    ''' start the payment or refund. Only the first failing step is reported. Success records
    ''' PaymentInProgress and the SDK session id; the payment result itself arrives later through
    ''' PaymentCompleted events.
    ''' </summary>
    Public Function MakePayment(e As PaymentSessionArgs) As Result
        Dim results As New Result
        If StartPaymentSession(e) IsNot Nothing Then
            If CreateBasket(e) IsNot Nothing Then
                Dim objStatus As VerifoneSdk.Status = CreatePayment(e)
                If objStatus IsNot Nothing Then
                    ' Status 0 means the SDK accepted the payment; otherwise the SDK's message is
                    ' used, or a generic one when it is empty.
                    If objStatus.StatusCode = 0 Then
                        CurrentPaymentSession.PaymentInProgress = True
                        CurrentPaymentSession.PaySessionId = objStatus.SessionId
                    Else
                        results.m_bError = True
                        If String.IsNullOrEmpty(objStatus.Message) Then
                            results.m_szError = "Failed To Create Payment"
                        Else
                            results.m_szError = objStatus.Message
                        End If
                    End If
                Else
                    results.m_bError = True
                    results.m_szError = "Failed To Create Payment"
                End If
            Else
                results.m_bError = True
                results.m_szError = "Failed To Create Basket"
            End If
        Else
            results.m_bError = True
            results.m_szError = "Failed To Start Payment Session"
        End If
        Return results
    End Function

    ''' <summary>
    ''' Shows a selection list and blocks for the USER_INPUT_RECEIVED_EVENT reply. Returns Nothing
    ''' if the SDK refuses the request or no reply arrives within iTimeOutSec seconds.
    ''' </summary>
    Private Function PresentUserOptions(szHeader As String, arrData() As String, iTimeOutSec As Integer) As Object
        ' Arming the waiter before sending the request means a reply that arrives before
        ' WaitForResult is still caught, since the AutoResetEvent stays set until it is waited on.
        m_objUserInputEvent.Reset("USER_INPUT_RECEIVED_EVENT")
        Dim results As VerifoneSdk.UserInputEvent = Nothing
        If payment_sdk_.TransactionManager.PresentUserOptions(szHeader, arrData).StatusCode = 0 Then
            results = m_objUserInputEvent.WaitForResult(iTimeOutSec)
        End If
        Return results
    End Function

    ''' <summary>
    ''' Prints or displays szText and waits up to iTimeOutSec plus 3 seconds for RECEIPT_PRINTED;
    ''' returns Nothing on refusal or timeout.
    ''' </summary>
    Private Function PrintText(szText As String, iTimeOutSec As Integer, eContentType As ContentType, eReceiptType As ReceiptType, eDeliveryMethod As DeliveryMethod) As VerifoneSdk.CommerceEvent
        m_objCommerceEvent.Reset("RECEIPT_PRINTED")
        Dim results As VerifoneSdk.CommerceEvent = Nothing
        If payment_sdk_.TransactionManager.Print(szText, eContentType, eReceiptType, eDeliveryMethod, "").StatusCode = 0 Then
            results = m_objCommerceEvent.WaitForResult(iTimeOutSec + 3)
        End If
        Return results
    End Function

    ''' <summary>
    ''' Sends a text prompt of the given input type and blocks for the USER_INPUT_RECEIVED_EVENT
    ''' reply. An exception from the SDK call is swallowed and, like a refusal or timeout, gives
    ''' Nothing, which the loop treats as no answer.
    ''' </summary>
    Private Function RequestUserInput(eInputType As InputType, szPrompt As String, szDefaultVal As String, iTimeOutSec As Integer) As VerifoneSdk.UserInputEvent
        m_objUserInputEvent.Reset("USER_INPUT_RECEIVED_EVENT")
        Dim results As VerifoneSdk.UserInputEvent = Nothing
        Dim objParameters As New VerifoneSdk.RequestParameters()
        objParameters.ContentType = ContentType.Text
        objParameters.InputType = eInputType
        objParameters.Content = szPrompt
        objParameters.DefaultValue = szDefaultVal
        Try
            If payment_sdk_.TransactionManager.RequestUserInput2(objParameters).StatusCode = 0 Then
                results = m_objUserInputEvent.WaitForResult(iTimeOutSec)
            End If
        Catch ex As Exception

        End Try
        Return results
    End Function

    ''' <summary>
    ''' Shows szPrompt for iTimeOutSec seconds, waits up to 3 seconds longer for DISPLAY_RESULT and,
    ''' when it arrives, sleeps the full iTimeOutSec again before returning; with 5 seconds that is
    ''' up to 8 seconds of waiting plus 5 of sleep. Error paths in the loop use eChangePatStage to
    ''' pick their next stage.
    ''' </summary>
    Private Function PresentCustomerContent(szPrompt As String, iTimeOutSec As Integer, eChangePatStage As PayAtTableStages, eDisplayType As DisplayType) As VerifoneSdk.CommerceEvent
        m_objCommerceEvent.Reset("DISPLAY_RESULT")
        Dim results As VerifoneSdk.CommerceEvent = Nothing
        If payment_sdk_.TransactionManager.PresentCustomerContent2(szPrompt, ContentType.Text, iTimeOutSec, eDisplayType).StatusCode = 0 Then
            results = m_objCommerceEvent.WaitForResult(iTimeOutSec + 3)
            If results IsNot Nothing Then
                Thread.Sleep(iTimeOutSec * 1000)
            End If
        End If
        ' None keeps the current stage, which makes the loop repeat the step that showed the
        ' message.
        If eChangePatStage <> PayAtTableStages.None Then
            PatStage = eChangePatStage
        End If
        Return results
    End Function

    ''' <summary>
    ''' Logs in with a fixed shift number "1", adding password and merchant id only when non-empty,
    ''' and waits up to 20 seconds for LOGIN_COMPLETED. The returned event does not clear NeedLogon;
    ''' that happens when the queued copy reaches HandleTransactionEvent with status 0. Exceptions
    ''' from the SDK call give Nothing.
    ''' </summary>
    Public Function Login(szUserId As String, szPassword As String, szMerchantId As String) As VerifoneSdk.TransactionEvent
        Dim results As VerifoneSdk.TransactionEvent = Nothing
        m_objTransactionEvent.Reset("LOGIN_COMPLETED")
        Dim objCredentials As VerifoneSdk.LoginCredentials = VerifoneSdk.LoginCredentials.Create()
        objCredentials.UserId = szUserId
        If szPassword.Length > 0 Then
            objCredentials.Password = szPassword
        End If
        objCredentials.ShiftNumber = "1"
        If szMerchantId.Length > 0 Then
            objCredentials.MerchantId = szMerchantId
        End If
        Try
            If payment_sdk_.TransactionManager.LoginWithCredentials(objCredentials).StatusCode = 0 Then
                results = m_objTransactionEvent.WaitForResult(20)
            End If
        Catch ex As Exception

        End Try
        Return results
    End Function

    ''' <summary>
    ''' Stores connection settings only; nothing connects until InitInstance.
    ''' </summary>
    Public Sub New(szIp As String, eCommsMode As CommsMode, instanceId As Integer, szAppPath As String)
        m_szIpAddress = szIp
        m_eCommsMode = eCommsMode
        m_iInstanceId = instanceId
        m_szAppPath = szAppPath
    End Sub

    ''' <summary>
    ''' Returned by MakePayment; m_bError False means all three SDK steps were accepted, and
    ''' m_szError names the first one that failed.
    ''' </summary>
    Public Class Result
        Public m_bError As Boolean
        Public m_szError As String = ""
    End Class
    ''' <summary>
    ''' Inputs for one payment session. Amounts are currency units held as Decimal; CreateItems
    ''' converts them to SDK minor units at scale 2.
    ''' </summary>
    Public Class PaymentSessionArgs
        Public Property InvId As String = ""
        Public Property Gratuity As Decimal
        Public Property TotalValue As Decimal
        Public Property Donation As Decimal
        Public Property CashBack As Decimal
        Public Property Fees As Decimal
        Public Property PreAuthVal As Decimal
        Public Property PayType As PaymentType
        Public Property CurrencyCode As String = ""
        Public Property ExpireDate As String = ""
        Public Property Cnp As Boolean
        Public Property IsRefund As Boolean
        Public Property TransType As TransactionType
        Public Property TrackType As Integer
        Public Property TrackOFfset As Long
        Public Property TransPos As Integer
        Public Property IsCash As Boolean
        Public Property Token As String = ""
        Public Property PromptForGratuityOnPED As Boolean
        ''' <summary>
        ''' The amount actually sent to the terminal, TotalValue plus Gratuity: 40.00 and 4.00 give
        ''' 44.00.
        ''' </summary>
        Public ReadOnly Property EftSendValue As Decimal
            Get
                Return TotalValue + Gratuity
            End Get
        End Property
        Public Property DeviceMode As DeviceModes
        Public Property CashMediaNo As Integer
        ''' <summary>
        ''' Read by the pay-at-table loop in ContinueTransaction; together with ReceiptText it
        ''' decides whether a receipt is offered or the table is revisited.
        ''' </summary>
        Public Property TransactionComplete As Boolean
        Public Property ReceiptText As String = ""
        Public Sub New(eTransactionType As TransactionType)
            TransType = eTransactionType
        End Sub
    End Class
    ''' <summary>
    ''' Holds the SDK objects and outcome of the current payment. One instance lives as long as
    ''' PsdkInstance and is reused for every payment, with Reset disposing its SDK objects before
    ''' each new session.
    ''' </summary>
    Public Class PaymentSession
        Public Property transaction As VerifoneSdk.Transaction = Nothing
        Public Property PaymentItem As VerifoneSdk.Payment = Nothing
        Public Property PayMentResult As VerifoneSdk.Payment = Nothing

        Public Property IsError As Boolean = False
        Public Property ErrorMessage As String = ""

        Public Property CurrentAmountTotals As VerifoneSdk.AmountTotals = Nothing
        Public Property MerchandiseItem As VerifoneSdk.Merchandise = Nothing

        ''' <summary>
        ''' Merchandise passed to the basket manager; CreateItems appends one item per call and
        ''' Reset clears the list.
        ''' </summary>
        Public Property Merch_list As New List(Of VerifoneSdk.Merchandise)
        Public Property SessionStarted As Boolean = False
        Public Property PaymentInProgress As Boolean = False
        Public Property PaySessionId As String = ""
        Public Property PaySessionArgs As PaymentSessionArgs
        ''' <summary>
        ''' Clears the last error and disposes every SDK object held by the session so the next
        ''' Create starts empty. StartPaymentSession calls it before each session.
        ''' </summary>
        Sub Reset()
            Me.IsError = False
            Me.ErrorMessage = ""
            If (Me.transaction IsNot Nothing) Then
                Me.transaction.Dispose()
                Me.transaction = Nothing
            End If
            Me.Merch_list.Clear()
            If (Me.PayMentResult IsNot Nothing) Then
                Me.PayMentResult.Dispose()
                Me.PayMentResult = Nothing
            End If
            If (Me.PaymentItem IsNot Nothing) Then
                Me.PaymentItem.Dispose()
                Me.PaymentItem = Nothing
            End If
            If (Me.CurrentAmountTotals IsNot Nothing) Then
                Me.CurrentAmountTotals.Dispose()
                Me.CurrentAmountTotals = Nothing
            End If
            If (Me.MerchandiseItem IsNot Nothing) Then
                Me.MerchandiseItem.Dispose()
                Me.MerchandiseItem = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Keeps e as PaySessionArgs and creates the SDK transaction carrying the invoice id; the
        ''' currency is set only when a code is supplied.
        ''' </summary>
        Sub Create(ByVal e As PaymentSessionArgs)
            PaySessionArgs = e
            transaction = VerifoneSdk.Transaction.Create()
            transaction.InvoiceId = e.InvId
            If (Not (String.IsNullOrEmpty(e.CurrencyCode))) Then
                transaction.Currency = e.CurrencyCode
            End If
        End Sub
        ''' <summary>
        ''' Builds one merchandise item and the amount totals. PaymentTotal is EftSendValue in minor
        ''' units, so 40.00 plus 4.00 gratuity gives 4400 at scale 2, with the gratuity also listed
        ''' as 400. Totals that stay Nothing are passed to SetWithAmounts as Nothing.
        ''' </summary>
        Sub CreateItems(ByVal e As PaymentSessionArgs)
            Dim GratuityTotal As VerifoneSdk.Decimal = Nothing
            Dim FeesTotal As VerifoneSdk.Decimal = Nothing
            Dim CashBackTotal As VerifoneSdk.Decimal = Nothing
            Dim CashPaidTotal As VerifoneSdk.Decimal = Nothing
            Dim PreAuthTotal As VerifoneSdk.Decimal = Nothing
            Dim DiscountTotal As VerifoneSdk.Decimal = Nothing
            Dim PaymentTotal As VerifoneSdk.Decimal = New VerifoneSdk.Decimal(2, CLng(e.EftSendValue * 100))
            If (Me.MerchandiseItem IsNot Nothing) Then
                Me.MerchandiseItem.Dispose()
                Me.MerchandiseItem = Nothing
            End If
            Me.MerchandiseItem = VerifoneSdk.Merchandise.Create()

            ' For payments the gratuity total is sent only when the terminal is not prompting for
            ' it; other transaction types always send gratuity, cashback and the donation amount
            ' as the cash-paid total.
            If e.TransType = TransactionType.Payment Then
                If e.PromptForGratuityOnPED = False Then
                    GratuityTotal = New VerifoneSdk.Decimal(2, CLng(e.Gratuity * 100))
                End If
            Else
                GratuityTotal = New VerifoneSdk.Decimal(2, CLng(e.Gratuity * 100))
                CashBackTotal = New VerifoneSdk.Decimal(2, CLng(e.CashBack * 100))
                CashPaidTotal = New VerifoneSdk.Decimal(2, CLng(e.Donation * 100))
            End If
            ' Pay-at-table always supplies a cashback total, zero when none was set.
            If e.DeviceMode = DeviceModes.PayAtTable Then
                If CashBackTotal Is Nothing Then
                    CashBackTotal = New VerifoneSdk.Decimal(2, 0)
                End If
            End If
            FeesTotal = New VerifoneSdk.Decimal(2, CLng(e.Fees * 100))
            If (Me.CurrentAmountTotals IsNot Nothing) Then
                Me.CurrentAmountTotals.Dispose()
                Me.CurrentAmountTotals = Nothing
            End If
            Me.CurrentAmountTotals = VerifoneSdk.AmountTotals.Create(True)
            Me.CurrentAmountTotals.SetWithAmounts(PreAuthTotal, DiscountTotal, GratuityTotal, FeesTotal,
                                                  CashBackTotal, CashPaidTotal, PaymentTotal)
            Merch_list.Add(Me.MerchandiseItem)
        End Sub
        ''' <summary>
        ''' Builds the SDK payment from the given totals. A token is decoded from Base64 into
        ''' app-specific data. Card-not-present limits entry to manual number entry on a debit
        ''' account; card-present offers insert, swipe and tap, except for cash, which leaves
        ''' presentation methods unset.
        ''' </summary>
        Sub CreatePayment(ByVal totals As VerifoneSdk.AmountTotals, ByVal e As PaymentSessionArgs)
            Me.PaymentItem = VerifoneSdk.Payment.Create()
            Me.PaymentItem.RequestedAmounts = totals
            Me.PaymentItem.PaymentType = e.PayType
            Me.PaymentItem.TransactionType = e.TransType
            If String.IsNullOrEmpty(e.Token) = False Then
                Me.PaymentItem.AppSpecificData = Utilities.FromBase64String(e.Token)
            End If
            If e.Cnp = True Then
                Me.PaymentItem.OrderType = VerifoneSdk.OrderType.CardNotPresent
                Dim combomode As New List(Of PresentationMethod)
                combomode.Add(PresentationMethod.ManualNumberEntry)
                Me.PaymentItem.RequestedCardPresentationMethods = combomode
                Me.PaymentItem.AccountType = VerifoneSdk.AccountType.Debit
            Else
                Me.PaymentItem.OrderType = VerifoneSdk.OrderType.CardPresent
                If e.PayType <> PaymentType.Cash Then
                    Dim combomode As New List(Of PresentationMethod)
                    combomode.Add(PresentationMethod.Insert)
                    combomode.Add(PresentationMethod.Swipe)
                    combomode.Add(PresentationMethod.Tap)
                    Me.PaymentItem.RequestedCardPresentationMethods = combomode
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Hands events from the listener thread to one worker thread, which raises OnNewEvent for each
    ''' in arrival order, so handlers run one at a time and never on the listener thread. The worker
    ''' is started in the constructor as a foreground thread and runs until Dispose.
    ''' </summary>
    Public Class EventQueue
        Implements IDisposable
        Private m_arrEvents As New List(Of Listener.ProcessEventArgs)
        Public Event OnNewEvent(ByVal sender As Object, ByVal e As Listener.ProcessEventArgs)
        Private m_objWorker As New Thread(AddressOf DoWork)
        Private m_bRunning As Boolean = True
        Sub New()
            m_objWorker.Start()
        End Sub
        ''' <summary>
        ''' Handles one event per pass and sleeps 400 ms only when the queue is empty, so a new
        ''' event can wait up to that long. The second m_bRunning check stops an event taken after
        ''' Dispose from being raised.
        ''' </summary>
        Private Sub DoWork()
            While m_bRunning
                Dim objEvent As Listener.ProcessEventArgs = GetNewEvent()
                If objEvent IsNot Nothing Then
                    If m_bRunning Then
                        RaiseEvent OnNewEvent(Me, objEvent)
                    End If
                Else
                    Thread.Sleep(400)
                End If
            End While
        End Sub
        ' AddEvent runs on the listener thread and GetNewEvent on the worker thread, so both lock
        ' the list.
        Public Sub AddEvent(ByVal e As Listener.ProcessEventArgs)
            SyncLock m_arrEvents
                m_arrEvents.Add(e)
            End SyncLock
        End Sub
        ''' <summary>
        ''' Removes and returns the oldest event, or Nothing when the queue is empty.
        ''' </summary>
        Public Function GetNewEvent() As Listener.ProcessEventArgs
            Dim results As Listener.ProcessEventArgs = Nothing
            SyncLock m_arrEvents
                If m_arrEvents.Count > 0 Then
                    results = m_arrEvents(0)
                    m_arrEvents.RemoveAt(0)
                End If
            End SyncLock
            Return results
        End Function

        Private disposedValue As Boolean
        ''' <summary>
        ''' Only clears the running flag; the worker exits at its next check and any events still
        ''' queued are dropped.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                m_bRunning = False
                Me.disposedValue = True
            End If
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class
    ''' <summary>
    ''' The five waiter classes work alike: Reset stores the event type to wait for and clears the
    ''' signal, GotEvent, called on the listener thread, keeps and signals only an event of that
    ''' type, and WaitForResult blocks up to iTimeOutSec seconds and returns the event or Nothing. A
    ''' reply arriving between the request and the wait is kept, because the AutoResetEvent stays
    ''' set.
    ''' </summary>
    Public Class ReconsileEventResult
        Dim AutoReset As New AutoResetEvent(False)
        Dim m_objResult As VerifoneSdk.ReconciliationEvent
        Dim m_szWaitNotification As String = ""
        Public Sub Reset(ByVal szWaitNotification As String)
            m_szWaitNotification = szWaitNotification
            AutoReset.Reset()
        End Sub
        Public Function WaitForResult(ByVal iTimeOutSec As Integer) As VerifoneSdk.ReconciliationEvent
            ' WaitOne takes milliseconds, so 20 seconds become 20000.
            If AutoReset.WaitOne(iTimeOutSec * 1000) Then
                Return m_objResult
            Else
                Return Nothing
            End If
        End Function
        Public Sub GotEvent(ByVal objEvent As VerifoneSdk.ReconciliationEvent)
            If objEvent.Type = m_szWaitNotification Then
                m_objResult = objEvent
                AutoReset.Set()
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Used by Login, StartPaymentSession and EndSession, each with its own expected type; they
    ''' share this one instance, so each Reset replaces the expected type.
    ''' </summary>
    Public Class TransactionEventResult
        Dim AutoReset As New AutoResetEvent(False)
        Dim m_objResult As VerifoneSdk.TransactionEvent
        Dim m_szWaitNotification As String = ""
        Public Sub Reset(ByVal szWaitNotification As String)
            m_szWaitNotification = szWaitNotification
            AutoReset.Reset()
        End Sub
        Public Function WaitForResult(ByVal iTimeOutSec As Integer) As VerifoneSdk.TransactionEvent
            If AutoReset.WaitOne(iTimeOutSec * 1000) Then
                Return m_objResult
            Else
                Return Nothing
            End If
        End Function
        Public Sub GotEvent(ByVal objEvent As VerifoneSdk.TransactionEvent)
            If objEvent.Type = m_szWaitNotification Then
                m_objResult = objEvent
                AutoReset.Set()
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Used by CreateBasket, waiting for BASKET_EVENT.
    ''' </summary>
    Public Class BasketEventResult
        Dim AutoReset As New AutoResetEvent(False)
        Dim m_objResult As VerifoneSdk.BasketEvent
        Dim m_szWaitNotification As String = ""
        Public Sub Reset(ByVal szWaitNotification As String)
            m_szWaitNotification = szWaitNotification
            AutoReset.Reset()
        End Sub
        Public Function WaitForResult(ByVal iTimeOutSec As Integer) As VerifoneSdk.BasketEvent
            If AutoReset.WaitOne(iTimeOutSec * 1000) Then
                Return m_objResult
            Else
                Return Nothing
            End If
        End Function
        Public Sub GotEvent(ByVal objEvent As VerifoneSdk.BasketEvent)
            If objEvent.Type = m_szWaitNotification Then
                m_objResult = objEvent
                AutoReset.Set()
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Used by PrintText for RECEIPT_PRINTED and by PresentCustomerContent for DISPLAY_RESULT.
    ''' </summary>
    Private Class CommerceEventResult
        Dim AutoReset As New AutoResetEvent(False)
        Dim m_objResult As VerifoneSdk.CommerceEvent
        Dim m_szWaitNotification As String = ""
        Public Sub Reset(ByVal szWaitNotification As String)
            m_szWaitNotification = szWaitNotification
            AutoReset.Reset()
        End Sub
        Public Function WaitForResult(ByVal iTimeOutSec As Integer) As VerifoneSdk.CommerceEvent
            If AutoReset.WaitOne(iTimeOutSec * 1000) Then
                Return m_objResult
            Else
                Return Nothing
            End If
        End Function
        Public Sub GotEvent(ByVal objEvent As VerifoneSdk.CommerceEvent)
            If objEvent.Type = m_szWaitNotification Then
                m_objResult = objEvent
                AutoReset.Set()
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Used by RequestUserInput and PresentUserOptions for USER_INPUT_RECEIVED_EVENT; a
    ''' USER_INPUT_REQUESTED_EVENT from the terminal does not match and leaves the wait running.
    ''' </summary>
    Private Class UserInputEventResult
        Dim AutoReset As New AutoResetEvent(False)
        Dim m_objResult As VerifoneSdk.UserInputEvent
        Dim m_szWaitNotification As String = ""
        Public Sub Reset(ByVal szWaitNotification As String)
            m_szWaitNotification = szWaitNotification
            AutoReset.Reset()
        End Sub
        Public Function WaitForResult(ByVal iTimeOutSec As Integer) As VerifoneSdk.UserInputEvent
            If AutoReset.WaitOne(iTimeOutSec * 1000) Then
                Return m_objResult
            Else
                Return Nothing
            End If
        End Function
        Public Sub GotEvent(ByVal objEvent As VerifoneSdk.UserInputEvent)
            If objEvent.Type = m_szWaitNotification Then
                m_objResult = objEvent
                AutoReset.Set()
            End If
        End Sub
    End Class

    Private m_objTransactionEvent As New TransactionEventResult
    Private m_objReconsileEvent As New ReconsileEventResult
    Private m_objPaySessionArgs As PaymentSessionArgs
    Private m_objBasketEvent As New BasketEventResult
    Private m_objUserInputEvent As New UserInputEventResult
    Private m_objCommerceEvent As New CommerceEventResult
    ''' <summary>
    ''' Declared WithEvents so m_objEventQueue_OnNewEvent handles its events; created in Initialize
    ''' and disposed by CloseInstance.
    ''' </summary>
    Private WithEvents m_objEventQueue As EventQueue = Nothing
    Private m_szAppPath As String = ""
    ''' <summary>
    ''' Request and answer exchanged with the host in pay-at-table mode: the loop fills the stage
    ''' and query data, and the subscriber answers in m_szResponseData, setting m_bIsError to have
    ''' that text shown on the terminal as an error.
    ''' </summary>
    Public Class PatEventArgs : Inherits EventArgs
        Public m_ePatStage As PayAtTableStages
        Public m_szQueryData As String = ""
        Public m_szResponseData As String = ""
        Public m_bIsError As Boolean
        Public m_szTerminalIP As String = ""
        Public m_iEftNo As Integer
        Public m_iResponseTimeout As Integer = 300
        Public m_eValueType As cTransactionBase.eSagePayGetValueType
        Public Sub New(ByVal eMsgType As PayAtTableStages, ByVal szQueryData As String)
            m_ePatStage = eMsgType
            m_szQueryData = szQueryData
        End Sub
    End Class
    ''' <summary>
    ''' Passed with OnSessionEnded, carrying the device mode and the live session object.
    ''' </summary>
    Public Class SessionEventArgs
        Inherits EventArgs
        Property m_eDeviceMode As DeviceModes
        Property m_CurrentPaymentSession As PaymentSession

        Public Sub New(ByVal eDeviceMode As DeviceModes, ByVal objPaymentSesison As PaymentSession)
            m_eDeviceMode = eDeviceMode
            m_CurrentPaymentSession = objPaymentSesison
        End Sub

    End Class
    ''' <summary>
    ''' Status raised to the host. For notifications the SDK event type goes in m_szResponseMessage
    ''' and the display text in m_szMessage1; for terminal prompts the prompt text goes in
    ''' m_szResponseMessage, with YES and NO as the first two messages.
    ''' </summary>
    Public Class StatusEventArgs : Inherits EventArgs
        Public m_eMsgType As cTransactionBase.eInstructionType
        Public m_szResponseMessage As String
        Public m_bReturnValue As Boolean
        Public m_szMessage1 As String
        Public m_szMessage2 As String
        Public m_szMessage3 As String
        Public m_szMessage4 As String
        Public m_bclearbuttons As Boolean
        Public m_szItemData As String
        Public m_szTerminalIp As String = ""
        Public m_iEftNo As Integer
        Public m_iResponseTimeout As Integer = 300
        Public m_eValueType As cTransactionBase.eSagePayGetValueType
        Public Sub New(ByVal eMsgType As cTransactionBase.eInstructionType, ByVal szResponseMessage As String, ByVal bReturnValue As Boolean, ByVal szMessage1 As String, ByVal szMessage2 As String, ByVal szMessage3 As String, ByVal szMessage4 As String, ByVal bclearbuttons As Boolean, ByVal szItemData As String, eDeviceModes As DeviceModes, iEftNo As Integer, szTerminalIp As String, eValueType As cTransactionBase.eSagePayGetValueType)
            m_eMsgType = eMsgType
            m_szResponseMessage = szResponseMessage
            m_bReturnValue = bReturnValue
            m_szMessage1 = szMessage1
            m_szMessage2 = szMessage2
            m_szMessage3 = szMessage3
            m_szMessage4 = szMessage4
            m_bclearbuttons = bclearbuttons
            m_szItemData = szItemData
            m_iEftNo = iEftNo
            m_szTerminalIp = szTerminalIp
            m_eValueType = eValueType

        End Sub
    End Class
    ''' <summary>
    ''' One table, clerk or tab held by the loop, filled from the table list and refreshed by
    ''' GetTable and ContinueTransaction; it also carries the choices made at each stage.
    ''' </summary>
    Public Class TrackData
        Public Property TrackType As Integer
        Public Property TransPos As Integer
        Public Property TrackOffset As Long
        Public Property Desc As String = ""
        Public Property IsRefund As Boolean
        Public Property SubTotal As Decimal
        Public Property Payments As Decimal
        Public Property PayMentOption As PayInFullOption
        Public Property GratuityOption As GratuityOptions
        Public Property PayMentTypeOption As PaymentTypeOptions
        Public Property Currency As String = ""
        Public Property PaymentAmount As Decimal
        Public Property GratuityValue As Decimal
        ''' <summary>
        ''' Balance still to pay, SubTotal less Payments: 45.00 with no payments leaves 45.00.
        ''' </summary>
        Public ReadOnly Property OutStanding As Decimal
            Get
                Return Me.SubTotal - Me.Payments
            End Get
        End Property
        ''' <summary>
        ''' Text for the table list and confirm prompt, chosen by TrackType: 1 uses Desc or "Clerk
        ''' &lt;offset&gt;", 2 gives "Table &lt;offset&gt;", 3 gives "Tab &lt;offset&gt;", and any
        ''' other type an empty string.
        ''' </summary>
        Public ReadOnly Property Description As String
            Get
                Select Case TrackType
                    Case 1
                        If Desc.Length > 0 Then
                            Return Desc
                        Else
                            Return "Clerk " & Me.TrackOffset
                        End If
                    Case 2
                        Return "Table " & Me.TrackOffset
                    Case 3
                        Return "Tab " & Me.TrackOffset
                    Case Else
                        Return ""
                End Select
            End Get
        End Property
    End Class
    ''' <summary>
    ''' One entry of a terminal options list; ItemNo carries the enum value of that entry.
    ''' </summary>
    Private Class OptionsRec
        Public Property ItemNo As Long
        Public Property ItemDesc As String
        Public Sub New(ByVal szDesc As String, ByVal lItemData As Long)
            ItemDesc = szDesc
            ItemNo = lItemData
        End Sub
    End Class
    ''' <summary>
    ''' Result of InitInstance and Initialize; no error means connected in counter mode, or loop
    ''' started in table mode.
    ''' </summary>
    Public Class InitResult
        Public m_bIsError As Boolean
        Public m_szError As String = ""
    End Class

    ''' <summary>
    ''' Single session object reused for every payment; the loop reads it while the queue worker
    ''' writes it.
    ''' </summary>
    Private CurrentPaymentSession As New PaymentSession
    ''' <summary>
    ''' Response object for the terminal's latest input request, kept so the host can answer later
    ''' through HandleShowButtonPrompt or HandleGetValuePrompt.
    ''' </summary>
    Private m_objUserInputEventResponse As UserInputEventResponse
    ''' <summary>
    ''' True while the pay-at-table loop thread is alive, whether it is running, sleeping or
    ''' waiting on the terminal.
    ''' </summary>
    Public ReadOnly Property PATRunning As Boolean
        Get
            If (CheckConnectionThread IsNot Nothing) Then
                If CheckConnectionThread.IsAlive Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property DeviceMode As DeviceModes
        Get
            Return m_eDevice_Mode
        End Get
    End Property
    ''' <summary>
    ''' In pay-at-table mode only m_bNeedReconsile is set. Otherwise, when an SDK exists, it logs in
    ''' first if the transaction manager reports NotLoggedIn and then closes the period; the login
    ''' result is not checked.
    ''' </summary>
    Public Sub EndOfDay()
        If DeviceMode = DeviceModes.PayAtTable Then
            m_bNeedReconsile = True
        Else
            If payment_sdk_ IsNot Nothing Then
                If payment_sdk_.TransactionManager.State = TransactionManagerState.NotLoggedIn Then
                    Me.Login(m_szuserId, m_szPassword, m_szMerchantId)
                End If
                Me.ClosePeriodAndReconcile()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Waits up to 20 seconds for an event of type "ReconciliationEvent"; an exception, a refusal
    ''' or a timeout gives Nothing.
    ''' </summary>
    Public Function ClosePeriodAndReconcile() As VerifoneSdk.ReconciliationEvent
        m_objReconsileEvent.Reset("ReconciliationEvent")
        Dim objReconciliationEvent As VerifoneSdk.ReconciliationEvent = Nothing
        Try
            If payment_sdk_.TransactionManager.ReportManager.ClosePeriodAndReconcile(Nothing).StatusCode = 0 Then
                objReconciliationEvent = m_objReconsileEvent.WaitForResult(20)
            End If
        Catch ex As Exception

        End Try
        Return objReconciliationEvent
    End Function

    ''' <summary>
    ''' Stores credentials and options and sets Running. Counter mode connects now, unless already
    ''' connected, and returns Initialize's result. Table mode starts the loop thread once and
    ''' returns an empty result at once, as connection and login happen inside the loop. NotSet only
    ''' stores the settings.
    ''' </summary>
    Public Function InitInstance(mode As DeviceModes, szUserName As String, szPassword As String, szMerchantId As String, bPromptForGratuityOnPED As Boolean, iCashMediaNo As Integer) As InitResult
        m_eDevice_Mode = mode
        Running = True
        m_szuserId = szUserName
        m_szPassword = szPassword
        m_szMerchantId = szMerchantId
        m_bPromptForGratuityOnPED = bPromptForGratuityOnPED
        m_iCashMediaNo = iCashMediaNo
        Dim objInitResult As New InitResult
        Select Case m_eDevice_Mode
            Case DeviceModes.PayAtCounter
                If Connected = False Then
                    ' The "Connecting" status is raised before Initialize blocks, so the host can
                    ' show progress.
                    RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, "", False, "Connecting", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
                    objInitResult = Initialize()
                End If

            Case DeviceModes.PayAtTable
                If CheckConnectionThread Is Nothing Then
                    CheckConnectionThread = New Thread(AddressOf CheckConnectionProc)
                    ' Background, so the loop thread does not keep the process alive on its own.
                    CheckConnectionThread.IsBackground = True
                    CheckConnectionThread.Start()
                End If
        End Select
        Return objInitResult
    End Function

    Public ReadOnly Property DEVICECONNECTION_TYPE_KEY() As String
        Get
            Select Case m_eCommsMode
                Case CommsMode.Tcpip
                    Return "tcpip"
                Case CommsMode.Usb
                    Return "usb"
                Case Else
                    Return ""
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Connects the SDK to the terminal and blocks until it reports initialized or the wait ends.
    ''' The queue, listener and SDK object are created only on first use and reused on reconnect. An
    ''' exception from InitializeFromValues, or Connected still False after the wait, gives an error
    ''' result.
    ''' </summary>
    Private Function Initialize() As InitResult
        Dim objInitResult As New InitResult
        'Configure device connection
        Dim initData As New Dictionary(Of String, String)
        ' Address and connection type passed to InitializeFromValues.
        initData.Add("DEVICE_ADDRESS_KEY", TerminalIp)
        initData.Add("DEVICE_CONNECTION_TYPE_KEY", DEVICECONNECTION_TYPE_KEY)
        'End of device connection configuration

        If m_objEventQueue Is Nothing Then
            m_objEventQueue = New EventQueue
        End If
        If listener1_ Is Nothing Then
            listener1_ = New Listener()
        End If
        If payment_sdk_ Is Nothing Then
            payment_sdk_ = New VerifoneSdk.PaymentSdk(EftNo.ToString())
            ' The log file sits in the logfiles folder under the app path, configured with a size
            ' argument of 500 * 1024 = 512000 and verbose level.
            VerifoneSdk.PaymentSdk.ConfigureLogFile(m_szAppPath & "\logfiles\P_logfile.txt", 500 * 1024)
            VerifoneSdk.PaymentSdk.ConfigureLogLevel(PsdkLogLevel.VERBOSE)
        End If
        ' When the SDK already holds device information whose address differs from TerminalIp,
        ' UseDevice is called with that stored information before initializing.
        If payment_sdk_.DeviceInformation.HasValue Then
            Dim deviceInfo As VerifoneSdk.PsdkDeviceInformation = payment_sdk_.DeviceInformation.Value
            If deviceInfo.Address IsNot Nothing Then
                If deviceInfo.Address <> Me.TerminalIp Then
                    payment_sdk_.UseDevice(deviceInfo, False)
                End If
            End If
        End If

        ' Called before initialization starts, paired with WaitForEvent_Initialize below and
        ' SetEventFlag_Initialize in HandleStatusEvent.
        SetEvent_Initialize()
        Try
            payment_sdk_.InitializeFromValues(listener1_, initData)
        Catch ex As Exception
            objInitResult.m_bIsError = True
            objInitResult.m_szError = ex.Message
        End Try
        If objInitResult.m_bIsError = False Then
            ' HandleStatusEvent sets Connected before calling SetEventFlag_Initialize, so
            ' Connected is already updated when it is read below.
            WaitForEvent_Initialize(20)
            If Me.Connected = False Then
                objInitResult.m_bIsError = True
                objInitResult.m_szError = "Failed To Connect"
            End If
        End If
        Return objInitResult
    End Function
    ''' <summary>
    ''' These three wrappers forward to the listener and do nothing while it does not exist.
    ''' </summary>
    Public Sub SetEvent_Initialize()
        If listener1_ IsNot Nothing Then
            listener1_.SetEvent_Initialize()
        End If
    End Sub
    Private Sub WaitForEvent_Initialize(timeOut As Integer)
        If listener1_ IsNot Nothing Then
            listener1_.WaitForEvent_Initialize(timeOut)
        End If
    End Sub
    Private Sub SetEventFlag_Initialize()
        If listener1_ IsNot Nothing Then
            listener1_.SetEventFlag_Initialize()
        End If
    End Sub
    ''' <summary>
    ''' Forwards any non-empty status message to the host. On STATUS_INITIALIZED it sets Connected
    ''' for a non-negative code and calls SetEventFlag_Initialize whatever the code.
    ''' </summary>
    Private Sub HandleStatusEvent(eventMsg As VerifoneSdk.Status)
        If String.IsNullOrEmpty(eventMsg.Message) = False Then
            If eventMsg.Message.Length > 0 Then
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, eventMsg.Message, "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            End If
        End If

        Select Case eventMsg.Type
            Case "STATUS_INITIALIZED"
                If eventMsg.StatusCode >= 0 Then
                    Connected = True
                End If
                SetEventFlag_Initialize()
            Case "STATUS_TEARDOWN"
                ' This event indicates that the PaymentSdk instance (payment_sdk_) has been torn down. After
                ' this event is triggered you will not be able to use the payment_sdk_ to do any
                ' more actions.
        End Select
    End Sub

    ''' <summary>
    ''' Keeps login and session flags in step with SDK events. It runs on the queue worker, after
    ''' the listener handler has already released any waiting call.
    ''' </summary>
    Private Sub HandleTransactionEvent(eventMsg As VerifoneSdk.TransactionEvent)
        Select Case eventMsg.Type
            Case "TRANSACTION_NOTIFICATION"
            Case "LOGIN_COMPLETED"
                If eventMsg.Status = 0 Then
                    Me.NeedLogon = False
                End If
            Case "LOGOUT_COMPLETED"
                ' The logout status is reset
                Me.NeedLogon = True
            Case "SESSION_ENDED"
                CurrentPaymentSession.SessionStarted = False
            Case "SESSION_STARTED"
                If eventMsg.Status = 0 Then
                    CurrentPaymentSession.SessionStarted = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Builds merchandise and totals for e, adds them to the SDK basket and waits up to 10 seconds
    ''' for BASKET_EVENT. Nothing means no basket manager, a non-zero status or a timeout.
    ''' </summary>
    Public Function CreateBasket(e As PaymentSessionArgs) As VerifoneSdk.BasketEvent
        Dim BasketEvent As VerifoneSdk.BasketEvent = Nothing
        m_objBasketEvent.Reset("BASKET_EVENT")
        If (payment_sdk_.TransactionManager.BasketManager IsNot Nothing) Then
            ' Tell Verifone about the items being ordered
            CurrentPaymentSession.CreateItems(e)

            If payment_sdk_.TransactionManager.BasketManager.AddMerchandise(CurrentPaymentSession.Merch_list, CurrentPaymentSession.CurrentAmountTotals).Status = 0 Then
                BasketEvent = m_objBasketEvent.WaitForResult(10)
            End If
        End If
        Return BasketEvent
    End Function

    ''' <summary>
    ''' Ends the SDK session and waits up to 10 seconds for SESSION_ENDED; Nothing when there is no
    ''' SDK, the call returns False, or the wait times out.
    ''' </summary>
    Public Function EndSession() As VerifoneSdk.TransactionEvent
        Dim TransEvent As VerifoneSdk.TransactionEvent = Nothing
        If payment_sdk_ IsNot Nothing Then
            m_objTransactionEvent.Reset("SESSION_ENDED")
            If payment_sdk_.TransactionManager.EndSession() Then
                TransEvent = m_objTransactionEvent.WaitForResult(10)
            End If
        End If
        Return TransEvent
    End Function

    Private Sub HandleDeviceVitalsEvent(eventMsg As VerifoneSdk.DeviceVitalsInformationEvent)
        Select Case eventMsg.Type
            Case "DEVICE_VITALS_INFORMATION_EVENT"
        End Select
    End Sub
    ''' <summary>
    ''' Maps each notification type to an upper-case status text for the host. No_Active_Request
    ''' drops the connection through TearDown so the loop reconnects; CardPresented and Starting go
    ''' out as OnTransactionStart; ForceSafUploadFailure and unlisted types raise nothing.
    ''' </summary>
    Private Sub HandleNotificationType(eventMsg As VerifoneSdk.NotificationEvent)

        Dim eNotificationType As VerifoneSdk.NotificationType = eventMsg.NotificationType
        Select Case eNotificationType
            Case VerifoneSdk.NotificationType.No_Active_Request
                Connected = False
                TearDown()
            Case VerifoneSdk.NotificationType.None
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "WAITING FOR CARD", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.WaitingForCustomerAppSelection
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "WAITING FOR CUSTOMER APP_SELECTION", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.WaitingForAccount
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "WAITING FOR ACCOUNT", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.WaitingForPin
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "WAITING FOR PIN", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.WaitingForTip
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "WAITING FOR TIP", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.WaitingForSurcharge
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "WAITING FOR SURCHARGE", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.WaitingForCurrency
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "WAITING FOR CURRENCY", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.DeviceTampered
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "DEVICE TAMPERED", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.WaitingForCash
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "WAITING FOR CASH", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.WaitingForSignature
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "WAITING FOR SIGNATURE", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.WaitingForCardEntry
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "WAITING FOR CARD ENTRY", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.WaitingForExpiryDate
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "WAITING FOR EXPIRY DATE", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.WaitingForCvv
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "WAITING FOR CVV", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.TransactionOutcome
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "TRANSACTION OUTCOME", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.CardPresented
                RaiseEvent OnTransactionStart(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "CARD PRESENTED", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.CardProcessing
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "CARD PROCESSING", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.RemoveCard
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "REMOVE CARD", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.CardRemoved
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "CARD REMOVED", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.Starting
                RaiseEvent OnTransactionStart(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "STARTING", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.RiskManagement
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "PERFORMING RISK MANAGEMENT", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.HostResponse
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "HOST RESPONSE RECEIVED", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.PrintingCashierReceipt
                ' Only this case passes the notification type as item data, in its string form.
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "PRINTING CASHIER RECEIPT", "", "", "", False, eventMsg.NotificationType, DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.PrintingCustomerReceipt
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "PRINTING CUSTOMER RECEIPT", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.WaitingForCustomerInput
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "WAITING FOR CUSTOMER INPUT", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.CardExpiredRetry
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "CARD EXPIRED RETRY", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.CardFallbackRetry
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "CARD FALLBACK RETRY", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.CardBadReadNfcRetry
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "CARD BAD READ NFC RETRY", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.CardBadReadSwipeRetry
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "CARD BAD READ SWIPE RETRY", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.CardNotSupported
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "CARD NOT SUPPORTED", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.BeginMaintenance
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "BEGIN MAINTENANCE", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.EndMaintenance
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "END MAINTENANCE", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.Connected
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "CONNECTED", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.Shutdown
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "SHUTDOWN", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.Other
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "OTHER", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.Internal
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "INTERNAL", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.SaleAdmin
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "SALE ADMIN", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.NoActiveRequest
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "NO ACTIVE REQUEST", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.DeviceInformationUpdate
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "DEVICE INFORMATION UPDATE", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.SafStatusUpdate
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "SAF STATUS UPDATE", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.BeginConfiguration
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "BEGIN CONFIGURATION", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.EndConfiguration
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "END CONFIGURATION", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.SafUploadFailure
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, False, "SAF UPLOAD FAILURE", "", "", "", False, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            Case VerifoneSdk.NotificationType.ForceSafUploadFailure
        End Select
    End Sub

    ''' <summary>
    ''' Asks the SDK to abort the current transaction. Returns True on status 0; any other status
    ''' falls through to the Boolean default, False.
    ''' </summary>
    Public Function CancelTransaction() As Boolean
        If payment_sdk_.TransactionManager.Abort().StatusCode = 0 Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Resets and recreates the session objects for e, starts an SDK session with the new
    ''' transaction and waits up to 10 seconds for SESSION_STARTED. The event's status is not
    ''' checked here; HandleTransactionEvent sets SessionStarted only for status 0.
    ''' </summary>
    Private Function StartPaymentSession(e As PaymentSessionArgs) As VerifoneSdk.TransactionEvent
        m_objTransactionEvent.Reset("SESSION_STARTED")
        Dim transactionEvent As VerifoneSdk.TransactionEvent = Nothing

        CurrentPaymentSession.Reset()
        CurrentPaymentSession.Create(e)

        If payment_sdk_.TransactionManager.StartSession(CurrentPaymentSession.transaction) Then
            transactionEvent = m_objTransactionEvent.WaitForResult(10)
            If Not transactionEvent Is Nothing Then
                RaiseEvent OnTransactionSent(Me)
            End If

        End If
        Return transactionEvent

    End Function
    ''' <summary>
    ''' Answers the stored terminal request with a host button press. Only CONFIRM is handled: 1
    ''' means yes and any other value no. Nothing is sent while no request is stored.
    ''' </summary>
    Public Sub HandleShowButtonPrompt(eType As InputType, iButtonResponse As Integer)
        If m_objUserInputEventResponse IsNot Nothing Then
            Select Case eType
                Case InputType.CONFIRM
                    If iButtonResponse = 1 Then
                        m_objUserInputEventResponse.ResponseValues.IsConfirmed = True
                    Else
                        m_objUserInputEventResponse.ResponseValues.IsConfirmed = False
                    End If
                    payment_sdk_.TransactionManager.SendInputResponse(m_objUserInputEventResponse)

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Answers a COMPLEX_INPUT request with the host's text; other types are ignored.
    ''' </summary>
    Public Sub HandleGetValuePrompt(eType As InputType, szResponse As String)
        If m_objUserInputEventResponse IsNot Nothing Then
            Select Case eType
                Case InputType.COMPLEX_INPUT
                    m_objUserInputEventResponse.ResponseValues.Value = szResponse
                    payment_sdk_.TransactionManager.SendInputResponse(m_objUserInputEventResponse)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Stores a response object for the request and asks the host to show it: raw input type 6 as a
    ''' YES/NO button prompt, 4 as an alphanumeric value prompt. Other types get a stored response
    ''' but no prompt. The input type travels as item data.
    ''' </summary>
    Private Sub HandleUserInputRequest(eventMsg As VerifoneSdk.UserInputEvent)
        If eventMsg.RequestParameters IsNot Nothing Then
            m_objUserInputEventResponse = eventMsg.GenerateUserInputEventResponse()
            If eventMsg.RequestParameters.InputType = 6 Then
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.ShowButtonPrompt, eventMsg.RequestParameters.Content, False, "YES", "NO", "", "", True, eventMsg.RequestParameters.InputType, DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric))
            ElseIf eventMsg.RequestParameters.InputType = 4 Then
                RaiseEvent OnStatusMessage(Me, New StatusEventArgs(cTransactionBase.eInstructionType.GetValue, eventMsg.RequestParameters.Content, False, "YES", "NO", "", "", True, eventMsg.RequestParameters.InputType, DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.AlphaNumeric))
            End If
        End If
    End Sub


    Private Sub HandleNotificationEvent(eventMsg As VerifoneSdk.NotificationEvent)
        Select Case eventMsg.Type
            Case "NOTIFICATION_EVENT"
                HandleNotificationType(eventMsg)
        End Select
    End Sub
    ''' <summary>
    ''' USER_INPUT_RECEIVED_EVENT needs nothing here, because the listener handler has already
    ''' released the waiting RequestUserInput or PresentUserOptions call.
    ''' </summary>
    Private Sub HandleUserInputEvent(eventMsg As VerifoneSdk.UserInputEvent)
        Select Case eventMsg.Type
            Case "USER_INPUT_RECEIVED_EVENT"
            Case "USER_INPUT_REQUESTED_EVENT"
                HandleUserInputRequest(eventMsg)
        End Select
    End Sub
    ''' <summary>
    ''' Uses the SDK basket manager's current totals, not the session's own copy, as the requested
    ''' amounts; refunds go to ProcessRefund and everything else to StartPayment. The returned
    ''' status is only the SDK's acceptance, and the outcome arrives as PaymentCompleted events.
    ''' </summary>
    Public Function CreatePayment(e As PaymentSessionArgs) As VerifoneSdk.Status
        Dim totals As VerifoneSdk.AmountTotals = payment_sdk_.TransactionManager.BasketManager.CurrentAmountTotals
        CurrentPaymentSession.CreatePayment(totals, e)
        Dim results As VerifoneSdk.Status
        If e.IsRefund Then
            results = payment_sdk_.TransactionManager.ProcessRefund(CurrentPaymentSession.PaymentItem)
        Else
            results = payment_sdk_.TransactionManager.StartPayment(CurrentPaymentSession.PaymentItem)
        End If
        Return results


    End Function
    ''' <summary>
    ''' Basket, commerce and reconciliation replies are passed to their waiters by the listener
    ''' handler, so these queued copies are only matched by type with no further action.
    ''' </summary>
    Private Sub HandleBasketEvent(eventMsg As VerifoneSdk.BasketEvent)
        Select Case eventMsg.Type
            Case "BASKET_EVENT"

        End Select

    End Sub

    Private Sub HandleCommerceEvent(eventMsg As VerifoneSdk.CommerceEvent)
        Select Case eventMsg.Type
            Case "DISPLAY_RESULT"
            Case "STATUS_ERROR"
            Case "RECEIPT_PRINTED"
        End Select
    End Sub

    Private Sub HandlePrintEvent(eventMsg As VerifoneSdk.PrintEvent)
        Select Case eventMsg.Type
        End Select
    End Sub
    Private Sub HandleReconciliationEvent(eventMsg As VerifoneSdk.ReconciliationEvent)
        Select Case eventMsg.Type
            Case "ReconciliationEvent"
        End Select
    End Sub

    ''' <summary>
    ''' Records the outcome on the shared session. TRANSACTION_PAYMENT_COMPLETED keeps the payment
    ''' on success or the error text otherwise. TRANSACTION_ENDED takes the transaction's first
    ''' payment; on a non-zero status other than -11 only when one exists, and on -11 the previous
    ''' result stays. OnTransactionResult is raised for every event reaching here, whatever its
    ''' type.
    ''' </summary>
    Private Sub HandlePaymentCompletedEvent(eventMsg As VerifoneSdk.PaymentCompletedEvent)
        Select Case eventMsg.Type
            Case "TRANSACTION_PAYMENT_COMPLETED"
                If eventMsg.Status = 0 Then
                    CurrentPaymentSession.PayMentResult = eventMsg.Payment
                Else
                    CurrentPaymentSession.IsError = True
                    CurrentPaymentSession.ErrorMessage = eventMsg.Message
                End If

            Case "TRANSACTION_ENDED"
                If eventMsg.Status = 0 Then
                    CurrentPaymentSession.PayMentResult = eventMsg.Transaction.Payments(0)
                Else
                    If Not eventMsg.Status = -11 Then

                        If Not eventMsg.Transaction Is Nothing Then
                            If Not eventMsg.Transaction.Payments Is Nothing Then
                                If eventMsg.Transaction.Payments.Count > 0 Then
                                    CurrentPaymentSession.PayMentResult = eventMsg.Transaction.Payments(0)
                                End If
                            End If
                        End If

                    End If

                End If

        End Select
        RaiseEvent OnTransactionResult(Me, CurrentPaymentSession)
        ' Sleep(0) yields the rest of the worker's time slice.
        Thread.Sleep(0)
    End Sub

    ''' <summary>
    ''' Terminal address from the constructor, returned as an empty string rather than Nothing; used
    ''' as the SDK device address and in every status event.
    ''' </summary>
    Public ReadOnly Property TerminalIp As String
        Get
            If String.IsNullOrEmpty(m_szIpAddress) Then
                Return String.Empty
            Else
                Return m_szIpAddress
            End If
        End Get

    End Property

    ''' <summary>
    ''' Instance id from the constructor, passed to the SDK constructor as text and sent in every
    ''' status event.
    ''' </summary>
    Public ReadOnly Property EftNo As Integer
        Get
            Return m_iInstanceId
        End Get
    End Property


    ''' <summary>
    ''' Stops the loop at its next check of Running, shuts the queue worker down, disposes the SDK,
    ''' ignoring any exception, and the listener, and resets connection state to NotSet. The loop
    ''' thread is not joined; only its reference is dropped, so a later pay-at-table InitInstance
    ''' starts a fresh thread.
    ''' </summary>
    Public Sub CloseInstance()
        Running = False
        If m_objEventQueue IsNot Nothing Then
            m_objEventQueue.Dispose()
            m_objEventQueue = Nothing
        End If
        If payment_sdk_ IsNot Nothing Then
            Log.c(m_szAppPath, Log.eLogType.eEFTConnectV3, "payment_sdk_ Dispose " & Me.TerminalIp)
            Try


                payment_sdk_.Dispose()
            Catch ex As Exception

            End Try

            payment_sdk_ = Nothing
        End If
        If listener1_ IsNot Nothing Then
            listener1_.Dispose()
            listener1_ = Nothing
        End If
        NeedLogon = True
        Me.Connected = False
        m_eDevice_Mode = DeviceModes.NotSet
        If (CheckConnectionThread IsNot Nothing) Then
            CheckConnectionThread = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Loop condition for the pay-at-table thread; set by InitInstance and cleared by
    ''' CloseInstance.
    ''' </summary>
    Private Property Running As Boolean = False
    Private Property CheckConnectionThread As Thread = Nothing

    ''' <summary>
    ''' Runs for every SDK callback. Each event is queued for ordered handling on the worker and,
    ''' for the five reply types, also handed straight to its waiter, so blocking calls return
    ''' without waiting on the queue. Events arriving while no queue exists, before Initialize or
    ''' after CloseInstance, are dropped.
    ''' </summary>
    Private Sub listener1__Notification(sender As Object, e As Listener.ProcessEventArgs) Handles listener1_.Notification
        If e.StatusCode <> 0 Then
            Thread.Sleep(0)
        End If
        If m_objEventQueue IsNot Nothing Then


            m_objEventQueue.AddEvent(e)
            ' A synthetic EndTheSession marker is queued right after each PaymentCompleted event,
            ' so OnSessionEnded always follows the result handling.
            If e.EventType = Listener.EventTypes.PaymentCompleted Then
                Dim objEndEvent As New Listener.ProcessEventArgs
                objEndEvent.EventType = Listener.EventTypes.EndTheSession
                m_objEventQueue.AddEvent(objEndEvent)
            End If
            Select Case e.EventType
                Case Listener.EventTypes.TransactionEvent
                    m_objTransactionEvent.GotEvent(e.transactionEvent)
                Case Listener.EventTypes.BasketEvent
                    m_objBasketEvent.GotEvent(e.basketEvent)
                Case Listener.EventTypes.UserInput
                    m_objUserInputEvent.GotEvent(e.userInputEvent)
                Case Listener.EventTypes.CommerceEvent
                    m_objCommerceEvent.GotEvent(e.commerceEvent)
                Case Listener.EventTypes.ReconciliationEvent
                    m_objReconsileEvent.GotEvent(e.reconciliationEvent)

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Dispatches queued events by type on the worker thread; UpdateBasket and unlisted types are
    ''' ignored.
    ''' </summary>
    Private Sub m_objEventQueue_OnNewEvent(sender As Object, e As Listener.ProcessEventArgs) Handles m_objEventQueue.OnNewEvent
        Select Case e.EventType
            Case Listener.EventTypes.Status
                HandleStatusEvent(e.statusEvent)
            Case Listener.EventTypes.TransactionEvent
                HandleTransactionEvent(e.transactionEvent)
            Case Listener.EventTypes.DeviceVitalsInformation
                HandleDeviceVitalsEvent(e.deviceVitalsInformationEvent)

            Case Listener.EventTypes.Notification
                HandleNotificationEvent(e.notificationEvent)
            Case Listener.EventTypes.UserInput
                HandleUserInputEvent(e.userInputEvent)
            Case Listener.EventTypes.BasketEvent
                HandleBasketEvent(e.basketEvent)
            Case Listener.EventTypes.UpdateBasket

            Case Listener.EventTypes.CommerceEvent
                HandleCommerceEvent(e.commerceEvent)
            Case Listener.EventTypes.PaymentCompleted
                HandlePaymentCompletedEvent(e.paymentCompletedEvent)
            Case Listener.EventTypes.PrintEvent
                HandlePrintEvent(e.printEvent)
            Case Listener.EventTypes.ReconciliationEvent
                HandleReconciliationEvent(e.reconciliationEvent)

            ' Ends a payment for both the host and the loop: it raises OnSessionEnded, moves the
            ' loop from WaitingForPayment to ContinueTransaction and clears PaymentInProgress. In
            ' counter mode the stage change has no effect, since only the loop reads PatStage.
            Case Listener.EventTypes.EndTheSession
                RaiseEvent OnSessionEnded(Me, New SessionEventArgs(Me.m_eDevice_Mode, CurrentPaymentSession))
                PatStage = PayAtTableStages.ContinueTransaction
                CurrentPaymentSession.PaymentInProgress = False
        End Select
    End Sub

End Class
End Namespace
