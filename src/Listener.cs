/*
 * Turns each payment-terminal callback from the VerifoneSdk listener base into one .NET event.
 * Every overridden handler packs the SDK object into a new ProcessEventArgs, tags it with an
 * EventTypes value and a status code, and raises Notification synchronously through
 * OnNotificationEvent, which also stamps the calling thread's id. Separately, two AutoResetEvent
 * gates let a caller block until an initialize or tear-down step is signalled. The required order
 * is to arm a gate with SetEvent_Initialize or SetEvent_TearDown, start the operation, have the
 * completion path call the matching SetEventFlag method, and wait with the matching WaitForEvent
 * method. Each callback gets a fresh argument object, so one callback's arguments are never reused
 * for the next.
 */
using System;
using VerifoneSdk;
using System.Threading;

namespace EFTConnectV3
{
    /// <summary>
    /// Overrides the SDK's handler methods; the SDK calls them, and nothing here decides which one
    /// runs. Each override raises Notification, so subscribers see every event, and they run on
    /// whatever thread invoked the override.
    /// </summary>
    public class Listener : VerifoneSdk.CommerceListener2
    {
        #region Data members
        /// <summary>
        /// Gate for the initialize step. It is null until SetEvent_Initialize first runs, and while
        /// it is null, signalling does nothing and waiting returns false at once. Because it is a
        /// settable public property, a caller can swap in its own AutoResetEvent, and the methods
        /// below then act on that one.
        /// </summary>
        public AutoResetEvent AutoReset_Initialize { get; set; }
        /// <summary>
        /// Same arrangement for tear-down: created or cleared by SetEvent_TearDown, signalled by
        /// SetEventFlag_TearDown, and waited on by WaitForEvent_TearDown.
        /// </summary>
        public AutoResetEvent AutoReset_TearDown { get; set; }

        /// <summary>
        /// Argument object built fresh by each handler. Exactly one of the SDK event properties
        /// below is filled, the one matching EventType, and the rest stay null. Subscribers should
        /// switch on EventType before reading a property; for example, an EventTypes.PrintEvent
        /// argument has printEvent set and transactionEvent null.
        /// </summary>
        public class ProcessEventArgs : EventArgs
        {
            /// <summary>
            /// Every handler in this class sets this to true, whatever status the SDK reports. Any
            /// outcome information is carried by StatusCode and the SDK object instead.
            /// </summary>
            public bool IsSuccessful
            {
                get;
                set;
            }

            /// <summary>
            /// Managed id of the thread that ran the handler. OnNotificationEvent writes it just
            /// before subscribers are called, overwriting any value set earlier.
            /// </summary>
            public int ThreadId
            {
                get;
                set;
            }

            /// <summary>
            /// Copied from the SDK event's Status property, or from StatusCode for the Status
            /// callback. This class does not interpret the number.
            /// </summary>
            public int StatusCode
            {
                get;
                set;
            }

            /// <summary>
            /// Tells which SDK property is populated. The names don't always match: Notification
            /// goes with notificationEvent, UserInput with userInputEvent, PaymentCompleted with
            /// paymentCompletedEvent, DeviceVitalsInformation with deviceVitalsInformationEvent,
            /// and Status with statusEvent.
            /// </summary>
            public EventTypes EventType
            {
                get;
                set;
            }

            // event object of type NotificationEvent
            public NotificationEvent notificationEvent
            {
                get;
                set;
            }

            // event object of type Status
            public Status statusEvent
            {
                get;
                set;
            }

            // event object of type TransactionEvent
            public TransactionEvent transactionEvent
            {
                get;
                set;
            }

            // event object of type UserInputEvent
            public UserInputEvent userInputEvent
            {
                get;
                set;
            }

            // event object of type DeviceVitalsInformationEvent
            public DeviceVitalsInformationEvent deviceVitalsInformationEvent
            {
                get;
                set;
            }

            // event object of type PaymentCompletedEvent
            public PaymentCompletedEvent paymentCompletedEvent
            {
                get;
                set;
            }

            // event object of type BasketEvent
            public BasketEvent basketEvent
            {
                get;
                set;
            }

            // event object of type CommerceEvent
            public CommerceEvent commerceEvent
            {
                get;
                set;
            }

            // event object of type BasketAdjustedEvent
            public BasketAdjustedEvent basketAdjustedEvent
            {
                get;
                set;
            }

            // event object of type AmountAdjustedEvent
            public AmountAdjustedEvent amountAdjustedEvent
            {
                get;
                set;
            }

