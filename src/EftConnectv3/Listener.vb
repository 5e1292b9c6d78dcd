Imports System.Threading
Imports VerifoneSdk

Namespace EFTConnectV3.EftConnectv3
''' <summary>
''' Turns each SDK callback into one Notification event. Every handler builds a fresh
''' ProcessEventArgs, sets EventType, fills the single matching event property and copies the
''' event's status into StatusCode before raising.
''' </summary>
Public Class Listener
    Inherits CommerceListener2

    ''' <summary>
    ''' The only event this class raises, shared by every callback, so a subscriber receives all
    ''' kinds and must branch on e.EventType, then read just the paired payload property. With
    ''' nothing subscribed the callbacks still build their arguments and return normally.
    ''' </summary>
    Public Event Notification As EventHandler(Of ProcessEventArgs)
    ''' <summary>
    ''' Nothing until SetEvent_Initialize creates it. The three _Initialize members below all
    ''' tolerate that state.
    ''' </summary>
    Public Property AutoReset_Initialize As AutoResetEvent = Nothing

    ''' <summary>
    ''' Exactly one event property is set per instance, the one named by EventType, and all others
    ''' stay Nothing. IsSuccessful is always True here, so failures show only in StatusCode or in
    ''' the event object itself.
    ''' </summary>
    Public Class ProcessEventArgs
        Inherits EventArgs

        Public Property IsSuccessful As Boolean
        ''' <summary>
        ''' Written by OnNotificationEvent just before raising, so it holds the id of the SDK thread
        ''' that made the callback, not the thread that subscribed. A subscriber can compare it with
        ''' the UI thread's id to decide whether it must marshal.
        ''' </summary>
        Public Property ThreadId As Integer
        ''' <summary>
        ''' Holds sdk_event.Status for every handler except HandleStatus, which copies
        ''' Status.StatusCode instead. It is stored as an Integer, so subscribers compare numbers
        ''' rather than SDK objects.
        ''' </summary>
        Public Property StatusCode As Integer
        ''' <summary>
        ''' Defaults to None, value 0, on a new instance until a handler assigns it. Every Handle
        ''' override here assigns it before raising.
        ''' </summary>
        Public Property EventType As EventTypes
        ''' <summary>
        ''' Filled only when EventType is Notification, value 2, not when it is a member named after
        ''' this property.
        ''' </summary>
        Public Property notificationEvent As NotificationEvent
        ''' <summary>
        ''' Filled only when EventType is Status, value 1, and only by HandleStatus.
        ''' </summary>
        Public Property statusEvent As Status
        Public Property transactionEvent As TransactionEvent
        ''' <summary>
        ''' Paired with EventType UserInput, value 5, rather than a member named UserInputEvent.
        ''' </summary>
        Public Property userInputEvent As UserInputEvent
        ''' <summary>
        ''' Paired with EventType DeviceVitalsInformation, value 4.
        ''' </summary>
        Public Property deviceVitalsInformationEvent As DeviceVitalsInformationEvent
        ''' <summary>
        ''' Paired with EventType PaymentCompleted, value 6, rather than a member named
        ''' PaymentCompletedEvent.
        ''' </summary>
        Public Property paymentCompletedEvent As PaymentCompletedEvent
        Public Property basketEvent As BasketEvent
        Public Property commerceEvent As CommerceEvent
        Public Property basketAdjustedEvent As BasketAdjustedEvent
        Public Property amountAdjustedEvent As AmountAdjustedEvent
        Public Property scannerStateEvent As ScannerStateEvent
        Public Property scannerDataEvent As ScannerDataEvent
        Public Property pinEvent As PinEvent
        Public Property cardInformationReceivedEvent As CardInformationReceivedEvent
        Public Property deviceManagementEvent As DeviceManagementEvent
        Public Property hostAuthorizationEvent As HostAuthorizationEvent
        Public Property hostFinalizeTransactionEvent As HostFinalizeTransactionEvent
        Public Property loyaltyReceivedEvent As LoyaltyReceivedEvent
        Public Property printEvent As PrintEvent
        Public Property receiptDeliveryMethodEvent As ReceiptDeliveryMethodEvent
        Public Property reconciliationEvent As ReconciliationEvent
        Public Property reconciliationsListEvent As ReconciliationsListEvent
        Public Property storedValueCardEvent As StoredValueCardEvent
        Public Property transactionQueryEvent As TransactionQueryEvent
        ''' <summary>
        ''' Paired with EventType ConfigurationRequestEvent, value 25, and filled by
        ''' HandleTerminalConfigRequestEvent.
        ''' </summary>
        Public Property configurationRequestEvent As ConfigurationRequestEvent

    End Class

    ''' <summary>
    ''' Members before EndTheSession take implicit values 0 to 25 by position. Inserting or
    ''' reordering one shifts every later value for code that stores or compares them as numbers. No
    ''' handler in this class raises None or EndTheSession.
    ''' </summary>
    Public Enum EventTypes
        ''' <summary>
        ''' Value 0, the default of any unassigned EventTypes field, so a fresh ProcessEventArgs
        ''' reads None.
        ''' </summary>
        None
        Status
        Notification
        TransactionEvent
        DeviceVitalsInformation
        UserInput
        PaymentCompleted
        BasketEvent
        CommerceEvent
        BasketAdjustedEvent
        AmountAdjustedEvent
        ScannerStateEvent
        ScannerDataEvent
        PinEvent
        CardInformationReceivedEvent
        DeviceManagementEvent
        HostAuthorizationEvent
        HostFinalizeTransactionEvent
        LoyaltyReceivedEvent
        PrintEvent
        ReceiptDeliveryMethodEvent
        ReconciliationEvent
        ReconciliationsListEvent
        StoredValueCardEvent
        TransactionQueryEvent
        ''' <summary>
        ''' Raised by HandleTerminalConfigRequestEvent, whose name differs from this member.
        ''' </summary>
        ConfigurationRequestEvent
        ''' <summary>
        ''' The explicit 9999 lies outside the positional run 0 to 25, so inserting members above it
        ''' does not move it. A member added after it would take 10000.
        ''' </summary>
        EndTheSession = 9999
    End Enum

    ''' <summary>
    ''' ThreadId records the thread the SDK delivered the callback on, and any value set earlier is
    ''' overwritten. RaiseEvent runs every subscriber synchronously on that thread, so Windows Forms
    ''' handlers must marshal to the UI thread themselves. An exception thrown by a subscriber
    ''' propagates out of the Handle override that called this.
    ''' </summary>
    Protected Overridable Sub OnNotificationEvent(ByVal e As ProcessEventArgs)
        e.ThreadId = Thread.CurrentThread.ManagedThreadId
        ' RaiseEvent does nothing when no handler is attached, so the callbacks need no subscriber
        ' check. Attached handlers run one after another in the order they were added.
        RaiseEvent Notification(Me, e)
    End Sub

    ''' <summary>
    ''' Does nothing while the handle is Nothing, so signalling before SetEvent_Initialize has no
    ''' effect. Each Set releases at most one waiting thread.
    ''' </summary>
    Public Sub SetEventFlag_Initialize()
        ' Setting an AutoResetEvent that is already signalled leaves it signalled once. Two calls
        ' before any wait therefore release a single waiter, and the second signal is not counted.
        If AutoReset_Initialize IsNot Nothing Then
            AutoReset_Initialize.Set()
        End If
    End Sub

    ''' <summary>
    ''' Call this before starting the terminal's initialization. Reset discards a signal left from
    ''' an earlier run, so a Set that arrives before this call is lost either way.
    ''' </summary>
    Public Sub SetEvent_Initialize()
        If AutoReset_Initialize Is Nothing Then
            ' Created unsignalled, so the first WaitForEvent_Initialize blocks until
            ' SetEventFlag_Initialize runs.
            AutoReset_Initialize = New AutoResetEvent(False)
        Else
            ' Keeps the existing handle instead of replacing it. A thread already blocked in
            ' WaitForEvent_Initialize is waiting on this same object and still wakes on the next
            ' Set.
            AutoReset_Initialize.Reset()
        End If
    End Sub

    ''' <summary>
    ''' Returns False both on timeout and when SetEvent_Initialize was never called, so callers
    ''' cannot tell a missing handle from a slow terminal. A successful wait consumes the signal
    ''' because the event is auto-reset, so a second wait blocks until the next Set.
    ''' </summary>
    Public Function WaitForEvent_Initialize(timeOut As Integer) As Boolean
        ' Starts False, and that is the value returned without any wait when the handle is
        ' Nothing.
        Dim wasItSignaled As Boolean
        ' The handle is read once here. The wait then runs on whatever instance was present at
        ' that moment.
        If AutoReset_Initialize IsNot Nothing Then
            ' The timeout is in seconds and is scaled to milliseconds, so 30 waits 30000 ms. Zero
            ' only tests the current state without blocking. A negative value gives a negative
            ' millisecond count that WaitOne rejects, because -1 second is -1000 ms, not the -1 ms
            ' meaning infinite. Values above 2147483 seconds overflow the Integer product.
            wasItSignaled = AutoReset_Initialize.WaitOne(timeOut * 1000)
        End If
        Return wasItSignaled
    End Function

    ''' <summary>
    ''' Each Handle override follows this shape. It builds one ProcessEventArgs, tags it with an
    ''' EventTypes member and the matching payload property, copies the status into StatusCode and
    ''' raises through OnNotificationEvent on the SDK's calling thread. This one is tagged PinEvent,
    ''' value 13, with the payload in pinEvent.
    ''' </summary>
    Overrides Sub HandlePinEvent(sdk_event As PinEvent)
        ' A new instance per callback, so args that a subscriber keeps are not altered by later
        ' callbacks from this class.
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            ' When adding a handler, set EventType and its payload property as a matching pair.
            ' Subscribers branch on EventType and read only the paired property, so a mismatch
            ' leaves them reading Nothing.
            .EventType = EventTypes.PinEvent
            .pinEvent = sdk_event
            ' Reading Status dereferences sdk_event, so a Nothing event throws
            ' NullReferenceException here, before any subscriber runs.
            .StatusCode = sdk_event.Status
        End With
        ' Subscribers run synchronously inside this call. The override returns to the SDK only
        ' after all of them finish, so slow work in a subscriber holds the SDK's calling thread
        ' for that time.
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged ScannerDataEvent, value 12, with the payload in scannerDataEvent.
    ''' </summary>
    Overrides Sub HandleScannerDataEvent(sdk_event As ScannerDataEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.ScannerDataEvent
            .scannerDataEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged ScannerStateEvent, value 11. Scanner state and scanner data arrive under separate
    ''' members, so a subscriber following the scanner handles both 11 and 12.
    ''' </summary>
    Overrides Sub HandleScannerStateEvent(sdk_event As ScannerStateEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.ScannerStateEvent
            .scannerStateEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged AmountAdjustedEvent, value 10, with the payload in amountAdjustedEvent.
    ''' </summary>
    Overrides Sub HandleAmountAdjustedEvent(sdk_event As AmountAdjustedEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.AmountAdjustedEvent
            .amountAdjustedEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged BasketAdjustedEvent, value 9. This is kept apart from BasketEvent, value 7, which
    ''' HandleBasketEvent raises with a different payload property.
    ''' </summary>
    Overrides Sub HandleBasketAdjustedEvent(sdk_event As BasketAdjustedEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.BasketAdjustedEvent
            .basketAdjustedEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged BasketEvent, value 7. The payload goes in basketEvent, and basketAdjustedEvent stays
    ''' Nothing for this callback.
    ''' </summary>
    Overrides Sub HandleBasketEvent(sdk_event As BasketEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.BasketEvent
            .basketEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged CardInformationReceivedEvent, value 14, with the payload in
    ''' cardInformationReceivedEvent.
    ''' </summary>
    Overrides Sub HandleCardInformationReceivedEvent(sdk_event As CardInformationReceivedEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.CardInformationReceivedEvent
            .cardInformationReceivedEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged CommerceEvent, value 8, with the payload in commerceEvent.
    ''' </summary>
    Overrides Sub HandleCommerceEvent(sdk_event As CommerceEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.CommerceEvent
            .commerceEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged DeviceManagementEvent, value 15, with the payload in deviceManagementEvent.
    ''' </summary>
    Overrides Sub HandleDeviceManagementEvent(sdk_event As DeviceManagementEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.DeviceManagementEvent
            .deviceManagementEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged HostAuthorizationEvent, value 16, with the payload in hostAuthorizationEvent.
    ''' </summary>
    Overrides Sub HandleHostAuthorizationEvent(sdk_event As HostAuthorizationEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.HostAuthorizationEvent
            .hostAuthorizationEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged HostFinalizeTransactionEvent, value 17, separate from HostAuthorizationEvent, value
    ''' 16, raised just above.
    ''' </summary>
    Overrides Sub HandleHostFinalizeTransactionEvent(sdk_event As HostFinalizeTransactionEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.HostFinalizeTransactionEvent
            .hostFinalizeTransactionEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged LoyaltyReceivedEvent, value 18, with the payload in loyaltyReceivedEvent.
    ''' </summary>
    Overrides Sub HandleLoyaltyReceivedEvent(sdk_event As LoyaltyReceivedEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.LoyaltyReceivedEvent
            .loyaltyReceivedEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged Notification, value 2, with the payload in notificationEvent. The SDK's notification
    ''' is only one of the callbacks that raise the class's Notification event, so subscribers must
    ''' check EventType rather than assume this kind.
    ''' </summary>
    Overrides Sub HandleNotificationEvent(sdk_event As NotificationEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.Notification
            .notificationEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged PaymentCompleted, value 6, though the payload property is named
    ''' paymentCompletedEvent.
    ''' </summary>
    Overrides Sub HandlePaymentCompletedEvent(sdk_event As PaymentCompletedEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.PaymentCompleted
            .paymentCompletedEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged PrintEvent, value 19, with the payload in printEvent.
    ''' </summary>
    Overrides Sub HandlePrintEvent(sdk_event As PrintEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.PrintEvent
            .printEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged ReceiptDeliveryMethodEvent, value 20, with the payload in receiptDeliveryMethodEvent.
    ''' </summary>
    Overrides Sub HandleReceiptDeliveryMethodEvent(sdk_event As ReceiptDeliveryMethodEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.ReceiptDeliveryMethodEvent
            .receiptDeliveryMethodEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged ReconciliationEvent, value 21, for a single reconciliation. A list of them arrives as
    ''' ReconciliationsListEvent, value 22.
    ''' </summary>
    Overrides Sub HandleReconciliationEvent(sdk_event As ReconciliationEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.ReconciliationEvent
            .reconciliationEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged ReconciliationsListEvent, value 22, with the payload in reconciliationsListEvent.
    ''' </summary>
    Overrides Sub HandleReconciliationsListEvent(sdk_event As ReconciliationsListEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.ReconciliationsListEvent
            .reconciliationsListEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged Status, value 1. The payload goes in statusEvent, whose name differs from both the
    ''' SDK type and the enum member.
    ''' </summary>
    Overrides Sub HandleStatus(status As Status)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.Status
            ' The parameter is named status, so inside this method that name refers to the
            ' callback argument.
            .statusEvent = status
            ' Status reports its code through StatusCode, unlike the other SDK events here, which
            ' use Status.
            .StatusCode = status.StatusCode
        End With
        ' Raised before the trailing read of status.Type, so subscribers have already run when
        ' that line executes.
        OnNotificationEvent(args)
        status.Type.ToString()
    End Sub

    ''' <summary>
    ''' Tagged StoredValueCardEvent, value 23, with the payload in storedValueCardEvent.
    ''' </summary>
    Overrides Sub HandleStoredValueCardEvent(sdk_event As StoredValueCardEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.StoredValueCardEvent
            .storedValueCardEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged TransactionEvent, value 3, with the payload in transactionEvent. A transaction query
    ''' result arrives separately as TransactionQueryEvent, value 24.
    ''' </summary>
    Overrides Sub HandleTransactionEvent(sdk_event As TransactionEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.TransactionEvent
            .transactionEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged TransactionQueryEvent, value 24, with the payload in transactionQueryEvent.
    ''' </summary>
    Overrides Sub HandleTransactionQueryEvent(sdk_event As TransactionQueryEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.TransactionQueryEvent
            .transactionQueryEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged UserInput, value 5, though the payload property is userInputEvent.
    ''' </summary>
    Overrides Sub HandleUserInputEvent(sdk_event As UserInputEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.UserInput
            .userInputEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Tagged DeviceVitalsInformation, value 4, though the payload property is
    ''' deviceVitalsInformationEvent.
    ''' </summary>
    Overrides Sub HandleDeviceVitalsInformationEvent(sdk_event As DeviceVitalsInformationEvent)
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.DeviceVitalsInformation
            .deviceVitalsInformationEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Reported as ConfigurationRequestEvent, so subscribers must match on that member rather than
    ''' on a TerminalConfig name.
    ''' </summary>
    Overrides Sub HandleTerminalConfigRequestEvent(sdk_event As ConfigurationRequestEvent)
        ' Built like the other handlers. StatusCode comes from Status, as in every handler except
        ' HandleStatus.
        Dim args As New ProcessEventArgs
        With args
            .IsSuccessful = True
            .EventType = EventTypes.ConfigurationRequestEvent
            .configurationRequestEvent = sdk_event
            .StatusCode = sdk_event.Status
        End With
        OnNotificationEvent(args)
        If sdk_event.Type IsNot Nothing Then
            sdk_event.Type.ToString()
        End If
        sdk_event.Status.ToString()
        If sdk_event.Message IsNot Nothing Then
            sdk_event.Message.ToString()
        End If
    End Sub

End Class
End Namespace