            // event object of type ScannerStateEvent
            public ScannerStateEvent scannerStateEvent
            {
                get;
                set;
            }

            // event object of type ScannerDataEvent
            public ScannerDataEvent scannerDataEvent
            {
                get;
                set;
            }

            // event object of type PinEvent
            public PinEvent pinEvent
            {
                get;
                set;
            }

            // event object of type CardInformationReceivedEvent
            public CardInformationReceivedEvent cardInformationReceivedEvent
            {
                get;
                set;
            }

            // event object of type DeviceManagementEvent
            public DeviceManagementEvent deviceManagementEvent
            {
                get;
                set;
            }

            // event object of type HostAuthorizationEvent
            public HostAuthorizationEvent hostAuthorizationEvent
            {
                get;
                set;
            }

            // event object of type HostFinalizeTransactionEvent
            public HostFinalizeTransactionEvent hostFinalizeTransactionEvent
            {
                get;
                set;
            }

            // event object of type LoyaltyReceivedEvent
            public LoyaltyReceivedEvent loyaltyReceivedEvent
            {
                get;
                set;
            }

            // event object of type PrintEvent
            public PrintEvent printEvent
            {
                get;
                set;
            }

            // event object of type ReceiptDeliveryMethodEvent
            public ReceiptDeliveryMethodEvent receiptDeliveryMethodEvent
            {
                get;
                set;
            }

            // event object of type ReconciliationEvent
            public ReconciliationEvent reconciliationEvent
            {
                get;
                set;
            }

            // event object of type ReconciliationsListEvent
            public ReconciliationsListEvent reconciliationsListEvent
            {
                get;
                set;
            }

            // event object of type StoredValueCardEvent
            public StoredValueCardEvent storedValueCardEvent
            {
                get;
                set;
            }

            // event object of type TransactionQueryEvent
            public TransactionQueryEvent transactionQueryEvent
            {
                get;
                set;
            }

            // event object of type ConfigurationRequestEvent
            public ConfigurationRequestEvent configurationRequestEvent
            {
                get;
                set;
            }
        }

        #endregion

        #region events
        /// <summary>
        /// Single outbound channel for all SDK callbacks. Subscribers are called synchronously, so
        /// a slow or blocking subscriber holds up the handler that raised the event. An exception
        /// thrown by a subscriber propagates back through the handler method to whoever invoked it.
        /// </summary>
        public event EventHandler<ProcessEventArgs> Notification;

        /// <summary>
        /// Protected virtual so a subclass can intercept every event in one place. An override that
        /// skips the base call suppresses both the thread stamp and the Notification event.
        /// </summary>
        protected virtual void OnNotificationEvent(ProcessEventArgs e)
        {
            // Stamped here rather than in each handler, so every event gets it in one spot.
            e.ThreadId = Thread.CurrentThread.ManagedThreadId;
            // Copying the delegate to a local means a subscriber removed on another thread between
            // the null check and the call can't cause a null dereference. With no subscribers, the
            // event is simply dropped.
            EventHandler<ProcessEventArgs> handler = Notification;
            if (handler != null)
            {
                // Multicast invocation calls subscribers in the order they subscribed, and the
                // first exception stops the remaining ones.
                handler(this, e);
            }
        }

        /// <summary>
        /// Signals the initialize gate, releasing one waiter in WaitForEvent_Initialize. If nobody
        /// is waiting yet, the AutoResetEvent stays signalled, and the next wait returns true at
        /// once and consumes the signal. Does nothing when SetEvent_Initialize was never called.
        /// </summary>
        public void SetEventFlag_Initialize()
        {
           if( this.AutoReset_Initialize != null)
            { 
                this.AutoReset_Initialize.Set();
            }
        }

        /// <summary>
        /// Tear-down counterpart of SetEventFlag_Initialize, with the same latch behaviour: one Set
        /// satisfies exactly one later wait, and repeated Sets before a wait still count as one.
        /// </summary>
        public void SetEventFlag_TearDown()
        {
            if (this.AutoReset_TearDown != null)
            {
                this.AutoReset_TearDown.Set();
            }
        }

        /// <summary>
        /// Arms the initialize gate before an operation starts. On first use it creates the gate
        /// unsignalled; on later calls it clears any leftover signal, so a Set from an earlier
        /// round can't make the next WaitForEvent_Initialize return true immediately.
        /// </summary>
        public void SetEvent_Initialize()
        {
            if( this.AutoReset_Initialize == null)
            {
                // Created unsignalled, so a wait blocks until SetEventFlag_Initialize runs.
                this.AutoReset_Initialize = new AutoResetEvent(false);
            }
            else
            {
                // Reusing the same object rather than replacing it keeps any thread already
                // blocked in WaitOne on it waiting on the live gate.
                this.AutoReset_Initialize.Reset();
            }
        }

        /// <summary>
        /// Tear-down counterpart of SetEvent_Initialize. Call it before starting the tear-down so a
        /// stale signal is cleared and the wait observes only the new one.
        /// </summary>
        public void SetEvent_TearDown()
        {
            if (this.AutoReset_TearDown == null)
            {
                this.AutoReset_TearDown = new AutoResetEvent(false);
            }
            else
            {
                this.AutoReset_TearDown.Reset();
            }
        }

        /// <summary>
        /// timeOut is in seconds and is converted to milliseconds; for example, 30 becomes a 30000
        /// ms WaitOne. Returns true only if the gate was signalled within that time, which also
        /// resets it. Returns false on timeout, and returns false without waiting at all when the
        /// gate was never created.
        /// </summary>
        public bool WaitForEvent_Initialize(int timeOut)
        {
            bool response = false;

            if (this.AutoReset_Initialize != null)
            {
                // A timeOut of 0 makes this a non-blocking check of whether the signal has already
                // arrived.
                response = this.AutoReset_Initialize.WaitOne(timeOut * 1000);
            }

            return response;
        }

        /// <summary>
        /// Tear-down counterpart of WaitForEvent_Initialize, with the same seconds-to-milliseconds
        /// conversion and the same false result when SetEvent_TearDown was never called.
        /// </summary>
        public bool WaitForEvent_TearDown(int timeOut)
        {
            bool response = false;

            if (this.AutoReset_TearDown != null)
            {
                // As with the initialize wait, a true result consumes the signal. A second wait
                // after a single SetEventFlag_TearDown blocks again until the next signal or the
                // timeout.
                response = this.AutoReset_TearDown.WaitOne(timeOut * 1000);
            }

            return response;
        }

        #endregion

        #region handlers
        /// <summary>
        /// PIN entry callback, published as EventTypes.PinEvent with the object in pinEvent. Like
        /// every handler below, it builds a new argument, copies the SDK status into StatusCode,
        /// and raises Notification. It expects a non-null sdk_event, since reading Status from null
        /// would throw before any event is raised.
        /// </summary>
        public override void HandlePinEvent(PinEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.PinEvent;
            myEventArgs.pinEvent = sdk_event;
            // StatusCode is read before Notification is raised, so subscribers get the status the
            // SDK object held when the callback arrived.
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }

            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }

        }

        /// <summary>
        /// Scanner data callback: EventTypes.ScannerDataEvent, with the object in scannerDataEvent.
        /// </summary>
        public override void HandleScannerDataEvent(ScannerDataEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.ScannerDataEvent;
            myEventArgs.scannerDataEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }

            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }

        }

        /// <summary>
        /// Scanner state change: EventTypes.ScannerStateEvent, with the object in
        /// scannerStateEvent. State and data events arrive through separate overrides and carry
        /// different tags, so subscribers can tell them apart.
        /// </summary>
        public override void HandleScannerStateEvent(ScannerStateEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.ScannerStateEvent;
            myEventArgs.scannerStateEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }

            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }
        }

        /// <summary>
        /// Amount adjustment: EventTypes.AmountAdjustedEvent, with amountAdjustedEvent set.
        /// </summary>
        public override void HandleAmountAdjustedEvent(AmountAdjustedEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.AmountAdjustedEvent;
            myEventArgs.amountAdjustedEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }

            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }

        }

        /// <summary>
        /// Basket adjustment: EventTypes.BasketAdjustedEvent, with basketAdjustedEvent set. It
        /// differs from HandleBasketEvent only in the tag and the property that holds the object.
        /// </summary>
        public override void HandleBasketAdjustedEvent(BasketAdjustedEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.BasketAdjustedEvent;
            myEventArgs.basketAdjustedEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            var type = sdk_event.Type;

            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }
        }

        /// <summary>
        /// Basket callback: EventTypes.BasketEvent, with the object in basketEvent.
        /// </summary>
        public override void HandleBasketEvent(BasketEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.BasketEvent;
            myEventArgs.basketEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }


            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }
        }


        /// <summary>
        /// Card data callback: EventTypes.CardInformationReceivedEvent, with the object in
        /// cardInformationReceivedEvent.
        /// </summary>
        public override void HandleCardInformationReceivedEvent(CardInformationReceivedEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.CardInformationReceivedEvent;
            myEventArgs.cardInformationReceivedEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }


            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }
        }

        /// <summary>
        /// General commerce callback: EventTypes.CommerceEvent, with commerceEvent set. It is a
        /// separate override from the more specific ones, so the SDK decides which one fires for a
        /// given terminal message.
        /// </summary>
        public override void HandleCommerceEvent(CommerceEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.CommerceEvent;
            myEventArgs.commerceEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }


            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }
        }

        /// <summary>
        /// Device management callback: EventTypes.DeviceManagementEvent, with the object in
        /// deviceManagementEvent.
        /// </summary>
        public override void HandleDeviceManagementEvent(DeviceManagementEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.DeviceManagementEvent;
            myEventArgs.deviceManagementEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }


            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }
        }

        /// <summary>
        /// Host authorization callback: EventTypes.HostAuthorizationEvent, with the object in
        /// hostAuthorizationEvent. The handler only publishes the event and hands nothing back to
        /// the SDK.
        /// </summary>
        public override void HandleHostAuthorizationEvent(HostAuthorizationEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.HostAuthorizationEvent;
            myEventArgs.hostAuthorizationEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }


            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }
        }
        

        /// <summary>
        /// Host finalize callback: EventTypes.HostFinalizeTransactionEvent, with the object in
        /// hostFinalizeTransactionEvent.
        /// </summary>
        public override void HandleHostFinalizeTransactionEvent(HostFinalizeTransactionEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.HostFinalizeTransactionEvent;
            myEventArgs.hostFinalizeTransactionEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }


            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }
        }

        /// <summary>
        /// Loyalty callback: EventTypes.LoyaltyReceivedEvent, with the object in
        /// loyaltyReceivedEvent.
        /// </summary>
        public override void HandleLoyaltyReceivedEvent(LoyaltyReceivedEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.LoyaltyReceivedEvent;
            myEventArgs.loyaltyReceivedEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }


            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }
        }

        /// <summary>
        /// Generic notification callback, tagged EventTypes.Notification and stored in
        /// notificationEvent.
        /// </summary>
        public override void HandleNotificationEvent(NotificationEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.Notification;
            myEventArgs.notificationEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }


            string status = sdk_event.Status.ToString();
            if( sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }
        }

        /// <summary>
        /// Payment completion, tagged EventTypes.PaymentCompleted and stored in
        /// paymentCompletedEvent. IsSuccessful is still true whatever the payment outcome, so
        /// subscribers must check StatusCode or the SDK object.
        /// </summary>
        public override void HandlePaymentCompletedEvent(PaymentCompletedEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.PaymentCompleted;
            myEventArgs.paymentCompletedEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }

            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }

        }

        /// <summary>
        /// Print callback: EventTypes.PrintEvent, with the object in printEvent.
        /// </summary>
        public override void HandlePrintEvent(PrintEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.PrintEvent;
            myEventArgs.printEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }

            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }

        }

        /// <summary>
        /// Receipt delivery choice: EventTypes.ReceiptDeliveryMethodEvent, with the object in
        /// receiptDeliveryMethodEvent.
        /// </summary>
        public override void HandleReceiptDeliveryMethodEvent(ReceiptDeliveryMethodEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.ReceiptDeliveryMethodEvent;
            myEventArgs.receiptDeliveryMethodEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }

            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }

        }

        /// <summary>
        /// Single reconciliation result: EventTypes.ReconciliationEvent, with the object in
        /// reconciliationEvent.
        /// </summary>
        public override void HandleReconciliationEvent(ReconciliationEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.ReconciliationEvent;
            myEventArgs.reconciliationEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }

            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }

        }

        /// <summary>
        /// Reconciliation list: EventTypes.ReconciliationsListEvent, with reconciliationsListEvent
        /// set. It is kept apart from the single-reconciliation tag above.
        /// </summary>
        public override void HandleReconciliationsListEvent(ReconciliationsListEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.ReconciliationsListEvent;
            myEventArgs.reconciliationsListEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);


            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }

            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }
        }

        /// <summary>
        /// Status callback, and the only handler that tolerates a null argument. A null is ignored
        /// completely, so no Notification is raised for it.
        /// </summary>
        public override void HandleStatus(Status status)
        {
            if (status is not null)
            {
                ProcessEventArgs myEventArgs = new ProcessEventArgs();
                myEventArgs.IsSuccessful = true;
                myEventArgs.EventType = EventTypes.Status;
                myEventArgs.statusEvent = status;
                // Status objects expose the code as StatusCode rather than Status, unlike the
                // event types handled elsewhere.
                myEventArgs.StatusCode = status.StatusCode;
                OnNotificationEvent(myEventArgs);

                string type = status.Type.ToString();
            }
        }

        /// <summary>
        /// Stored value card callback: EventTypes.StoredValueCardEvent, with the object in
        /// storedValueCardEvent.
        /// </summary>
        public override void HandleStoredValueCardEvent(StoredValueCardEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.StoredValueCardEvent;
            myEventArgs.storedValueCardEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }

            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }
        }

        /// <summary>
        /// Transaction callback: EventTypes.TransactionEvent, with the object in transactionEvent.
        /// </summary>
        public override void HandleTransactionEvent(TransactionEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.TransactionEvent;
            myEventArgs.transactionEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }

            string status = sdk_event.Status.ToString();
            if( sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }


        }

        /// <summary>
        /// Transaction query result: EventTypes.TransactionQueryEvent, with the object in
        /// transactionQueryEvent.
        /// </summary>
        public override void HandleTransactionQueryEvent(TransactionQueryEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.TransactionQueryEvent;
            myEventArgs.transactionQueryEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }

            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }

        }

        /// <summary>
        /// User input callback, tagged EventTypes.UserInput and stored in userInputEvent.
        /// </summary>
        public override void HandleUserInputEvent(UserInputEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.UserInput;
            myEventArgs.userInputEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }

            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }

        }

        /// <summary>
        /// Device vitals callback, tagged EventTypes.DeviceVitalsInformation and stored in
        /// deviceVitalsInformationEvent.
        /// </summary>
        public override void HandleDeviceVitalsInformationEvent(DeviceVitalsInformationEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.DeviceVitalsInformation;
            myEventArgs.deviceVitalsInformationEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }

            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }
        }

        /// <summary>
        /// The override name and the tag differ here: the SDK's terminal configuration request is
        /// published as EventTypes.ConfigurationRequestEvent, with the object in
        /// configurationRequestEvent.
        /// </summary>
        public override void HandleTerminalConfigRequestEvent(ConfigurationRequestEvent sdk_event)
        {
            ProcessEventArgs myEventArgs = new ProcessEventArgs();
            myEventArgs.IsSuccessful = true;
            myEventArgs.EventType = EventTypes.ConfigurationRequestEvent;
            myEventArgs.configurationRequestEvent = sdk_event;
            myEventArgs.StatusCode = sdk_event.Status;
            OnNotificationEvent(myEventArgs);

            if (sdk_event.Type != null)
            {
                string type = sdk_event.Type.ToString();
            }

            string status = sdk_event.Status.ToString();
            if (sdk_event.Message != null)
            {
                string message = sdk_event.Message.ToString();
            }
        }

        /// <summary>
        /// Tag carried in ProcessEventArgs.EventType. Values follow declaration order from None =
        /// 0, so Status is 1 and ConfigurationRequestEvent is 25. Inserting a member in the middle
        /// renumbers everything after it; EndTheSession keeps 9999 because it is set explicitly.
        /// </summary>
        public enum EventTypes
        {
            /// <summary>
            /// Default for a ProcessEventArgs that is never given a type; no handler here uses it.
            /// </summary>
            None,
            Status,
            Notification,
            TransactionEvent,
            DeviceVitalsInformation,
            UserInput,
            PaymentCompleted,
            BasketEvent,
            CommerceEvent,
            BasketAdjustedEvent,
            AmountAdjustedEvent,
            ScannerStateEvent,
            ScannerDataEvent,
            PinEvent,
            CardInformationReceivedEvent,
            DeviceManagementEvent,
            HostAuthorizationEvent,
            HostFinalizeTransactionEvent,
            LoyaltyReceivedEvent,
            PrintEvent,
            ReceiptDeliveryMethodEvent,
            ReconciliationEvent,
            ReconciliationsListEvent,
            StoredValueCardEvent,
            TransactionQueryEvent,
            ConfigurationRequestEvent,
            /// <summary>
            /// No handler in this class raises this value. Because it sits far above the implicit
            /// range, members appended after ConfigurationRequestEvent only collide with it once
            /// the count reaches 9999.
            /// </summary>
            EndTheSession = 9999
        }

        #endregion
    }
}
