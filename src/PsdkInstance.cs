/*
 * Drives one payment terminal through the VerifoneSdk, either for counter payments started by the
 * caller or for a pay-at-table dialogue that runs on its own thread. SDK callbacks arrive in
 * listener1__Notification. It signals the result waiter of the matching kind and queues the event
 * for an EventQueue thread, which dispatches it to the Handle methods and the public events.
 * Request methods reset a waiter, make the SDK call, then block in WaitForResult. In pay-at-table
 * mode a loop reconnects, logs on and advances PatStage one step per pass, getting clerk, table
 * and bill data from the host through OnPayAtTableEvent.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using VerifoneSdk;



namespace EFTConnectV3
{
    /// <summary>
    /// Each instance owns one terminal link, identified by EftNo and TerminalIp. Up to four threads
    /// touch it: the caller's, the SDK listener's, the EventQueue worker and, in pay-at-table mode,
    /// the loop thread. Fields such as Connected, NeedLogon and PatStage are written from more than
    /// one of these.
    /// </summary>
    public class PsdkInstance
    {

        #region "Member Variables"

        /// <summary>
        /// Backing field for listener1_. Assign through the property so that the Notification
        /// handler moves with the listener.
        /// </summary>
        private Listener _listener1_;
        /// <summary>
        /// Replacing the listener unhooks listener1__Notification from the old one before hooking
        /// the new one. At most one listener therefore feeds this instance, and setting null leaves
        /// none. Both accessors are Synchronized instance methods, so they take the monitor of this
        /// object.
        /// </summary>
        private Listener listener1_
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                return _listener1_;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (_listener1_ != null)
                {
                    _listener1_.Notification -= listener1__Notification;
                }

                _listener1_ = value;
                if (_listener1_ != null)
                {
                    _listener1_.Notification += listener1__Notification;
                }
            }
        }

        /// <summary>
        /// Current step of the pay-at-table dialogue. DoPatStageProc reads and advances it on the
        /// loop thread, and PresentCustomerContent may overwrite it. The EndTheSession handling
        /// also sets it to ContinueTransaction from the queue thread.
        /// </summary>
        private PayAtTableStages PatStage = PayAtTableStages.RequestClerkId;
        /// <summary>
        /// Stays true until a LOGIN_COMPLETED event with Status 0 is handled on the queue thread.
        /// LOGOUT_COMPLETED, a tamper alarm, TearDown and CloseInstance set it back to true, and
        /// the pay-at-table loop logs on again while it is true.
        /// </summary>
        private bool NeedLogon { get; set; } = true;
        private string m_szIpAddress = string.Empty;
        private CommsMode m_eCommsMode;
        /// <summary>
        /// Shared waiter for LOGIN_COMPLETED, SESSION_STARTED and SESSION_ENDED. It holds one
        /// expected type at a time, so Login, StartPaymentSession and EndSession must not overlap.
        /// A later Reset replaces the type that an earlier caller is still waiting for.
        /// </summary>
        private TransactionEventResult m_objTransactionEvent = new TransactionEventResult();
        /// <summary>
        /// Waiter for the event of type "ReconciliationEvent" that ClosePeriodAndReconcile blocks
        /// on.
        /// </summary>
        private ReconsileEventResult m_objReconsileEvent = new ReconsileEventResult();
        /// <summary>
        /// Waiter for the BASKET_EVENT that CreateBasket blocks on after AddMerchandise.
        /// </summary>
        private BasketEventResult m_objBasketEvent = new BasketEventResult();
        /// <summary>
        /// Waiter for USER_INPUT_RECEIVED_EVENT. RequestUserInput and PresentUserOptions share it,
        /// so only one prompt can be awaited at a time.
        /// </summary>
        private UserInputEventResult m_objUserInputEvent = new UserInputEventResult();
        /// <summary>
        /// Waiter for RECEIPT_PRINTED (PrintText) or DISPLAY_RESULT (PresentCustomerContent),
        /// whichever type was last passed to Reset.
        /// </summary>
        private CommerceEventResult m_objCommerceEvent = new CommerceEventResult();

        /// <summary>
        /// Set by InitInstance and cleared to NotSet by CloseInstance. It is copied into
        /// PaymentSessionArgs and into every status and session event.
        /// </summary>
        private DeviceModes m_eDevice_Mode;
        private int m_iInstanceId = 0;
        private string m_szAppPath = "";
        /// <summary>
        /// These three credentials are kept from InitInstance so that EndOfDay and the pay-at-table
        /// loop can log on again without the caller.
        /// </summary>
        private string m_szuserId = "";
        private string m_szPassword = "";
        private string m_szMerchantId = "";
        /// <summary>
        /// When true, the PromptForGratuity stage shows a gratuity menu on the terminal. When
        /// false, that stage goes straight to SelectPaymentType.
        /// </summary>
        private bool m_bPromptForGratuityOnPED;
        /// <summary>
        /// A value above 0 makes SelectPaymentType offer Cash beside Card. At 0 or below, every
        /// pay-at-table payment takes the card path.
        /// </summary>
        private int m_iCashMediaNo;
        /// <summary>
        /// The table, tab or clerk account picked in RequestTableList. While it is set, the
        /// RequestClerkId and RequestTableList stages first ask the host to release it and then
        /// clear it.
        /// </summary>
        private TrackData m_objCurrentTrack;
        /// <summary>
        /// Clerk id returned by the host for the entered PIN, or 0 when the PIN did not parse to a
        /// value above 0. It is sent back with the table-list request.
        /// </summary>
        private long CurrentClerkId { get; set; }
        /// <summary>
        /// Holds the list index chosen on the Select Table screen, not a table number.
        /// </summary>
        private long CurrentTableNo { get; set; }
        /// <summary>
        /// Set by InitInstance and cleared by CloseInstance. The pay-at-table loop re-checks it
        /// between steps and stops when it is false.
        /// </summary>
        private bool Running { get; set; }
        private EventQueue _m_objEventQueue;
        /// <summary>
        /// Uses the same handler-moving pattern as listener1_. Setting it hooks
        /// m_objEventQueue_OnNewEvent to the new queue and unhooks it from the old one, so only the
        /// current queue dispatches to this instance.
        /// </summary>
        private EventQueue m_objEventQueue
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                return _m_objEventQueue;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (_m_objEventQueue != null)
                {
                    _m_objEventQueue.OnNewEvent -= m_objEventQueue_OnNewEvent;
                }

                _m_objEventQueue = value;
                if (_m_objEventQueue != null)
                {
                    _m_objEventQueue.OnNewEvent += m_objEventQueue_OnNewEvent;
                }
            }
        }

        /// <summary>
        /// The one session object this instance reuses. StartPaymentSession resets it, and
        /// OnTransactionResult and OnSessionEnded hand it out by reference, so handlers see later
        /// changes to it.
        /// </summary>
        private PaymentSession CurrentPaymentSession = new PaymentSession();
        /// <summary>
        /// Raised with CurrentPaymentSession from the queue thread after a payment-completed event.
        /// It is also raised from the loop thread after a confirmed cash payment.
        /// </summary>
        public event OnTransactionResultEventHandler OnTransactionResult;
        /// <summary>
        /// Raised on the queue thread for SDK status text, terminal notifications and terminal
        /// input requests. The Connecting message from InitInstance comes on the caller's thread
        /// instead. m_eMsgType tells the handler whether to show text, a value prompt or a button
        /// prompt.
        /// </summary>
        public event OnStatusMessageEventHandler OnStatusMessage;
        /// <summary>
        /// Raised synchronously on the loop thread. The handler must fill ResponseData and
        /// m_bIsError before it returns, because the stage code reads them straight after the call.
        /// </summary>
        public event OnPayAtTableEventEventHandler OnPayAtTableEvent;
        /// <summary>
        /// Raised on the caller's thread once StartPaymentSession's wait returns a SESSION_STARTED
        /// event.
        /// </summary>
        public event OnTransactionSentEventHandler OnTransactionSent;
        /// <summary>
        /// Raised on the queue thread when the synthetic EndTheSession event, queued behind a
        /// payment completion, is handled.
        /// </summary>
        public event OnSessionEndedEventHandler OnSessionEnded;
        /// <summary>
        /// Raised on the queue thread for the CardPresented and TransactionInProgress
        /// notifications, in place of OnStatusMessage.
        /// </summary>
        public event OnTransactionStartEventHandler OnTransactionStart;

        /// <summary>
        /// Raised on the loop thread when that thread leaves its loop after Running goes false.
        /// </summary>
        public event OnPatSessionEndEventHandler OnPatSessionEnd;

        #endregion

        #region "Constructor"

        /// <summary>
        /// Only records the address, link type, instance number and application path; nothing
        /// connects until InitInstance. Setting m_objEventQueue to null just passes through the
        /// property setter, which has no old queue to unhook.
        /// </summary>
        public PsdkInstance(string szIp, CommsMode commsMode, int instanceId, string szAppPath)
        {
            m_objEventQueue = null;
            m_szIpAddress = szIp;
            m_eCommsMode = commsMode;
            m_iInstanceId = instanceId;
            m_szAppPath = szAppPath;
        }

        #endregion

        #region "Class"

        /// <summary>
        /// Created on the first Initialize with EftNo as its identifier string. CloseInstance sets
        /// it to null, so the next Initialize builds a new one.
        /// </summary>
        private VerifoneSdk.PaymentSdk payment_sdk_;

        /// <summary>
        /// True while the pay-at-table loop thread is alive, whether it is running, sleeping or
        /// waiting.
        /// </summary>
        public bool PATRunning
        {
            get
            {
                if (CheckConnectionThread != null && CheckConnectionThread.IsAlive)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }

        public DeviceModes DeviceMode
        {
            get
            {
                return m_eDevice_Mode;
            }
        }

        /// <summary>
        /// Acts only in a mode other than PayAtTable and only once an SDK exists. It logs on with
        /// the stored credentials when the transaction manager reports no session, then reconciles.
        /// </summary>
        public void EndOfDay()
        {
            if (DeviceMode != DeviceModes.PayAtTable)
            {
                if (payment_sdk_ != null)
                {
                    try
                    {
                        // Any exception from the state check or the logon is swallowed, and a
                        // failed logon does not stop the reconciliation attempt that follows.
                        if (payment_sdk_.TransactionManager.State == TransactionManagerState.NoSession)
                        {
                            Login(m_szuserId, m_szPassword, m_szMerchantId);
                        }

                    }
                    catch (Exception)
                    {

                    }

                    ClosePeriodAndReconcile();
                }
            }
        }

        /// <summary>
        /// Returns the reconciliation event when the SDK accepts the request (StatusCode 0) and an
        /// event of type "ReconciliationEvent" arrives within 20 s. Otherwise it returns null,
        /// including when the SDK is null or throws. The waiter is reset before the request, so a
        /// reply that arrives before WaitForResult is kept rather than cleared.
        /// </summary>
        public ReconciliationEvent? ClosePeriodAndReconcile()
        {
            m_objReconsileEvent.Reset("ReconciliationEvent");
            ReconciliationEvent result = null;
            if (payment_sdk_ != null)
            {
                try
                {
                    if (payment_sdk_.TransactionManager.ReportManager.ClosePeriodAndReconcile(null).StatusCode == 0)
                    {
                        result = m_objReconsileEvent.WaitForResult(20);
                    }
                }
                catch (Exception)
                {

                }
            }

            return result;
        }

        /// <summary>
        /// Stores the settings that every later step reads and sets Running. It then either
        /// connects at once (PayAtCounter) or starts the pay-at-table loop (PayAtTable). An
        /// InitResult with no error is returned in pay-at-table mode and when already connected,
        /// because in those cases no connection attempt is made here.
        /// </summary>
        public InitResult InitInstance(DeviceModes mode, string szUserName, string szPassword, string szMerchantId, bool bPromptForGratuityOnPED, int iCashMediaNo)
        {
            m_eDevice_Mode = mode;
            Running = true;
            m_szuserId = szUserName;
            m_szPassword = szPassword;
            m_szMerchantId = szMerchantId;
            m_bPromptForGratuityOnPED = bPromptForGratuityOnPED;
            m_iCashMediaNo = iCashMediaNo;
            InitResult result = new InitResult();
            switch (m_eDevice_Mode)
            {
                case DeviceModes.PayAtCounter:
                    {
                        // The Connecting message goes out before Initialize, which can block for
                        // about 20 s while it waits for the terminal.
                        if (Connected == false)
                        {
                            OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, "", false, "Connecting", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                            result = Initialize();
                        }
                        break;
                    }
                case DeviceModes.PayAtTable:
                    {
                        // A second InitInstance while the thread reference is still set starts no
                        // new loop. CloseInstance clears the reference only after the thread has
                        // ended.
                        if (CheckConnectionThread == null)
                        {
                            CheckConnectionThread = new System.Threading.Thread(CheckConnectionProc);
                            // A background thread, so it does not keep the process alive on its
                            // own.
                            CheckConnectionThread.IsBackground = true;
                            CheckConnectionThread.Start();
                        }
                        break;
                    }
            }
            return result;
        }

        /// <summary>
        /// Set true only when a STATUS_INITIALIZED status with StatusCode 0 or more is handled on
        /// the queue thread. TearDown, a tamper alarm and CloseInstance set it false.
        /// </summary>
        private bool Connected { get; set; }
        /// <summary>
        /// Connection type text for the SDK parameters: "tcpip" or "usb", and an empty string for
        /// any other CommsMode value.
        /// </summary>
        public string DEVICECONNECTION_TYPE_KEY
        {
            get
            {
                switch (m_eCommsMode)
                {
                    case CommsMode.Tcpip:
                        {
                            return "tcpip";
                        }
                    case CommsMode.Usb:
                        {
                            return "usb";
                        }
                }
                return "";
            }
        }

        /// <summary>
        /// Counts Initialize calls in a row that ended unconnected. A successful connect resets it
        /// to 0.
        /// </summary>
        private int ConnectFails { get; set; }

        /// <summary>
        /// Creates the queue, listener and SDK on first use, then starts SDK initialisation and
        /// blocks until the listener's initialise flag is raised or 20 s pass. Success is judged
        /// only by Connected, which HandleStatusEvent sets on the queue thread before it raises
        /// that flag. An exception from InitializeFromValues becomes the error text and skips the
        /// wait.
        /// </summary>
        private InitResult Initialize()
        {
            InitResult result = new InitResult();
            // These are the keys the SDK is given for the terminal, for example DEVICE_ADDRESS_KEY
            // set to TerminalIp and DEVICE_CONNECTION_TYPE_KEY set to "tcpip".
            Dictionary<string, string> parameters = new Dictionary<string, string> { { "DEVICE_ADDRESS_KEY", TerminalIp }, { "DEVICE_CONNECTION_TYPE_KEY", DEVICECONNECTION_TYPE_KEY } };
            // The queue must exist before the SDK starts, because listener1__Notification drops
            // every callback, waiter signals included, while m_objEventQueue is null.
            if (m_objEventQueue == null)
            {
                m_objEventQueue = new EventQueue();
            }

            if (listener1_ == null)
            {
                listener1_ = new Listener();
            }

            if (payment_sdk_ == null)
            {
                payment_sdk_ = new PaymentSdk(Conversions.ToString(EftNo));
                try
                {
                    // Log set-up failures are swallowed so that they cannot stop the connection
                    // attempt.
                    PaymentSdk.ConfigureLogFile(m_szAppPath + @"\logfiles\P_logfile.txt", 512000);
                    PaymentSdk.ConfigureLogLevel(PsdkLogLevel.Debug);
                }
                catch (Exception)
                {
                }
            }
            // When the SDK already holds device information whose address is not null and differs
            // from TerminalIp, UseDevice is called with that device. Any exception here is
            // ignored.
            if (payment_sdk_.DeviceInformation != null)
            {
                try
                {
                    var device = payment_sdk_.DeviceInformation;
                    if (device.Address != null)
                    {
                        if ((device.Address ?? "") != (TerminalIp ?? ""))
                        {
                            payment_sdk_.UseDevice(device, false);
                        }
                    }
                }
                catch (Exception)
                {

                }
            }

            LogType.Log(m_szAppPath, LogType.eLogType.ePsdk, "Initialize For : " + TerminalIp);
            // Called before InitializeFromValues, so it runs ahead of any reply the SDK can send
            // for this attempt.
            SetEvent_Initialize();
            try
            {
                payment_sdk_.InitializeFromValues(listener1_, parameters);
            }
            catch (Exception ex)
            {
                result.m_bIsError = true;
                result.m_szError = ex.Message;
            }

            if (result.m_bIsError == false)
            {
                // Returns on the listener's signal or after 20 s, whichever comes first. The
                // outcome is decided by Connected, not by how the wait ended.
                WaitForEvent_Initialize(20);
                if (Connected == false)
                {
                    result.m_bIsError = true;
                    result.m_szError = "Failed To Connect To " + TerminalIp;
                    ConnectFails += 1;
                    LogType.Log(m_szAppPath, LogType.eLogType.ePsdk, result.m_szError );
                }
                else
                {

                    ConnectFails = 0;
                    LogType.Log(m_szAppPath, LogType.eLogType.ePsdk, "Connected OK For : " + TerminalIp);
                }
            }
            return result;
        }

        /// <summary>
        /// This wrapper and the five below it forward to the listener and do nothing while it is
        /// null, for example after CloseInstance.
        /// </summary>
        public void SetEvent_Initialize()
        {
            if (listener1_ != null)
            {
                listener1_.SetEvent_Initialize();
            }
        }

        public void SetEvent_TearDown()
        {
            if (listener1_ != null)
            {
                listener1_.SetEvent_TearDown();
            }
        }

        private void WaitForEvent_Initialize(int timeOut)
        {
            if (listener1_ != null)
            {
                listener1_.WaitForEvent_Initialize(timeOut);
            }
        }

        private void WaitForEvent_TearDown(int timeOut)
        {
            if (listener1_ != null)
            {
                listener1_.WaitForEvent_TearDown(timeOut);
            }
        }

        private void SetEventFlag_Initialize()
        {
            if (listener1_ != null)
            {
                listener1_.SetEventFlag_Initialize();
            }
        }

        private void SetEventFlag_TearDown()
        {
            if (listener1_ != null)
            {
                listener1_.SetEventFlag_TearDown();
            }
        }

        /// <summary>
        /// Runs on the queue thread. Any non-empty status text goes to OnStatusMessage with the
        /// status type. STATUS_INITIALIZED marks the link connected when its code is 0 or more,
        /// then raises the initialise flag even for a negative code, so Initialize stops waiting
        /// and reports the failure. STATUS_TEARDOWN raises the teardown flag; other types end after
        /// the message.
        /// </summary>
        private void HandleStatusEvent(VerifoneSdk.Status eventMsg)
        {

            if (!string.IsNullOrEmpty(eventMsg.Message))
            {
                if (eventMsg.Message.Length > 0)
                {
                    OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, eventMsg.Message, "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                }
            }
            // A null type is treated as an empty string, so such events only contribute their
            // message.
            string type = eventMsg.Type ?? "";
            if (!(type == "STATUS_INITIALIZED"))
            {
                if (!(type == "STATUS_TEARDOWN"))
                {
                    return;
                }

                SetEventFlag_TearDown();
            }
            else
            {
                // Connected is written before the flag below, so a thread woken by the flag
                // already sees the new value.
                if (eventMsg.StatusCode >= 0)
                {
                    Connected = true;
                }

                SetEventFlag_Initialize();
            }
        }
        /// <summary>
        /// Runs on the queue thread and keeps NeedLogon and SessionStarted in step with the SDK.
        /// Blocked callers receive these same events separately, on the listener's thread, through
        /// m_objTransactionEvent.
        /// </summary>
        private void HandleTransactionEvent(VerifoneSdk.TransactionEvent eventMsg)
        {
            string type = eventMsg.Type ?? "";
            switch (type)
            {
                case "LOGIN_COMPLETED":
                    {
                        // Only a zero Status clears NeedLogon, so after a failed logon the
                        // pay-at-table loop keeps retrying.
                        if (eventMsg.Status == 0)
                        {
                            NeedLogon = false;
                        }

                        break;
                    }
                case "LOGOUT_COMPLETED":
                    {
                        NeedLogon = true;
                        break;
                    }
                case "SESSION_ENDED":
                    {
                        CurrentPaymentSession.SessionStarted = false;
                        break;
                    }
                case "SESSION_STARTED":
                    {
                        if (eventMsg.Status == 0)
                        {
                            CurrentPaymentSession.SessionStarted = true;
                        }

                        break;
                    }
            }
        }
        /// <summary>
        /// Needs the basket already sent by CreateBasket, since the payment's requested amounts
        /// come from the basket manager's current totals. It calls ProcessRefund when e.IsRefund is
        /// set, else StartPayment, and returns the SDK status. Null means there is no SDK or the
        /// call threw. The outcome itself arrives later as a payment-completed event.
        /// </summary>
        public Status CreatePayment(PaymentSessionArgs e)
        {
            VerifoneSdk.Status result = null;
            if (payment_sdk_ != null)
            {
                try
                {
                    // These are the basket manager's totals after AddMerchandise, not the local
                    // CurrentAmountTotals object.
                    AmountTotals totals = payment_sdk_.TransactionManager.BasketManager.CurrentAmountTotals;
                    CurrentPaymentSession.CreatePayment(totals, e);
                    if (e.IsRefund)
                    {


                        result = payment_sdk_.TransactionManager.ProcessRefund(CurrentPaymentSession.PaymentItem);

                    }
                    else
                    {

                        result = payment_sdk_.TransactionManager.StartPayment(CurrentPaymentSession.PaymentItem);
                    }
                }
                catch (Exception)
                {
                }
            }

            return result;
        }

        private void HandleBasketEvent(VerifoneSdk.BasketEvent eventMsg)
        {
            string type = eventMsg.Type ?? "";
            if (type == "BASKET_EVENT")
            {
            }
        }

        private void HandleDeviceVitalsEvent(VerifoneSdk.DeviceVitalsInformationEvent eventMsg)
        {
            string type = eventMsg.Type ?? "";
            if (type == "DEVICE_VITALS_INFORMATION_EVENT")
            {
            }
        }

        private void HandleCommerceEvent(VerifoneSdk.CommerceEvent eventMsg)
        {
        }

        /// <summary>
        /// Runs on the queue thread and turns each terminal notification into a fixed display text
        /// for the handler. Notification types that are not listed raise nothing.
        /// </summary>
        private void HandleNotificationType(VerifoneSdk.NotificationEvent eventMsg)
        {

            switch (eventMsg.NotificationType)
            {
                // A tamper alarm drops the link and the logon and tears the SDK down. In
                // pay-at-table mode the loop then reconnects and logs on again on its next pass.
                case NotificationType.TamperSwitchAlarm:
                    {
                        Connected = false;
                        NeedLogon = true;
                        TearDown();
                        break;
                    }
                case NotificationType.CardWaved:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "WAITING FOR CARD", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.ApplicationSelection:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "WAITING FOR CUSTOMER APP_SELECTION", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.AccountSelection:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "WAITING FOR ACCOUNT", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.PinEntry:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "WAITING FOR PIN", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.TipRequest:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "WAITING FOR TIP", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.SurchargeRequest:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "WAITING FOR SURCHARGE", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.CurrencySelection:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "WAITING FOR CURRENCY", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.DeviceTampered:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "DEVICE TAMPERED", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.PaymentMethodSelection:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "WAITING FOR CASH", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.SignatureCapture:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "WAITING FOR SIGNATURE", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.CardEntry:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "WAITING FOR CARD ENTRY", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.ExpiryDateRequest:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "WAITING FOR EXPIRY DATE", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.CcvRequest:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "WAITING FOR CVV", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.TransactionOutcome:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "TRANSACTION OUTCOME", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                // Card presented and, further down, transaction in progress go to
                // OnTransactionStart instead of OnStatusMessage, so a handler can tell that a
                // payment has begun.
                case NotificationType.CardPresented:
                    {
                        OnTransactionStart?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "CARD PRESENTED", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.CardProcessing:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "CARD PROCESSING", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.CardRemoved:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "REMOVE CARD", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.CardRemovedDone:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "CARD REMOVED", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.TransactionInProgress:
                    {
                        OnTransactionStart?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "STARTING", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.HostRequestInTransit:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "PERFORMING RISK MANAGEMENT", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.HostResponseReceived:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "HOST RESPONSE RECEIVED", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                // Only this notification passes its numeric NotificationType as the item data.
                case NotificationType.PrintingCashierReceipt:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "PRINTING CASHIER RECEIPT", "", "", "", false, ((int)eventMsg.NotificationType).ToString(), DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.PrintingCustomerReceipt:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "PRINTING CUSTOMER RECEIPT", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.WaitForCustomerInput:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "WAITING FOR CUSTOMER INPUT", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.ErrorContactExpiredRetry:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "CARD EXPIRED RETRY", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.ErrorContactFallbackRetry:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "CARD FALLBACK RETRY", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.ErrorContactlessBadReadRetry:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "CARD BAD READ NFC RETRY", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.ErrorCardBadSwipeRetry:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "CARD BAD READ SWIPE RETRY", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.ErrorCardNotSupportedConfirmationRequested:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "CARD NOT SUPPORTED", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.BeginMaintenance:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "BEGIN MAINTENANCE", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.EndMaintenance:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "END MAINTENANCE", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.Connected:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "CONNECTED", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.Shutdown:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "SHUTDOWN", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.OtherNotification:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "OTHER", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.InternalDevice:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "INTERNAL", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.SaleAdminNotification:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "SALE ADMIN", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.NoActiveRequest:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "NO ACTIVE REQUEST", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.DeviceInformation:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "DEVICE INFORMATION UPDATE", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.SafInfo:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "SAF STATUS UPDATE", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.SafUploadFailure:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "SAF UPLOAD FAILURE", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.ConfigurationBegin:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "BEGIN CONFIGURATION", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
                case NotificationType.ConfigurationEnd:
                    {
                        OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.DisplayMessage, eventMsg.Type, false, "END CONFIGURATION", "", "", "", false, "", DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                        break;
                    }
            }
        }

        /// <summary>
        /// Keeps a response object made from the request, so that a later HandleShowButtonPrompt or
        /// HandleGetValuePrompt can answer it. It then asks the handler to prompt: Value becomes a
        /// GetValue instruction and Confirmation a ShowButtonPrompt, both labelled YES and NO. The
        /// input type is passed as text in the item data so the caller can hand it back. Other
        /// input types store the response but raise nothing.
        /// </summary>
        private void HandleUserInputRequest(VerifoneSdk.UserInputEvent eventMsg)
        {
            // A request without parameters is ignored and leaves any earlier pending response in
            // place.
            if (eventMsg.RequestParameters != null)
            {
                // Overwrites any earlier pending response, so only the latest terminal request can
                // be answered.
                m_objUserInputEventResponse = eventMsg.GenerateUserInputEventResponse();
                if (eventMsg.RequestParameters.InputType != null)
                {
                    VerifoneSdk.InputType eInputType = (VerifoneSdk.InputType)eventMsg.RequestParameters.InputType;
                    if (eInputType == VerifoneSdk.InputType.Value)
                    {
                        {
                            OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.GetValue, eventMsg.RequestParameters.Content, false, "YES", "NO", "", "", true, Conversions.ToString(eventMsg.RequestParameters.InputType), DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.AlphaNumeric));
                            return;
                        }
                    }
                    else if (eInputType == VerifoneSdk.InputType.Confirmation)
                    {
                        {
                            OnStatusMessage?.Invoke(this, new StatusEventArgs(cTransactionBase.eInstructionType.ShowButtonPrompt, eventMsg.RequestParameters.Content, false, "YES", "NO", "", "", true, Conversions.ToString(eventMsg.RequestParameters.InputType), DeviceMode, EftNo, TerminalIp, cTransactionBase.eSagePayGetValueType.Numeric));
                            return;
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Forwards only events typed NOTIFICATION_EVENT to HandleNotificationType.
        /// </summary>
        private void HandleNotificationEvent(VerifoneSdk.NotificationEvent eventMsg)
        {
            string type = eventMsg.Type ?? "";
            if (type == "NOTIFICATION_EVENT")
            {
                HandleNotificationType(eventMsg);
            }
        }
        /// <summary>
        /// Only requests are handled here. A USER_INPUT_RECEIVED_EVENT has already been passed to
        /// m_objUserInputEvent by listener1__Notification on the listener's thread.
        /// </summary>
        private void HandleUserInputEvent(VerifoneSdk.UserInputEvent eventMsg)
        {
            string type = eventMsg.Type ?? "";
            if (!(type == "USER_INPUT_RECEIVED_EVENT"))
            {
                if (type == "USER_INPUT_REQUESTED_EVENT")
                {
                    HandleUserInputRequest(eventMsg);
                }
            }

        }

        /// <summary>
        /// Stops the loop, disposes the SDK, queue and listener, and clears the connection state,
        /// so a later InitInstance starts from nothing. Running is cleared first so that the loop
        /// stops at its next check.
        /// </summary>
        public void CloseInstance()
        {
            Running = false;
            // lock(this) uses the same monitor as the Synchronized property accessors, so those
            // accessors wait while the SDK is being dropped.
            lock (this)
            {
                if (payment_sdk_ != null)
                {
                    LogType.Log(m_szAppPath, LogType.eLogType.ePsdk, "payment_sdk_ Dispose " + TerminalIp);
                    // Dispose is called only on a connected SDK. The reference is set to null
                    // either way, so the next Initialize builds a new one.
                    if (Connected == true)
                    {
                        try
                        {
                            payment_sdk_.Dispose();
                        }
                        catch (Exception)
                        {

                        }
                    }

                    payment_sdk_ = null;
                    LogType.Log(m_szAppPath, LogType.eLogType.ePsdk,"payment_sdk_ Is now NULL For "+TerminalIp);
                }
            }

            if (m_objEventQueue != null)
            {
                // Disposing the queue only stops its thread after its current sleep or handler;
                // events still queued are not delivered.
                m_objEventQueue.Dispose();
                m_objEventQueue = null;
            }

            if (listener1_ != null)
            {
                listener1_.Dispose();
                listener1_ = null;
            }

            NeedLogon = true;
            Connected = false;
            m_eDevice_Mode = DeviceModes.NotSet;
            Thread objLoopThread = CheckConnectionThread;
            if (objLoopThread != null)
            {
                // The thread ends when it next sees Running false. It is waited for (unless this is
                // that thread, ending its own session), so that a later InitInstance cannot set
                // Running again under it and run a second loop beside it.
                if (objLoopThread != Thread.CurrentThread)
                {
                    // Join lasts as long as the loop's current blocking step, for example up to
                    // 100 s in a terminal prompt wait.
                    objLoopThread.Join();
                }

                CheckConnectionThread = null;
            }
        }

        /// <summary>
        /// Builds one merchandise item and the amount totals from e, sends them with AddMerchandise
        /// and waits up to 10 s for a BASKET_EVENT. It returns null when the SDK or its managers
        /// are null, AddMerchandise reports a non-zero status, the call throws, or nothing arrives
        /// in time. The waiter is reset before the items are built and sent.
        /// </summary>
        public VerifoneSdk.BasketEvent? CreateBasket(PaymentSessionArgs e)
        {
            VerifoneSdk.BasketEvent? result = null;
            m_objBasketEvent.Reset("BASKET_EVENT");
            if (payment_sdk_ != null)
            {
                if (payment_sdk_.TransactionManager is not null)
                {
                    if (payment_sdk_.TransactionManager.BasketManager is not null)
                    {
                        // MakePayment calls this after StartPaymentSession, whose Reset empties
                        // Merch_list. Each further call adds one more item to the list.
                        CurrentPaymentSession.CreateItems(e);
                        try
                        {
                            if (payment_sdk_.TransactionManager.BasketManager.AddMerchandise(CurrentPaymentSession.Merch_list, CurrentPaymentSession.CurrentAmountTotals).Status == 0)
                            {
                                result = m_objBasketEvent.WaitForResult(10);
                            }
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Asks the SDK to end the session and waits up to 10 s for SESSION_ENDED. It returns null
        /// when the SDK is null, refuses, throws or times out.
        /// </summary>
        public TransactionEvent? EndSession()
        {
            TransactionEvent? result = null;
            if (payment_sdk_ != null)
            {
                m_objTransactionEvent.Reset("SESSION_ENDED");
                try
                {
                    if (payment_sdk_.TransactionManager.EndSession() == true)
                    {
                        result = m_objTransactionEvent.WaitForResult(m_szAppPath, 10);
                    }
                }
                catch (Exception)
                {
                }
            }
            return result;
        }

        /// <summary>
        /// Pending answer for the last terminal input request. HandleUserInputRequest fills it and
        /// the two Handle…Prompt methods send it; it is not cleared after sending.
        /// </summary>
        private VerifoneSdk.UserInputEventResponse m_objUserInputEventResponse;

        /// <summary>
        /// True only when Abort returns StatusCode 0. It is false when there is no SDK or the call
        /// throws.
        /// </summary>
        public bool CancelTransaction()
        {
            bool result = false;
            if (payment_sdk_ != null)
            {
                try
                {
                    if (payment_sdk_.TransactionManager.Abort().StatusCode == 0)
                    {
                        result = true;
                    }
                }
                catch (Exception)
                {
                }
            }
            return result;
        }

        /// <summary>
        /// Disposes the previous session's objects, builds a new Transaction from e and starts an
        /// SDK session, then waits up to 10 s for SESSION_STARTED. A non-null result only means an
        /// event of that type arrived; its Status is not checked here. OnTransactionSent is raised
        /// only in that case.
        /// </summary>
        private VerifoneSdk.TransactionEvent? StartPaymentSession(PaymentSessionArgs e)
        {
            m_objTransactionEvent.Reset("SESSION_STARTED");
            VerifoneSdk.TransactionEvent? result = null;
            // Reset runs even without an SDK, so the old session's objects are always released
            // here.
            CurrentPaymentSession.Reset();
            CurrentPaymentSession.Create(e);
            if (payment_sdk_ != null)
            {
                try
                {
                    if (payment_sdk_.TransactionManager.StartSession(CurrentPaymentSession.transaction) == true)
                    {
                        result = m_objTransactionEvent.WaitForResult(m_szAppPath, 10);
                        if (result != null)
                        {
                            OnTransactionSent?.Invoke(this);
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
            return result;
        }

        /// <summary>
        /// Answers a pending Confirmation request: button 1 confirms and any other value declines.
        /// Nothing is sent for another input type or when no request is pending. An SDK exception
        /// is swallowed.
        /// </summary>
        public void HandleShowButtonPrompt(VerifoneSdk.InputType eType, int iButtonResponse)
        {
            if (m_objUserInputEventResponse != null)
            {
                if (eType == VerifoneSdk.InputType.Confirmation)
                {
                    if (iButtonResponse == 1)
                    {
                        m_objUserInputEventResponse.ResponseValues.IsConfirmed = true;
                    }
                    else
                    {
                        m_objUserInputEventResponse.ResponseValues.IsConfirmed = false;
                    }

                    if (payment_sdk_ != null)
                    {
                        try
                        {
                            payment_sdk_.TransactionManager.SendInputResponse(m_objUserInputEventResponse);
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Answers a pending Value request with the caller's text. Nothing is sent for another
        /// input type or when no request is pending.
        /// </summary>
        public void HandleGetValuePrompt(VerifoneSdk.InputType eType, string szResponse)
        {
            if (m_objUserInputEventResponse != null)
            {
                if (eType == VerifoneSdk.InputType.Value)
                {
                    m_objUserInputEventResponse.ResponseValues.Value = szResponse;
                    if (payment_sdk_ != null)
                    {
                        try
                        {
                            payment_sdk_.TransactionManager.SendInputResponse(m_objUserInputEventResponse);
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Shows a text prompt of the given input type with a default value and blocks up to
        /// iTimeOutSec seconds for the answer. It returns null when the SDK is null, rejects the
        /// request, throws or times out. Each of these cases is logged, either here or by
        /// WaitForResult. Callers must still check the event's Status and values.
        /// </summary>
        private VerifoneSdk.UserInputEvent? RequestUserInput(VerifoneSdk.InputType eInputType, string szPrompt, string szDefaultVal, int iTimeOutSec)
        {
            m_objUserInputEvent.Reset("USER_INPUT_RECEIVED_EVENT");
            VerifoneSdk.UserInputEvent? result = null;
            VerifoneSdk.RequestParameters? rPars = new VerifoneSdk.RequestParameters();
            rPars.ContentType = VerifoneSdk.ContentType.Text;
            rPars.InputType = eInputType;
            rPars.Content = szPrompt;
            rPars.DefaultValue = szDefaultVal;
            if (payment_sdk_ != null)
            {
                try
                {

                    VerifoneSdk.Status status = payment_sdk_.TransactionManager.RequestUserInput2(rPars);
                    if (status.StatusCode == 0)
                    {
                        result = m_objUserInputEvent.WaitForResult(m_szAppPath, iTimeOutSec);
                    }
                    else
                    {

                        LogType.Log(m_szAppPath, LogType.eLogType.ePsdk, "RequestUserInput Status: " + status.StatusCode.ToString());
                    }
                }
                catch (Exception ex)
                {
                    LogType.Log(m_szAppPath, LogType.eLogType.ePsdk, "RequestUserInput EX: " + ex.Message);
                }
            }
            else
            {

                LogType.Log(m_szAppPath, LogType.eLogType.ePsdk, "RequestUserInput payment_sdk_ NULL");
            }

            return result;
        }

        /// <summary>
        /// Shows a header and a list of choices and waits up to iTimeOutSec seconds for the
        /// selection, using the same waiter as RequestUserInput. It returns null when there is no
        /// SDK, the SDK refuses, the call throws or it times out.
        /// </summary>
        private VerifoneSdk.UserInputEvent? PresentUserOptions(string szHeader, string[] arrData, int iTimeOutSec)
        {
            m_objUserInputEvent.Reset("USER_INPUT_RECEIVED_EVENT");
            VerifoneSdk.UserInputEvent? result = null;
            if (payment_sdk_ != null)
            {
                try
                {
                    VerifoneSdk.Status status = payment_sdk_.TransactionManager.PresentUserOptions(szHeader, arrData);
                    if (status.StatusCode == 0)
                    {
                        result = m_objUserInputEvent.WaitForResult(m_szAppPath, iTimeOutSec);
                    }
                }
                catch (Exception)
                {
                }
            }
            return result;
        }

        /// <summary>
        /// Prints text on the terminal and waits for RECEIPT_PRINTED three seconds longer than the
        /// given timeout, for example 13 s for 10.
        /// </summary>
        private VerifoneSdk.CommerceEvent? PrintText(string szText, int iTimeOutSec, VerifoneSdk.ContentType eContentType, VerifoneSdk.ReceiptType eReceiptType, VerifoneSdk.DeliveryMethod eDeliveryMethod)
        {
            m_objCommerceEvent.Reset("RECEIPT_PRINTED");
            VerifoneSdk.CommerceEvent? result = null;
            if (payment_sdk_ != null)
            {
                try
                {
                    VerifoneSdk.Status status = payment_sdk_.TransactionManager.Print(szText, eContentType, eReceiptType, eDeliveryMethod, "");
                    if (status.StatusCode == 0)
                    {
                        result = m_objCommerceEvent.WaitForResult(m_szAppPath, iTimeOutSec + 3);
                    }
                }
                catch (Exception)
                {
                }
            }
            return result;
        }

        /// <summary>
        /// Shows text on the terminal and waits up to iTimeOutSec + 3 seconds for DISPLAY_RESULT.
        /// When that arrives it sleeps a further iTimeOutSec seconds, so a timeout of 5 can block
        /// up to 8 s plus 5 s. Afterwards PatStage becomes eChangePatStage unless that is None,
        /// whether or not the display worked. Passing None or the current stage keeps the dialogue
        /// where it is. Without an SDK nothing changes.
        /// </summary>
        private VerifoneSdk.CommerceEvent? PresentCustomerContent(string szPrompt, int iTimeOutSec, PayAtTableStages eChangePatStage, VerifoneSdk.DisplayType eDisplayType)
        {
            m_objCommerceEvent.Reset("DISPLAY_RESULT");
            VerifoneSdk.CommerceEvent? result = null;
            if (payment_sdk_ != null)
            {
                try
                {
                    VerifoneSdk.Status status = payment_sdk_.TransactionManager.PresentCustomerContent2(szPrompt, VerifoneSdk.ContentType.Text, iTimeOutSec, eDisplayType);
                    if (status.StatusCode == 0)
                    {
                        result = m_objCommerceEvent.WaitForResult(m_szAppPath, iTimeOutSec + 3);
                        if (result != null)
                        {
                            // The next stage cannot run until this sleep ends, so the text is not
                            // replaced by the next prompt in the meantime.
                            Thread.Sleep(iTimeOutSec * 1000);
                        }
                    }
                }
                catch (Exception)
                {
                }

                if (eChangePatStage != PayAtTableStages.None)
                {
                    PatStage = eChangePatStage;
                }
            }
            return result;
        }

        /// <summary>
        /// Logs on and waits up to 20 s for LOGIN_COMPLETED. Password and merchant id are set only
        /// when non-empty, and the shift number is always "1". szPassword and szMerchantId must not
        /// be null, because their Length is read before the try. It returns null when there is no
        /// SDK, the status is non-zero, the call throws or it times out. NeedLogon changes only
        /// when the queue thread handles the event.
        /// </summary>
        public TransactionEvent? Login(string szUserId, string szPassword, string szMerchantId)
        {
            TransactionEvent? result = null;
            // Reset comes before LoginWithCredentials, so a fast LOGIN_COMPLETED still leaves the
            // waiter signalled.
            m_objTransactionEvent.Reset("LOGIN_COMPLETED");
            LoginCredentials loginCredentials = LoginCredentials.Create();
            loginCredentials.UserId = szUserId;
            if (szPassword.Length > 0)
            {
                loginCredentials.Password = szPassword;
            }

            loginCredentials.ShiftNumber = "1";
            if (szMerchantId.Length > 0)
            {
                loginCredentials.MerchantId = szMerchantId;
            }

            try
            {
                if (payment_sdk_ != null)
                {
                    LogType.Log(m_szAppPath, LogType.eLogType.ePsdk, "Logon Start UserId: " + szUserId);
                    VerifoneSdk.Status status = payment_sdk_.TransactionManager.LoginWithCredentials(loginCredentials);
                    if (status.StatusCode == 0)
                    {
                        result = m_objTransactionEvent.WaitForResult(m_szAppPath, 20);
                    }
                    else
                    {

                        LogType.Log(m_szAppPath, LogType.eLogType.ePsdk, "Logon Status Code: " + status.StatusCode.ToString());
                    }
                }
                else
                {

                    LogType.Log(m_szAppPath, LogType.eLogType.ePsdk, "Logon payment_sdk_ NULL");
                }
            }
            catch (Exception ex)
            {
                LogType.Log(m_szAppPath, LogType.eLogType.ePsdk, "Logon Ex: " + ex.Message);
            }

            return result;
        }

        /// <summary>
        /// Lets a caller block until the listener's thread delivers an event of one awaited type.
        /// Reset names the type and clears the signal, and GotEvent stores a matching event and
        /// signals. WaitForResult returns the stored event if signalled within the timeout, else
        /// null. The AutoResetEvent clears itself when a wait succeeds, so one event ends one wait.
        /// The four result classes below work the same way.
        /// </summary>
        public class ReconsileEventResult
        {
            private string m_szWaitNotification = "";
            private AutoResetEvent AutoReset = new AutoResetEvent(false);
            private VerifoneSdk.ReconciliationEvent m_objResult;
            public void Reset(string szWaitNotification)
            {
                m_szWaitNotification = szWaitNotification;
                // Clearing here drops the signal of an earlier, unconsumed event, so a result from
                // a previous request is not returned for the new one.
                AutoReset.Reset();
            }

            public VerifoneSdk.ReconciliationEvent? WaitForResult(int iTimeOutSec)
            {
                // The timeout is given in seconds and turned into milliseconds, so 20 becomes
                // 20000.
                if (AutoReset.WaitOne(iTimeOutSec * 1000) == true)
                {
                    return m_objResult;
                }
                else
                {
                    return null;
                }
            }

            public void GotEvent(VerifoneSdk.ReconciliationEvent objEvent)
            {
                string type = objEvent.Type ?? "";
                // Events of any other type are dropped, not kept for later.
                if (type == m_szWaitNotification)
                {
                    m_objResult = objEvent;
                    AutoReset.Set();
                }
            }
        }

        /// <summary>
        /// Same pattern as ReconsileEventResult, with the wait, its result and any timeout written
        /// to the application's log.
        /// </summary>
        public class TransactionEventResult
        {
            private string m_szWaitNotification = "";
            private AutoResetEvent AutoReset = new AutoResetEvent(false);
            private VerifoneSdk.TransactionEvent m_objResult;
            public void Reset(string szWaitNotification)
            {
                m_szWaitNotification = szWaitNotification;
                AutoReset.Reset();
            }

            public VerifoneSdk.TransactionEvent? WaitForResult(string appPath, int iTimeOutSec)
            {
                LogType.Log(appPath, LogType.eLogType.ePsdk, "TransactionEvent WaitForResult TimeOut: " + iTimeOutSec.ToString());
                if (AutoReset.WaitOne(iTimeOutSec * 1000) == true)
                {
                    LogType.Log(appPath, LogType.eLogType.ePsdk, "TransactionEvent Got Result");
                    return m_objResult;
                }
                else
                {
                    LogType.Log(appPath, LogType.eLogType.ePsdk, "TransactionEvent Timeout");
                    return null;
                }
            }

            public void GotEvent(VerifoneSdk.TransactionEvent objEvent)
            {
                string type = objEvent.Type ?? "";
                if (type.Equals(m_szWaitNotification))
                {
                    m_objResult = objEvent;
                    AutoReset.Set();
                }
            }
        }

        /// <summary>
        /// Same pattern as ReconsileEventResult, without logging.
        /// </summary>
        public class BasketEventResult
        {
            private string m_szWaitNotification = "";
            private AutoResetEvent AutoReset = new AutoResetEvent(false);
            private VerifoneSdk.BasketEvent m_objResult;

            public void Reset(string szWaitNotification)
            {
                m_szWaitNotification = szWaitNotification;
                AutoReset.Reset();
            }

            public VerifoneSdk.BasketEvent? WaitForResult(int iTimeOutSec)
            {
                if (AutoReset.WaitOne(iTimeOutSec * 1000) == true)
                {
                    return m_objResult;
                }
                else
                {
                    return null;
                }
            }

            public void GotEvent(VerifoneSdk.BasketEvent objEvent)
            {
                string type = objEvent.Type ?? "";
                if (type == m_szWaitNotification)
                {
                    m_objResult = objEvent;
                    AutoReset.Set();
                }
            }
        }

        /// <summary>
        /// Same pattern with logging. The awaited type is RECEIPT_PRINTED or DISPLAY_RESULT,
        /// depending on the caller.
        /// </summary>
        private class CommerceEventResult
        {
            private string m_szWaitNotification = "";
            private AutoResetEvent AutoReset = new AutoResetEvent(false);
            private VerifoneSdk.CommerceEvent m_objResult;
            public void Reset(string szWaitNotification)
            {
                m_szWaitNotification = szWaitNotification;
                AutoReset.Reset();
            }

            public VerifoneSdk.CommerceEvent? WaitForResult(string appPath, int iTimeOutSec)
            {
                LogType.Log(appPath, LogType.eLogType.ePsdk, "CommerceEvent WaitForResult TimeOut: " + iTimeOutSec.ToString());
                if (AutoReset.WaitOne(iTimeOutSec * 1000) == true)
                {
                    LogType.Log(appPath, LogType.eLogType.ePsdk, "CommerceEvent Got Result");
                    return m_objResult;
                }
                else
                {
                    LogType.Log(appPath, LogType.eLogType.ePsdk, "CommerceEvent Timeout");
                    return null;
                }
            }

            public void GotEvent(VerifoneSdk.CommerceEvent objEvent)
            {
                string type = objEvent.Type ?? "";
                if (type == m_szWaitNotification)
                {
                    m_objResult = objEvent;
                    AutoReset.Set();
                }
            }
        }

        /// <summary>
        /// Same pattern with logging, awaiting USER_INPUT_RECEIVED_EVENT for both typed prompts and
        /// option lists.
        /// </summary>
        private class UserInputEventResult
        {
            private string m_szWaitNotification = "";
            private AutoResetEvent AutoReset = new AutoResetEvent(false);
            private VerifoneSdk.UserInputEvent m_objResult;
            public void Reset(string szWaitNotification)
            {
                m_szWaitNotification = szWaitNotification;
                AutoReset.Reset();
            }

            public VerifoneSdk.UserInputEvent? WaitForResult(string appPath, int iTimeOutSec)
            {
                LogType.Log(appPath, LogType.eLogType.ePsdk, "UserInputEvent WaitForResult TimeOut: " + iTimeOutSec.ToString());
                if (AutoReset.WaitOne(iTimeOutSec * 1000) == true)
                {
                    LogType.Log(appPath, LogType.eLogType.ePsdk, "UserInputEvent Got Result");
                    return m_objResult;
                }
                else
                {
                    LogType.Log(appPath, LogType.eLogType.ePsdk, "UserInputEvent Timeout");
                    return null;
                }
            }

            public void GotEvent(VerifoneSdk.UserInputEvent objEvent)
            {
                string type = objEvent.Type ?? "";
                if (type == m_szWaitNotification)
                {
                    m_objResult = objEvent;
                    AutoReset.Set();
                }
            }
        }

        /// <summary>
        /// Inputs for one payment, filled by the caller in counter mode or by ProcessTransaction in
        /// pay-at-table mode. The pay-at-table stages read ReceiptText and TransactionComplete
        /// after the payment. They are public on the PaySessionArgs that OnTransactionResult and
        /// OnSessionEnded hand out, so handlers can set them.
        /// </summary>
        public class PaymentSessionArgs
        {
            public string InvId { get; set; } = "";

            public decimal Gratuity { get; set; }

            public decimal TotalValue { get; set; }

            public decimal Donation { get; set; }

            public decimal CashBack { get; set; }

            public decimal Fees { get; set; }
            public decimal PreAuthVal { get; set; }
            public VerifoneSdk.PaymentType PayType { get; set; }
            public bool Cnp { get; set; }
            public bool IsRefund { get; set; }
            public VerifoneSdk.TransactionType TransType { get; set; }
            public string CurrencyCode { get; set; } = "";
            public int TrackType { get; set; } = 0;
            public long TrackOFfset { get; set; } = 0;
            public int TransPos { get; set; } = 0;
            public string ExpireDate { get; set; } = "";
            public bool IsCash { get; set; } = false;
            public string Token { get; set; } = "";
            public string ReceiptText { get; set; } = "";
            /// <summary>
            /// Read by CreateItems: when true, a sale sends no gratuity amount. ProcessTransaction
            /// leaves it false.
            /// </summary>
            public bool PromptForGratuityOnPED { get; set; } = false;

            public DeviceModes DeviceMode { get; set; }

            public int CashMediaNo { get; set; } = 0;

            public bool TransactionComplete { get; set; } = false;

            /// <summary>
            /// Amount sent to the terminal: the bill plus the gratuity. For example, 40.00 + 4.00 =
            /// 44.00, which CreateItems sends as 4400 at scale 2. Donation, cash back and fees are
            /// not added in.
            /// </summary>
            public decimal EftSendValue
            {
                get
                {
                    return TotalValue + Gratuity;
                }
            }

            public PaymentSessionArgs(VerifoneSdk.TransactionType transactionType)
            {
                TransType = transactionType;
            }
        }

        /// <summary>
        /// Holds the SDK objects and outcome of the current payment. Reset clears the last error
        /// and disposes each held object before a new session starts.
        /// </summary>
        public class PaymentSession
        {
            public VerifoneSdk.Transaction? transaction { get; set; }
            public List<VerifoneSdk.Merchandise> Merch_list { get; set; } = new List<VerifoneSdk.Merchandise>();
            public VerifoneSdk.Payment? PaymentItem { get; set; }
            /// <summary>
            /// Outcome of the payment, filled by HandlePaymentCompletedEvent or by the cash branch
            /// of ProcessTransaction.
            /// </summary>
            public VerifoneSdk.Payment? PayMentResult { get; set; }
            public bool IsError { get; set; }
            public string ErrorMessage { get; set; } = "";
            /// <summary>
            /// SDK session id kept from a successful CreatePayment in MakePayment.
            /// </summary>
            public string PaySessionId { get; set; } = "";
            public AmountTotals? CurrentAmountTotals { get; set; }
            public Merchandise? MerchandiseItem { get; set; }
            /// <summary>
            /// HandleTransactionEvent sets this from SESSION_STARTED and SESSION_ENDED events.
            /// </summary>
            public bool SessionStarted { get; set; }
            /// <summary>
            /// True from a successful MakePayment until the EndTheSession event is handled.
            /// </summary>
            public bool PaymentInProgress { get; set; }
            public PaymentSessionArgs PaySessionArgs { get; set; }
            public void Reset()
            {
                IsError = false;
                ErrorMessage = "";
                if (transaction != null)
                {
                    transaction.Dispose();
                    transaction = null;
                }

                Merch_list.Clear();
                if (PayMentResult != null)
                {
                    PayMentResult.Dispose();
                    PayMentResult = null;
                }

                if (PaymentItem != null)
                {
                    PaymentItem.Dispose();
                    PaymentItem = null;
                }

                if (CurrentAmountTotals != null)
                {
                    CurrentAmountTotals.Dispose();
                    CurrentAmountTotals = null;
                }

                if (MerchandiseItem != null)
                {
                    MerchandiseItem.Dispose();
                    MerchandiseItem = null;
                }
            }

            /// <summary>
            /// Keeps e for the later stages and builds the SDK transaction with its invoice id. The
            /// currency is set only when e gives one; otherwise it is left unset here.
            /// </summary>
            public void Create(PaymentSessionArgs e)
            {
                PaySessionArgs = e;
                transaction = VerifoneSdk.Transaction.Create();
                transaction.InvoiceId = e.InvId;
                if (!string.IsNullOrEmpty(e.CurrencyCode))
                {
                    transaction.Currency = e.CurrencyCode;
                }
            }

            /// <summary>
            /// Turns e into the basket's amount totals, in minor units at scale 2, and adds one new
            /// merchandise item to Merch_list. Amounts are multiplied by 100 and rounded with
            /// Math.Round on decimal, which rounds halves to even: 12.345 becomes 1234.5 and then
            /// 1234. Tax and discounts are always left null.
            /// </summary>
            public void CreateItems(PaymentSessionArgs e)
            {
                VerifoneSdk.Decimal? gratuity = null;
                VerifoneSdk.Decimal? fees = null;
                VerifoneSdk.Decimal? cashBack = null;
                VerifoneSdk.Decimal? tax = null;
                VerifoneSdk.Decimal? discounts = null;
                VerifoneSdk.Decimal? donationAmount = null;
                VerifoneSdk.Decimal total = new VerifoneSdk.Decimal(2, (long)Math.Round(e.EftSendValue * 100m));
                if (MerchandiseItem != null)
                {
                    MerchandiseItem.Dispose();
                    MerchandiseItem = null;
                }

                MerchandiseItem = VerifoneSdk.Merchandise.Create();
                // A sale sends the gratuity only when it is not to be prompted on the terminal,
                // and leaves cash back and donation null. Any other transaction type sends
                // gratuity, cash back and donation.
                if (e.TransType == VerifoneSdk.TransactionType.Sale)
                {
                    if (!e.PromptForGratuityOnPED)
                    {
                        gratuity = new VerifoneSdk.Decimal(2, (long)Math.Round(e.Gratuity * 100m));
                    }
                }
                else
                {

                    gratuity = new VerifoneSdk.Decimal(2, (long)Math.Round(e.Gratuity * 100m));
                    cashBack = new VerifoneSdk.Decimal(2, (long)Math.Round(e.CashBack * 100m));
                    donationAmount = new VerifoneSdk.Decimal(2, (long)Math.Round(e.Donation * 100m));
                }

                // Pay-at-table sales get an explicit zero cash back instead of null. For example,
                // a 40.00 bill with a 4.00 tip goes out as total 4400, gratuity 400, cash back 0
                // and fees 0.
                if (e.DeviceMode == DeviceModes.PayAtTable && cashBack is null)
                {
                    cashBack = new VerifoneSdk.Decimal(2, 0L);
                }

                fees = new VerifoneSdk.Decimal(2, (long)Math.Round(e.Fees * 100m));
                if (CurrentAmountTotals != null)
                {
                    CurrentAmountTotals.Dispose();
                    CurrentAmountTotals = null;
                }

                CurrentAmountTotals = VerifoneSdk.AmountTotals.Create(true);
                CurrentAmountTotals.SetWithAmounts(tax, discounts, gratuity, fees, cashBack, donationAmount, total);
                Merch_list.Add(MerchandiseItem);
            }

            /// <summary>
            /// Builds the SDK payment request from the basket totals and e. A Token, when given, is
            /// Base64-decoded into AppSpecificData. Card-not-present payments become mail orders
            /// that allow only the OffShort method. Card-present payments other than cash allow
            /// contactless, swipe and keyed entry, while cash sets no presentation methods.
            /// </summary>
            public void CreatePayment(AmountTotals totals, PaymentSessionArgs e)
            {
                PaymentItem = VerifoneSdk.Payment.Create();
                PaymentItem.RequestedAmounts = totals;
                PaymentItem.PaymentType = e.PayType;
                PaymentItem.TransactionType = e.TransType;
                if (!string.IsNullOrEmpty(e.Token))
                {
                    PaymentItem.AppSpecificData = Utilities.FromBase64String(e.Token);
                }

                if (e.Cnp)
                {
                    PaymentItem.OrderType = VerifoneSdk.OrderType.Mail;
                    List<PresentationMethod> presentationMethodListCNP = new List<PresentationMethod>();
                    presentationMethodListCNP.Add(PresentationMethod.OffShort);
                    PaymentItem.RequestedCardPresentationMethods = presentationMethodListCNP;
                    PaymentItem.AccountType = AccountType.CardNotPresent;
                }
                else
                {

                    PaymentItem.OrderType = OrderType.Card;
                    if (e.PayType != PaymentType.Cash)
                    {
                        List<PresentationMethod> presentationMethodList = new List<PresentationMethod>();
                        presentationMethodList.Add(PresentationMethod.Contactless);
                        presentationMethodList.Add(PresentationMethod.Swipe);
                        presentationMethodList.Add(PresentationMethod.Keyed);
                        PaymentItem.RequestedCardPresentationMethods = presentationMethodList;
                    }
                }
            }
        }

        /// <summary>
        /// Request and reply for one OnPayAtTableEvent call. The stage and query data go in, and
        /// the handler sets ResponseData and m_bIsError before returning. ResponseData never
        /// returns null, so the stage code splits it without a check.
        /// </summary>
        public class PatEventArgs : EventArgs
        {
            public PayAtTableStages m_ePatStage = PayAtTableStages.None;
            /// <summary>
            /// Set true by the handler to reject the request. The stage then shows ResponseData as
            /// the error text.
            /// </summary>
            public bool m_bIsError = false;
            /// <summary>
            /// Request data: a PIN, a clerk id, or a track key "type|offset|position".
            /// </summary>
            public string m_szQueryData = "";
            public int m_iEftNo = 0;
            public string ResponseData
            {
                get
                {
                    {
                        if (m_szResponseData is not null)
                        {
                            return m_szResponseData;
                        }
                        else
                        {
                            return string.Empty;
                        }
                    }
                }

                set
                {
                    m_szResponseData = value;
                }
            }

            private string m_szResponseData = "";
            public string m_szTerminalIP = "";
            public int m_iResponseTimeout = 300;
            public cTransactionBase.eSagePayGetValueType m_eValueType = cTransactionBase.eSagePayGetValueType.Numeric;

            public PatEventArgs(PayAtTableStages eMsgType, string szQueryData)
            {
                m_ePatStage = eMsgType;
                m_szQueryData = szQueryData;
            }
        }
        /// <summary>
        /// Mode and current session handed to OnSessionEnded.
        /// </summary>
        public class SessionEventArgs : EventArgs
        {
            public PsdkInstance.DeviceModes m_eDeviceMode { get; set; }
            public PaymentSession m_CurrentPaymentSession { get; set; }
            public SessionEventArgs(DeviceModes eDeviceMode, PaymentSession objPaymentSesison)
            {
                m_eDeviceMode = eDeviceMode;
                m_CurrentPaymentSession = objPaymentSesison;
            }
        }

        /// <summary>
        /// Arguments for OnStatusMessage and OnTransactionStart. m_eMsgType selects how the handler
        /// shows them. For prompts, m_szMessage1 and m_szMessage2 carry the button texts and
        /// m_szItemData carries the terminal input type as text.
        /// </summary>
        public class StatusEventArgs : EventArgs
        {
            public cTransactionBase.eInstructionType m_eMsgType;
            public string m_szResponseMessage;
            public bool m_bReturnValue;
            public string m_szMessage1;
            public string m_szMessage2;
            public string m_szMessage3;
            public string m_szMessage4;
            public bool m_bclearbuttons;
            public string m_szItemData;
            public int m_iEftNo;
            public string m_szTerminalIp = "";
            public int m_iResponseTimeout = 300;
            public cTransactionBase.eSagePayGetValueType m_eValueType;
            public StatusEventArgs(cTransactionBase.eInstructionType eMsgType, string szResponseMessage, bool bReturnValue, string szMessage1, string szMessage2, string szMessage3, string szMessage4, bool bclearbuttons, string szItemData, DeviceModes eDeviceModes, int iEftNo, string szTerminalIp, cTransactionBase.eSagePayGetValueType eValueType)
            {
                m_eMsgType = eMsgType;
                m_szResponseMessage = szResponseMessage;
                m_bReturnValue = bReturnValue;
                m_szMessage1 = szMessage1;
                m_szMessage2 = szMessage2;
                m_szMessage3 = szMessage3;
                m_szMessage4 = szMessage4;
                m_bclearbuttons = bclearbuttons;
                m_szItemData = szItemData;
                m_iEftNo = iEftNo;
                m_szTerminalIp = szTerminalIp;
                m_eValueType = eValueType;
            }
        }

        /// <summary>
        /// A table, tab or clerk account offered by the host, filled field by field from the
        /// replies parsed in DoPatStageProc. PsdkInstance never sets Payments, so OutStanding
        /// equals SubTotal in this flow.
        /// </summary>
        public class TrackData
        {
            public int TrackType { get; set; }
            public int TransPos { get; set; }
            public long TrackOffset { get; set; }
            public string Desc { get; set; } = "";
            public bool IsRefund { get; set; }
            public decimal SubTotal { get; set; }
            public decimal Payments { get; set; }
            public string Currency { get; set; } = "";
            public PayInFullOption PayMentOption { get; set; }
            public GratuityOptions GratuityOption { get; set; }
            public PaymentTypeOptions PayMentTypeOption { get; set; }
            public decimal PaymentAmount { get; set; }
            public decimal GratuityValue { get; set; }
            public decimal OutStanding
            {
                get
                {
                    return SubTotal - Payments;
                }
            }

            /// <summary>
            /// Label for the selection screen. Type 1 uses Desc, or "Clerk " plus the offset when
            /// Desc is empty. Type 2 gives "Table 12" for offset 12, type 3 gives "Tab 12", and any
            /// other type gives an empty label. Desc is ignored for types 2 and 3.
            /// </summary>
            public string Description
            {
                get
                {
                    switch (TrackType)
                    {
                        case 1:
                            {
                                if (Desc.Length > 0)
                                {
                                    return Desc;
                                }
                                else
                                {

                                    return "Clerk " + TrackOffset.ToString();
                                }
                            }
                        case 2:
                            {
                                return "Table " + TrackOffset.ToString();
                            }
                        case 3:
                            {
                                return "Tab " + TrackOffset.ToString();
                            }
                        default:
                            {
                                return "";
                            }
                    }
                }
            }
        }

        /// <summary>
        /// One line of a terminal option list: ItemDesc is shown, and ItemNo is cast back to the
        /// stage's option enum.
        /// </summary>
        private class OptionsRec
        {
            public long ItemNo { get; set; }
            public string ItemDesc { get; set; }
            public OptionsRec(string szDesc, long lItemData)
            {
                ItemDesc = szDesc;
                ItemNo = lItemData;
            }
        }

        /// <summary>
        /// Returned by InitInstance and Initialize. From InitInstance in pay-at-table mode, no
        /// error only means the loop was started, not that a connection exists.
        /// </summary>
        public class InitResult
        {
            public bool m_bIsError = false;
            public string m_szError = "";
        }

        /// <summary>
        /// Outcome of MakePayment: m_bError, with a short reason such as "Failed To Create Basket".
        /// </summary>
        public class Result
        {
            public bool m_bError = false;
            public string m_szError = "";
        }

        public enum CommsMode : int
        {
            Tcpip = 0,
            Usb = 1
        }

        /// <summary>
        /// Idle is another name for NotSet; both are 0.
        /// </summary>
        public enum DeviceModes : int
        {
            NotSet = 0,
            PayAtCounter = 1,
            PayAtTable = 2,
            Idle = NotSet
        }

        /// <summary>
        /// Values match the ItemNo of the Select Gratuity options, which are cast straight to this
        /// enum.
        /// </summary>
        public enum GratuityOptions : int
        {
            None = 0,
            Five_Perc = 1,
            Ten_Perc = 2,
            Twelve_HalfPerc = 3,
            FiveTeen_Perc = 4,
            ManualEntry = 5
        }

        /// <summary>
        /// Card and Cash match the Select Payment Type items. The Cancel item has ItemNo 0 and so
        /// arrives as None.
        /// </summary>
        public enum PaymentTypeOptions : int
        {
            None = 0,
            Card = 1,
            Cash = 2
        }

        /// <summary>
        /// Steps of the pay-at-table dialogue. The normal order is RequestClerkId,
        /// RequestTableList, ConfirmTable, GetTable, TransactionPayPrompt, optionally
        /// EnterPaymentAmount, PromptForGratuity, optionally EnterGratuityValue, SelectPaymentType,
        /// ConfimBillAmount, ProcessTransaction, WaitingForPayment, ContinueTransaction and
        /// PrintReceipt. ReleaseTable is the request type used when a held track is given back.
        /// </summary>
        public enum PayAtTableStages : int
        {
            None = 0,
            RequestClerkId = 1,
            RequestTableList = 2,
            ConfirmTable = 3,
            GetTable = 4,
            TransactionPayPrompt = 5,
            EnterPaymentAmount = 6,
            PromptForGratuity = 7,
            EnterGratuityValue = 8,
            ConfimBillAmount = 9,
            SelectPaymentType = 10,
            ProcessTransaction = 11,
            WaitingForPayment = 12,
            ContinueTransaction = 13,
            ReleaseTable = 14,
            PrintReceipt = 15
        }

        /// <summary>
        /// Values match the ItemNo of the Full/Partial Payment options.
        /// </summary>
        public enum PayInFullOption : int
        {
            None = 0,
            PayInFull = 1,
            PartPay = 2,
            Cancel = 3
        }

        /// <summary>
        /// Hands SDK events from the listener's thread to one worker thread in arrival order.
        /// AddEvent appends under a lock. The worker takes the oldest event and raises OnNewEvent,
        /// and sleeps 400 ms when the list is empty, so an event can wait up to that long. Handlers
        /// run one at a time, so a slow handler delays every later event.
        /// </summary>
        public class EventQueue : IDisposable
        {
            public delegate void OnNewEventEventHandler(object sender, Listener.ProcessEventArgs e);
            public event OnNewEventEventHandler OnNewEvent;
            private List<Listener.ProcessEventArgs> m_arrEvents = new List<Listener.ProcessEventArgs>();
            private Thread m_objTimer;
            private bool m_bRunning;
            public EventQueue()
            {
                // The worker starts in the constructor as a foreground thread, which is Thread's
                // default, so it keeps the process alive until Dispose stops it.
                m_objTimer = new Thread(DoWork);
                m_bRunning = true;
                m_objTimer.Start();
            }

            private void DoWork()
            {
                while (m_bRunning == true)
                {
                    Listener.ProcessEventArgs theEvent = GetNewEvent();
                    if (theEvent != null)
                    {
                        // Checked again after taking the event, so nothing is dispatched once
                        // Dispose has begun.
                        if (m_bRunning == true)
                        {
                            OnNewEvent?.Invoke(this, theEvent);
                        }
                    }
                    else
                    {
                        Thread.Sleep(400);
                    }
                }
            }

            public void AddEvent(Listener.ProcessEventArgs e)
            {
                lock (m_arrEvents)
                {
                    m_arrEvents.Add(e);
                }
            }

            /// <summary>
            /// Removes and returns the oldest event, or null when the list is empty. It runs on the
            /// queue thread and AddEvent on the SDK listener's thread, so both lock the list.
            /// </summary>
            public Listener.ProcessEventArgs GetNewEvent()
            {
                var result = default(Listener.ProcessEventArgs);
                lock (m_arrEvents)
                {
                    if (m_arrEvents.Count > 0)
                    {
                        result = m_arrEvents[0];
                        m_arrEvents.RemoveAt(0);
                    }
                }

                return result;
            }

            #region "IDisposable Support"
            private bool disposedValue; // To detect redundant calls

            /// <summary>
            /// Only clears m_bRunning. The worker ends after its current sleep or handler, and
            /// events still queued are dropped; later calls do nothing.
            /// </summary>
            protected virtual void Dispose(bool disposing)
            {
                if (!disposedValue)
                {
                    m_bRunning = false;
                    disposedValue = true;
                }
            }

            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }

            #endregion
        }

        /// <summary>
        /// Marks the link down and the logon needed before asking the SDK to tear down, so the
        /// pay-at-table loop reconnects and logs on at its next pass. SDK exceptions are ignored.
        /// </summary>
        public void TearDown()
        {
            Connected = false;
            NeedLogon = true;
            if (payment_sdk_ != null)
            {
                try
                {
                    payment_sdk_.TearDown();
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Shows the descriptions of arrData in order and maps the single selected index back to
        /// its record, so picking the second line returns arrData[1]. It returns null on a timeout,
        /// a non-zero status, no selection or more than one.
        /// </summary>
        private OptionsRec ShowOptionsList(string szTitle, List<OptionsRec> arrData, int iTimeOut)
        {
            OptionsRec result = null;
            string[] arrOptions = null;
            foreach (var rec in arrData)
            {
                if (arrOptions == null)
                {
                    arrOptions = new string[1];
                    arrOptions[0] = rec.ItemDesc;
                }
                else
                {
                    Array.Resize(ref arrOptions, arrOptions.Length + 1);
                    arrOptions[arrOptions.Length - 1] = rec.ItemDesc;
                }
            }

            var SelectOptions = PresentUserOptions(szTitle, arrOptions, iTimeOut);
            if (SelectOptions != null)
            {
                if (SelectOptions.Status == 0)
                {
                    if (SelectOptions.Values.SelectedIndices != null)
                    {
                        {
                            if (SelectOptions.Values.SelectedIndices.Count == 1)
                            {
                                var i = SelectOptions.Values.SelectedIndices[0];
                                result = arrData[i];
                            }
                        }

                    }
                }
                else
                {
                    {
                        result = null;
                    }
                }
            }
            return result;
        }

        private Thread CheckConnectionThread { get; set; }
        /// <summary>
        /// Body of the pay-at-table thread. Each pass reconnects if needed (Initialize blocks up to
        /// 20 s), logs on if needed, then runs one DoPatStageProc step. Idle passes sleep 1 s, so a
        /// dead link or failed logon is retried about once a second on top of the blocking time.
        /// When Running goes false the loop ends and OnPatSessionEnd is raised on this thread.
        /// </summary>
        private void CheckConnectionProc()
        {
            // Clears any table left over from an earlier run so that the first stage does not
            // release a stale track, and starts again from the clerk PIN, whatever stage the
            // earlier run was closed in.
            m_objCurrentTrack = null;
            PatStage = PayAtTableStages.RequestClerkId;
            while (Running)
            {
                if (!Connected)
                {
                    Initialize();
                }

                // Running is checked again because Initialize can block long enough for
                // CloseInstance to have run.
                if (Running)
                {

                    if (Connected)
                    {
                        if (NeedLogon)
                        {
                            // A short pause comes before each logon attempt. A reply with a
                            // non-zero Status adds 2 s more, while a timed-out logon (null) adds
                            // nothing beyond its own 20 s wait.
                            Thread.Sleep(400);
                            var login_event = this.Login(m_szuserId, m_szPassword, m_szMerchantId);
                            if (login_event != null)
                            {
                                if (login_event.Status != 0)
                                {
                                    Thread.Sleep(2000);
                                }
                            }
                        }

                        // NeedLogon is cleared by HandleTransactionEvent on the queue thread, not
                        // by Login returning. Right after a logon this check can still see true
                        // until that thread has handled LOGIN_COMPLETED, and the pass then sleeps
                        // 1 s.
                        if (NeedLogon == false)
                        {

                            if (Running)
                            {
                                try
                                {
                                    // An exception in a stage is logged, and the same stage runs
                                    // again on the next pass.
                                    this.DoPatStageProc();
                                }
                                catch (Exception ex)
                                {
                                    LogType.Log(m_szAppPath, LogType.eLogType.ePsdk, "Exception in DoPatStageProc " + ex.Message);

                                }
                            }

                        }
                        else
                        {

                            Thread.Sleep(1000);
                        }
                    }
                    else
                    {

                        Thread.Sleep(1000);
                    }
                }
            }
            OnPatSessionEnd?.Invoke(this);

        }

        public delegate void OnPatSessionEndEventHandler(object sender);
        public delegate void OnPayAtTableEventEventHandler(object sender, PatEventArgs e);
        public delegate void OnSessionEndedEventHandler(object sender, SessionEventArgs e);
        public delegate void OnStatusMessageEventHandler(object sender, StatusEventArgs e);
        public delegate void OnTransactionResultEventHandler(object sender, PaymentSession eventMsg);
        public delegate void OnTransactionSentEventHandler(object sender);
        public delegate void OnTransactionStartEventHandler(object sender, StatusEventArgs e);

        /// <summary>
        /// Runs the current pay-at-table stage once on the loop thread and sets the next one.
        /// Prompts block up to 100 s. Where a stage gets no answer (null) it mostly leaves PatStage
        /// alone, so the prompt is asked again next pass. Host data is exchanged through
        /// OnPayAtTableEvent as pipe-separated strings; a track is sent as "type|offset|position",
        /// for example "2|12|1".
        /// </summary>
        private void DoPatStageProc()
        {
            LogType.Log(m_szAppPath, LogType.eLogType.ePsdk, "Pat Stage: " + PatStage.ToString());
            switch (PatStage)
            {
                case PayAtTableStages.None:
                    {
                        PatStage = PayAtTableStages.RequestClerkId;
                        break;
                    }
                case PayAtTableStages.RequestClerkId:
                    {
                        // A track still held from an earlier payment is released before a new
                        // clerk signs in, using the same "type|offset|position" key.
                        if (m_objCurrentTrack != null)
                        {
                            PatEventArgs releaseArgs = new PatEventArgs(PayAtTableStages.ReleaseTable, m_objCurrentTrack.TrackType.ToString() + "|" + m_objCurrentTrack.TrackOffset.ToString() + "|" + m_objCurrentTrack.TransPos.ToString());
                            OnPayAtTableEvent?.Invoke(this, releaseArgs);
                            m_objCurrentTrack = null;
                        }

                        // A timeout, a non-zero status or an empty entry leaves the stage
                        // unchanged, so the PIN prompt is shown again.
                        var result = this.RequestUserInput(VerifoneSdk.InputType.Pin, "Enter Clerk Pin", "", 100);
                        if (result != null)
                        {
                            if (result.Status == 0)
                            {
                                if (string.IsNullOrEmpty(result.Values.Value) == false)
                                {
                                    long clerkpin = Utilities.StringToLong(result.Values.Value);
                                    // A PIN that Utilities.StringToLong turns into a value above 0
                                    // is sent to the host, which replies with the clerk id. Any
                                    // other value skips the check and lists tables with clerk 0.
                                    if (clerkpin > 0)
                                    {
                                        LogType.Log(m_szAppPath, LogType.eLogType.ePsdk, "Clerk Entered: " + clerkpin.ToString());
                                        PatEventArgs args = new PatEventArgs(PatStage, result.Values.Value);
                                        OnPayAtTableEvent?.Invoke(this, args);
                                        if (!args.m_bIsError)
                                        {
                                            CurrentClerkId = Utilities.StringToLong(args.ResponseData);
                                            PatStage = PayAtTableStages.RequestTableList;
                                        }
                                        else
                                        {

                                            // On rejection the host's text is shown for 5 s. The
                                            // stage is passed as its own value, so it stays at
                                            // RequestClerkId.
                                            PresentCustomerContent(args.ResponseData, 5, this.PatStage, VerifoneSdk.DisplayType.Clear);
                                        }
                                    }
                                    else
                                    {

                                        this.CurrentClerkId = 0;
                                        this.PatStage = PayAtTableStages.RequestTableList;
                                    }
                                }
                            }
                        }

                        break;
                    }
                case PayAtTableStages.RequestTableList:
                    {
                        // The track is released here too, because several later stages return to
                        // this one with a track still selected.
                        if (m_objCurrentTrack != null)
                        {
                            PatEventArgs releaseArgs = new PatEventArgs(PayAtTableStages.ReleaseTable, m_objCurrentTrack.TrackType.ToString() + "|" + m_objCurrentTrack.TrackOffset.ToString() + "|" + m_objCurrentTrack.TransPos.ToString());
                            OnPayAtTableEvent?.Invoke(this, releaseArgs);
                            m_objCurrentTrack = null;
                        }

                        // The host receives the clerk id as text, "0" when the PIN did not parse
                        // above 0.
                        var args = new PatEventArgs(PatStage, this.CurrentClerkId.ToString());
                        OnPayAtTableEvent?.Invoke(this, args);
                        if (!args.m_bIsError)
                        {
                            // Reply format: records separated by '|', each
                            // "type,position,offset,description,subtotal". For example,
                            // "2,1,12,Window,45.50|3,0,7,,12.00" gives two tracks labelled "Table
                            // 12" and "Tab 7". Extra fields are ignored, and fields that are not
                            // present keep their defaults.
                            string[] TrackList = args.ResponseData.Split('|');
                            string[] OptionsList = null;
                            List<TrackData> TrakDataList = new List<TrackData>();
                            foreach (var Record in TrackList)
                            {
                                string[] Parts = Record.Split(',');
                                TrackData Track = new TrackData();
                                for (int i = 0, loopTo = Parts.Length - 1; i <= loopTo; i++)
                                {
                                    switch (i)
                                    {
                                        case 0:
                                            {
                                                Track.TrackType = Utilities.StringToInt(Parts[i]);
                                                break;
                                            }
                                        case 1:
                                            {
                                                Track.TransPos = Utilities.StringToInt(Parts[i]);
                                                break;
                                            }
                                        case 2:
                                            {
                                                Track.TrackOffset = Utilities.StringToLong(Parts[i]);
                                                break;
                                            }
                                        case 3:
                                            {
                                                Track.Desc = Parts[i];
                                                break;
                                            }
                                        case 4:
                                            {
                                                Track.SubTotal = (decimal)Utilities.StringToDouble(Parts[i]);
                                                break;
                                            }
                                    }
                                }

                                TrakDataList.Add(Track);
                                if (OptionsList == null)
                                {
                                    OptionsList = new string[1];
                                    OptionsList[0] = Track.Description;
                                }
                                else
                                {
                                    Array.Resize(ref OptionsList, OptionsList.Length + 1);
                                    OptionsList[OptionsList.Length - 1] = Track.Description;
                                }
                            }

                            // The option labels are in the same order as TrakDataList, so the
                            // chosen index selects from it directly.
                            var SelectScreen = this.PresentUserOptions("Select Table", OptionsList, 100);
                            if (SelectScreen != null)
                            {
                                if (SelectScreen.Status == 0)
                                {
                                    if (SelectScreen.Values.SelectedIndices != null)
                                    {
                                        {
                                            if (SelectScreen.Values.SelectedIndices.Count == 1)
                                            {
                                                this.CurrentTableNo = SelectScreen.Values.SelectedIndices[0];
                                                // CurrentTableNo is the selected index, so this is
                                                // the chosen track.
                                                this.m_objCurrentTrack = TrakDataList[(int)this.CurrentTableNo];
                                                PatStage = PayAtTableStages.ConfirmTable;
                                            }
                                        }

                                    }
                                }
                                else
                                {

                                    // A non-zero status returns to the clerk PIN. A timeout, or a
                                    // reply without exactly one selection, repeats this stage.
                                    this.PatStage = PayAtTableStages.RequestClerkId;
                                }
                            }
                        }
                        else
                        {

                            // The host's error text is shown for 5 s, and PresentCustomerContent
                            // then sets the stage to RequestClerkId.
                            PresentCustomerContent(args.ResponseData, 5, PayAtTableStages.RequestClerkId, VerifoneSdk.DisplayType.Clear);
                        }

                        break;
                    }
                case PayAtTableStages.ConfirmTable:
                    {
                        // Asks, for example, "Use Table 12". A decline or a timeout goes back to
                        // the table list, which releases the track first.
                        var response = this.RequestUserInput(VerifoneSdk.InputType.Confirmation, "Use " + m_objCurrentTrack.Description, "", 100);
                        if (response != null)
                        {
                            if (response.Values.IsConfirmed)
                            {
                                PatStage = PayAtTableStages.GetTable;
                            }
                            else
                            {
                                PatStage = PayAtTableStages.RequestTableList;
                            }
                        }
                        else
                        {

                            this.PatStage = PayAtTableStages.RequestTableList;
                        }

                        break;
                    }
                case PayAtTableStages.GetTable:
                    {
                        if (m_objCurrentTrack != null)
                        {
                            // Asks the host for the bill of the chosen track. The reply is
                            // "subtotal|currency|refund", each part converted by a Utilities
                            // helper, and parts that are not present leave the earlier values.
                            PatEventArgs args = new PatEventArgs(PatStage, m_objCurrentTrack.TrackType.ToString() + "|" + m_objCurrentTrack.TrackOffset.ToString() + "|" + m_objCurrentTrack.TransPos.ToString());
                            OnPayAtTableEvent?.Invoke(this, args);
                            if (!args.m_bIsError)
                            {
                                string[] Parts = args.ResponseData.Split('|');
                                for (int i = 0, loopTo = Parts.Length - 1; i <= loopTo; i++)
                                {
                                    switch (i)
                                    {
                                        case 0:
                                            {
                                                m_objCurrentTrack.SubTotal = (decimal)Utilities.StringToDouble(Parts[i]);
                                                break;
                                            }
                                        case 1:
                                            {
                                                m_objCurrentTrack.Currency = Utilities.StringtoString(Parts[i]);
                                                break;
                                            }
                                        case 2:
                                            {
                                                m_objCurrentTrack.IsRefund = Utilities.StringToBool(Parts[i]);
                                                break;
                                            }
                                    }
                                }

                                this.PatStage = PayAtTableStages.TransactionPayPrompt;
                            }
                            else
                            {

                                // On a host error the text is shown and the dialogue restarts at
                                // the clerk PIN.
                                this.PresentCustomerContent(args.ResponseData, 5, PayAtTableStages.RequestClerkId, VerifoneSdk.DisplayType.Clear);
                            }
                        }
                        else
                        {

                            // Without a track, the message is shown and the dialogue returns to
                            // the table list.
                            this.PresentCustomerContent("No Track Selected", 5, PayAtTableStages.RequestTableList, VerifoneSdk.DisplayType.Clear);
                        }

                        break;
                    }
                case PayAtTableStages.TransactionPayPrompt:
                    {
                        if (m_objCurrentTrack != null)
                        {
                            var arrOptions = new List<OptionsRec>();
                            // The first option shows the outstanding balance formatted to 2
                            // places, with the currency appended directly. The ItemNo values 1 to
                            // 3 match PayInFullOption.
                            arrOptions.Add(new OptionsRec("Pay " + Utilities.FormatNumber((double)m_objCurrentTrack.OutStanding, 2) + m_objCurrentTrack.Currency, 1L));
                            arrOptions.Add(new OptionsRec("Partial Payment", 2L));
                            arrOptions.Add(new OptionsRec("Cancel", 3L));
                            var SelectedItem = ShowOptionsList("Select Full/Partial Payment", arrOptions, 100);
                            if (SelectedItem != null)
                            {
                                m_objCurrentTrack.PayMentOption = (PayInFullOption)(int)SelectedItem.ItemNo;
                                switch (m_objCurrentTrack.PayMentOption)
                                {
                                    case PayInFullOption.PayInFull:
                                        // Paying in full takes the whole outstanding balance as
                                        // the payment amount.
                                        m_objCurrentTrack.PaymentAmount = m_objCurrentTrack.OutStanding;
                                        this.PatStage = PayAtTableStages.PromptForGratuity;
                                        break;
                                    case PayInFullOption.PartPay:
                                        {
                                            this.PatStage = PayAtTableStages.EnterPaymentAmount;
                                            break;
                                        }

                                    case PayInFullOption.Cancel:
                                        {
                                            this.PatStage = PayAtTableStages.RequestTableList;
                                            break;
                                        }

                                    default:
                                        this.PatStage = PayAtTableStages.RequestClerkId;
                                        break;
                                }
                            }
                            else
                            {
                                // No answer, a non-zero status or no single choice returns to the
                                // table list.
                                this.PatStage = PayAtTableStages.RequestTableList;
                            }
                        }
                        else
                        {

                            this.PatStage = PayAtTableStages.RequestTableList;
                        }

                        break;
                    }
                case PayAtTableStages.EnterPaymentAmount:
                    {
                        if (m_objCurrentTrack != null)
                        {

                            var Result = this.RequestUserInput(VerifoneSdk.InputType.Number, "Enter Amount", "", 100);
                            if (Result != null)
                            {
                                if (Result.Status == 0)
                                {
                                    // The terminal's number is scaled by GetDecimalValue, so Value
                                    // 2000 at scale 2 becomes 20.00.
                                    m_objCurrentTrack.PaymentAmount = (decimal)this.GetDecimalValue(Result.Values.NumericValue);
                                    if (m_objCurrentTrack.PaymentAmount > 0m)
                                    {
                                        // An amount larger than the balance is refused. The
                                        // message passes None, so the stage stays at
                                        // EnterPaymentAmount and asks again. Zero, a failed entry
                                        // or a timeout go back to the payment choice.
                                        if (m_objCurrentTrack.PaymentAmount > m_objCurrentTrack.OutStanding)
                                        {
                                            PresentCustomerContent("Amount Cannot Exceed " + Utilities.FormatNumber((double)m_objCurrentTrack.OutStanding, 2), 5, PayAtTableStages.None, VerifoneSdk.DisplayType.Clear);
                                        }
                                        else
                                        {
                                            this.PatStage = PayAtTableStages.PromptForGratuity;
                                        }
                                    }
                                    else
                                    {
                                        this.PatStage = PayAtTableStages.TransactionPayPrompt;
                                    }
                                }
                                else
                                {

                                    this.PatStage = PayAtTableStages.TransactionPayPrompt;
                                }
                            }
                            else
                            {

                                this.PatStage = PayAtTableStages.TransactionPayPrompt;
                            }
                        }
                        else
                        {

                            this.PatStage = PayAtTableStages.TransactionPayPrompt;
                        }

                        break;
                    }
                case PayAtTableStages.PromptForGratuity:
                    {
                        if (m_objCurrentTrack != null)
                        {
                            // The gratuity menu is only shown when enabled and something is
                            // outstanding. Otherwise GratuityValue keeps whatever it already held,
                            // which is 0 for a freshly listed track.
                            if (m_bPromptForGratuityOnPED == true)
                            {
                                if (m_objCurrentTrack.OutStanding > 0m)
                                {
                                    var arrOptions = new List<OptionsRec>();
                                    arrOptions.Add(new OptionsRec("No Gratuity", 0L));
                                    arrOptions.Add(new OptionsRec("5 %", 1L));
                                    arrOptions.Add(new OptionsRec("10 %", 2L));
                                    arrOptions.Add(new OptionsRec("12.5 %", 3L));
                                    arrOptions.Add(new OptionsRec("15 %", 4L));
                                    arrOptions.Add(new OptionsRec("Enter Amount", 5L));
                                    var SelectedItem = this.ShowOptionsList("Select Gratuity", arrOptions, 100);
                                    if (SelectedItem != null)
                                    {
                                        m_objCurrentTrack.GratuityOption = (GratuityOptions)(int)SelectedItem.ItemNo;
                                        decimal OnePerc = default;
                                        decimal Gratuity = default;
                                        // Percentages are of the track's outstanding balance, not
                                        // of a part payment. For 45.50 outstanding one percent is
                                        // 0.455, so 10% gives 4.55, and 12.5% gives 5.6875 before
                                        // Utilities.RoundUp to two places.
                                        if (m_objCurrentTrack.OutStanding != 0m)
                                        {
                                            OnePerc = m_objCurrentTrack.OutStanding / 100m;
                                        }

                                        switch (m_objCurrentTrack.GratuityOption)
                                        {
                                            case GratuityOptions.Five_Perc:
                                                Gratuity = OnePerc * 5m;
                                                m_objCurrentTrack.GratuityValue = (decimal)Utilities.RoundUp((double)Gratuity, 2);
                                                this.PatStage = PayAtTableStages.SelectPaymentType;
                                                break;
                                            case GratuityOptions.Ten_Perc:
                                                Gratuity = OnePerc * 10m;
                                                m_objCurrentTrack.GratuityValue = (decimal)Utilities.RoundUp((double)Gratuity, 2);
                                                this.PatStage = PayAtTableStages.SelectPaymentType;
                                                break;
                                            case GratuityOptions.Twelve_HalfPerc:
                                                // 12.5 is applied in double arithmetic and the
                                                // result converted back to decimal.
                                                Gratuity = (decimal)((double)OnePerc * 12.5);
                                                m_objCurrentTrack.GratuityValue = (decimal)Utilities.RoundUp((double)Gratuity, 2);
                                                this.PatStage = PayAtTableStages.SelectPaymentType;
                                                break;
                                            case GratuityOptions.FiveTeen_Perc:
                                                Gratuity = OnePerc * 15m;
                                                m_objCurrentTrack.GratuityValue = (decimal)Utilities.RoundUp((double)Gratuity, 2);
                                                this.PatStage = PayAtTableStages.SelectPaymentType;
                                                break;
                                            case GratuityOptions.ManualEntry:
                                                {
                                                    this.PatStage = PayAtTableStages.EnterGratuityValue;
                                                    break;
                                                }

                                            case GratuityOptions.None:
                                                {
                                                    m_objCurrentTrack.GratuityValue = 0m;
                                                    this.PatStage = PayAtTableStages.SelectPaymentType;
                                                    break;
                                                }
                                        }
                                    }
                                    else
                                    {
                                        // No answer, a non-zero status or no single choice returns
                                        // to the table list.
                                        this.PatStage = PayAtTableStages.RequestTableList;
                                    }
                                }
                                else
                                {

                                    this.PatStage = PayAtTableStages.SelectPaymentType;
                                }
                            }
                            else
                            {
                                {
                                    this.PatStage = PayAtTableStages.SelectPaymentType;
                                }
                            }
                        }
                        else
                        {

                            this.PatStage = PayAtTableStages.RequestClerkId;
                        }

                        break;
                    }
                case PayAtTableStages.EnterGratuityValue:
                    {
                        if (m_objCurrentTrack != null)
                        {
                            var Result = this.RequestUserInput(VerifoneSdk.InputType.Number, "Enter Gratuity", "", 100);
                            if (Result != null)
                            {
                                if (Result.Status == 0)
                                {
                                    // Any value, including 0, is accepted as the gratuity. A
                                    // failed entry or a timeout shows the gratuity menu again.
                                    m_objCurrentTrack.GratuityValue = (decimal)this.GetDecimalValue(Result.Values.NumericValue);
                                    this.PatStage = PayAtTableStages.SelectPaymentType;
                                }
                                else
                                {
                                    this.PatStage = PayAtTableStages.PromptForGratuity;
                                }
                            }
                            else
                            {
                                this.PatStage = PayAtTableStages.PromptForGratuity;
                            }
                        }
                        else
                        {
                            this.PatStage = PayAtTableStages.RequestClerkId;
                        }

                        break;
                    }
                case PayAtTableStages.SelectPaymentType:
                    {
                        if (m_objCurrentTrack != null)
                        {
                            // Cash is only offered when a cash media number is set. Without it,
                            // PayMentTypeOption keeps its value (None for a new track), and
                            // ProcessTransaction takes the card path because it only tests for
                            // Cash.
                            if (m_iCashMediaNo > 0)
                            {
                                var arrOptions = new List<OptionsRec>();
                                arrOptions.Add(new OptionsRec("Card", 1L));
                                arrOptions.Add(new OptionsRec("Cash", 2L));
                                arrOptions.Add(new OptionsRec("Cancel", 0L));
                                var SelectedItem = this.ShowOptionsList("Select Payment Type", arrOptions, 100);
                                if (SelectedItem != null)
                                {
                                    // ItemNo 1 or 2 becomes Card or Cash. Cancel's 0 becomes None
                                    // and returns to the payment choice.
                                    m_objCurrentTrack.PayMentTypeOption = (PaymentTypeOptions)(int)SelectedItem.ItemNo;
                                    if (m_objCurrentTrack.PayMentTypeOption == PaymentTypeOptions.None)
                                    {
                                        this.PatStage = PayAtTableStages.TransactionPayPrompt;
                                    }
                                    else
                                    {

                                        this.PatStage = PayAtTableStages.ConfimBillAmount;
                                    }
                                }
                                else
                                {

                                    this.PatStage = PayAtTableStages.TransactionPayPrompt;
                                }
                            }
                            else
                            {
                                {
                                    PatStage = PayAtTableStages.ConfimBillAmount;
                                }
                            }
                        }
                        else
                        {

                            this.PatStage = PayAtTableStages.RequestClerkId;
                        }

                        break;
                    }
                // Builds a Sale from the track. IsRefund is copied from the host's bill, which
                // makes CreatePayment call ProcessRefund while TransType stays Sale.
                case PayAtTableStages.ProcessTransaction:
                    {
                        if (m_objCurrentTrack != null)
                        {
                            PaymentSessionArgs e = new PaymentSessionArgs(VerifoneSdk.TransactionType.Sale);
                            e.TotalValue = m_objCurrentTrack.PaymentAmount;
                            e.Gratuity = m_objCurrentTrack.GratuityValue;
                            e.CurrencyCode = m_objCurrentTrack.Currency;
                            e.IsRefund = m_objCurrentTrack.IsRefund;
                            e.TrackOFfset = m_objCurrentTrack.TrackOffset;
                            e.TrackType = m_objCurrentTrack.TrackType;
                            e.TransPos = m_objCurrentTrack.TransPos;
                            e.DeviceMode = this.m_eDevice_Mode;
                            // Cash does not go through MakePayment. Once the clerk confirms
                            // receipt, a Payment marked AUTHORIZED is built here and reported
                            // through OnTransactionResult on this thread. Its Total is the payment
                            // amount without the gratuity, so 40.00 and 4.00 become 4000 and 400.
                            // A decline goes back to the table list; a timeout asks again.
                            if (m_objCurrentTrack.PayMentTypeOption == PaymentTypeOptions.Cash)
                            {
                                e.PayType = VerifoneSdk.PaymentType.Cash;
                                e.IsCash = true;
                                var szPrompt = "";
                                szPrompt += $"Recived Cash\n";
                                szPrompt += $"From Customer\n";
                                szPrompt += $"Amount : " + Utilities.FormatNumber((double)e.EftSendValue, 2) + m_objCurrentTrack.Currency + "\n";
                                VerifoneSdk.UserInputEvent CashOption = this.RequestUserInput(VerifoneSdk.InputType.Confirmation, szPrompt, "", 100);
                                if (CashOption != null)
                                {
                                    if (CashOption.Values.IsConfirmed)
                                    {

                                        // The session is not reset for cash. The new args and
                                        // result replace the earlier ones on the shared session
                                        // object.
                                        CurrentPaymentSession.PaySessionArgs = e;
                                        CurrentPaymentSession.PayMentResult = new VerifoneSdk.Payment();
                                        CurrentPaymentSession.PayMentResult.AuthResult = VerifoneSdk.AuthorizationResult.AUTHORIZED;
                                        CurrentPaymentSession.PayMentResult.Amounts.Total = new VerifoneSdk.Decimal(2, (long)Math.Round(m_objCurrentTrack.PaymentAmount * 100m));
                                        CurrentPaymentSession.PayMentResult.Amounts.Gratuity = new VerifoneSdk.Decimal(2, (long)Math.Round(m_objCurrentTrack.GratuityValue * 100m));
                                        OnTransactionResult?.Invoke(this, CurrentPaymentSession);
                                        this.PatStage = PayAtTableStages.ContinueTransaction;
                                    }
                                    else
                                    {
                                        this.PatStage = PayAtTableStages.RequestTableList;
                                    }
                                }
                            }
                            else
                            {

                                e.IsCash = false;
                                // Starts a session, sends the basket and starts the payment. The
                                // terminal's result arrives later as events.
                                var payment_response = this.MakePayment(e);
                                if (payment_response.m_bError == true)
                                {

                                    // The SDK's error text is shown for 5 s, and the stage ends at
                                    // RequestTableList either way.
                                    PresentCustomerContent(payment_response.m_szError, 5, PayAtTableStages.RequestTableList, VerifoneSdk.DisplayType.Clear);
                                    this.PatStage = PayAtTableStages.RequestTableList;
                                }
                                else
                                {

                                    // From here the loop only idles until the EndTheSession event
                                    // moves the stage on.
                                    this.PatStage = PayAtTableStages.WaitingForPayment;
                                }
                            }
                        }
                        else
                        {

                            this.PatStage = PayAtTableStages.RequestTableList;
                        }

                        break;
                    }
                case PayAtTableStages.ConfimBillAmount:
                    {
                        if (m_objCurrentTrack != null)
                        {
                            // The summary is titled with Desc rather than Description. It shows
                            // the amount, and adds gratuity and total lines only when a gratuity
                            // is set: 40.00 with 4.00 shows a total of 44.00.
                            var szPrompt = "";
                            szPrompt = szPrompt + $"{m_objCurrentTrack.Desc} Summary\n";
                            szPrompt = szPrompt + $"Amount : " + Utilities.FormatNumber((double)m_objCurrentTrack.PaymentAmount, 2) + m_objCurrentTrack.Currency + "\n";
                            if (m_objCurrentTrack.GratuityValue != 0m)
                            {
                                szPrompt = szPrompt + $"Gratuity : " + Utilities.FormatNumber((double)m_objCurrentTrack.GratuityValue, 2) + m_objCurrentTrack.Currency + "\n";
                                szPrompt = szPrompt + $"Total : " + Utilities.FormatNumber((double)(m_objCurrentTrack.PaymentAmount + m_objCurrentTrack.GratuityValue), 2) + m_objCurrentTrack.Currency + "\n";
                            }

                            var response = this.RequestUserInput(VerifoneSdk.InputType.Confirmation, szPrompt, "", 100);
                            // A decline goes back to the table list. A timeout leaves the stage,
                            // so the summary is shown again.
                            if (response != null)
                            {
                                if (response.Values.IsConfirmed)
                                {
                                    PatStage = PayAtTableStages.ProcessTransaction;
                                }
                                else
                                {
                                    this.PatStage = PayAtTableStages.RequestTableList;
                                }
                            }
                        }
                        else
                        {

                            this.PatStage = PayAtTableStages.RequestClerkId;
                        }

                        break;
                    }
                case PayAtTableStages.WaitingForPayment:
                    {
                        // Polled every 500 ms. The queue thread sets PatStage to
                        // ContinueTransaction when the session ends.
                        Thread.Sleep(500);
                        break;
                    }
                // Offers to print ReceiptText on the terminal. Whatever the answer or the print
                // outcome, the dialogue then restarts at the clerk PIN; only a timeout (null) asks
                // again.
                case PayAtTableStages.PrintReceipt:
                    {
                        if (CurrentPaymentSession is not null)
                        {
                            if (CurrentPaymentSession.PaySessionArgs is not null)
                            {
                                if (CurrentPaymentSession.PaySessionArgs.ReceiptText.Length > 0)
                                {
                                    var response = this.RequestUserInput(VerifoneSdk.InputType.Confirmation, "Print Receipt", "", 100);
                                    if (response != null)
                                    {
                                        if (response.Values.IsConfirmed)
                                        {
                                            // The receipt is wrapped in HTML for the terminal
                                            // printer. Each line ends in <br>, and spaces become
                                            // &nbsp; so that column alignment survives in the
                                            // Courier font.
                                            var PrtLines = CurrentPaymentSession.PaySessionArgs.ReceiptText.Split('\n');
                                            string szReceiptFormated = "";
                                            szReceiptFormated += "<!DOCTYPE html>";
                                            szReceiptFormated += "<html lang=\"en\">";
                                            szReceiptFormated += "<meta charset=\"utf-8\">";
                                            szReceiptFormated += "<title>Page Title</title>";
                                            szReceiptFormated += "<body>";
                                            szReceiptFormated += "<div style=\"font-family: Courier;\">";
                                            foreach (var szLine in PrtLines)
                                            {
                                                // For example, "TOTAL  12.00" becomes
                                                // "TOTAL&nbsp;&nbsp;12.00<br>".
                                                string szHtmlLine = szLine.Replace(" ", "&nbsp;");
                                                szReceiptFormated = szReceiptFormated + szHtmlLine + "<br>";
                                            }

                                            szReceiptFormated += "</div>";
                                            szReceiptFormated += "</body>";
                                            szReceiptFormated += "</html>";
                                            // Waits up to 13 s for RECEIPT_PRINTED, and its result
                                            // is not checked.
                                            PrintText(szReceiptFormated, 10, VerifoneSdk.ContentType.Html, ReceiptType.CustomerCopy, DeliveryMethod.Print);

                                            this.PatStage = PayAtTableStages.RequestClerkId;
                                        }
                                        else
                                        {
                                            this.PatStage = PayAtTableStages.RequestClerkId;
                                        }
                                    }
                                }
                                else
                                {

                                    PatStage = PayAtTableStages.RequestClerkId;
                                }
                            }
                            else
                            {

                                this.PatStage = PayAtTableStages.RequestClerkId;
                            }
                        }
                        else
                        {

                            this.PatStage = PayAtTableStages.RequestClerkId;
                        }

                        break;
                    }
                // Runs after a payment. If TransactionComplete was set on the session arguments,
                // it goes to the receipt or back to the clerk PIN. Otherwise the host is asked for
                // the track's new bill, in the same "subtotal|currency|refund" form as GetTable. A
                // non-zero subtotal offers to pay the rest. A zero subtotal, a decline or a
                // timeout restart at the clerk PIN, which releases the track.
                case PayAtTableStages.ContinueTransaction:
                    {
                        if (m_objCurrentTrack != null)
                        {
                            // PaySessionArgs was set by StartPaymentSession through Create, or by
                            // the cash branch of ProcessTransaction.
                            if (CurrentPaymentSession.PaySessionArgs.TransactionComplete == true)
                            {
                                if (CurrentPaymentSession.PaySessionArgs.ReceiptText.Length > 0)
                                {
                                    this.PatStage = PayAtTableStages.PrintReceipt;
                                }
                                else
                                {

                                    PatStage = PayAtTableStages.RequestClerkId;
                                }
                            }
                            else
                            {
                                PatEventArgs args = new PatEventArgs(PatStage, m_objCurrentTrack.TrackType.ToString() + "|" + m_objCurrentTrack.TrackOffset.ToString() + "|" + m_objCurrentTrack.TransPos.ToString());
                                OnPayAtTableEvent?.Invoke(this, args);
                                if (!args.m_bIsError)
                                {
                                    string[] Parts = args.ResponseData.Split('|');
                                    for (int i = 0, loopTo = Parts.Length - 1; i <= loopTo; i++)
                                    {
                                        switch (i)
                                        {
                                            case 0:
                                                {
                                                    m_objCurrentTrack.SubTotal = (decimal)Utilities.StringToDouble(Parts[i]);
                                                    break;
                                                }
                                            case 1:
                                                {
                                                    m_objCurrentTrack.Currency = Utilities.StringtoString(Parts[i]);
                                                    break;
                                                }
                                            case 2:
                                                {
                                                    m_objCurrentTrack.IsRefund = Utilities.StringToBool(Parts[i]);
                                                    break;
                                                }
                                        }
                                    }

                                    // A non-zero subtotal means something is still owed. Since
                                    // Payments stays 0, the subtotal is also the OutStanding shown
                                    // by the next TransactionPayPrompt.
                                    if (m_objCurrentTrack.SubTotal != 0m)
                                    {
                                        var szPrompt = "";
                                        szPrompt += $"Continue With Transaction\n";
                                        szPrompt += $"Amount : " + Utilities.FormatNumber((double)m_objCurrentTrack.SubTotal, 2) + m_objCurrentTrack.Currency + "\n";
                                        var response = this.RequestUserInput(VerifoneSdk.InputType.Confirmation, szPrompt, "", 100);
                                        if (response != null)
                                        {
                                            if (response.Values.IsConfirmed)
                                            {
                                                this.PatStage = PayAtTableStages.TransactionPayPrompt;
                                            }
                                            else
                                            {

                                                this.PatStage = PayAtTableStages.RequestClerkId;
                                            }
                                        }
                                        else
                                        {

                                            this.PatStage = PayAtTableStages.RequestClerkId;
                                        }
                                    }
                                    else
                                    {

                                        this.PatStage = PayAtTableStages.RequestClerkId;
                                    }
                                }
                                else
                                {

                                    // On a host error the text is shown and the dialogue restarts
                                    // at the clerk PIN.
                                    this.PresentCustomerContent(args.ResponseData, 5, PayAtTableStages.RequestClerkId, VerifoneSdk.DisplayType.Clear);
                                }
                            }
                        }
                        else
                        {

                            this.PatStage = PayAtTableStages.RequestClerkId;
                        }

                        break;
                    }

                // Only raises the release request; the stage is left as it is.
                case PayAtTableStages.ReleaseTable:
                    {
                        if (m_objCurrentTrack != null)
                        {
                            PatEventArgs args = new PatEventArgs(PatStage, m_objCurrentTrack.TrackType.ToString() + "|" + m_objCurrentTrack.TrackOffset.ToString() + "|" + m_objCurrentTrack.TransPos.ToString());
                            OnPayAtTableEvent?.Invoke(this, args);
                        }

                        break;
                    }
            }
        }

        /// <summary>
        /// Converts an SDK Decimal to double as Value / 10^Scale, building the divisor as text.
        /// Scale 2 gives "100", so Value 1250 becomes 12.5. A scale of 0 or less returns Value
        /// unchanged.
        /// </summary>
        private double GetDecimalValue(VerifoneSdk.Decimal objDecimal)
        {
            long integer = objDecimal.Value;
            double result = 0.0;
            string szDivisor = "";
            int iDivisor = 0;
            if (objDecimal.Scale > 0)
            {
                szDivisor = szDivisor.PadLeft(objDecimal.Scale, '0');
                szDivisor = "1" + szDivisor;
                iDivisor = Utilities.StringToInt(szDivisor);
            }

            if (iDivisor > 0)
            {
                result = (double)integer / iDivisor;
            }
            else
            {
                result = (double)integer;
            }

            return result;
        }

        /// <summary>
        /// Runs the three steps of a card payment in order and stops at the first that returns
        /// null, with a message naming that step. Success only means the payment was started:
        /// PaymentInProgress is set and the SDK session id kept. The outcome arrives later through
        /// HandlePaymentCompletedEvent and OnTransactionResult. A non-zero CreatePayment status
        /// returns the SDK's message, or a default text when it has none.
        /// </summary>
        public Result MakePayment(PaymentSessionArgs e)
        {
            Result result = new Result();
            if (StartPaymentSession(e) is not null)
            {
                if (CreateBasket(e) is not null)
                {
                    Status status = CreatePayment(e);
                    if (status != null)
                    {
                        if (status.StatusCode == 0)
                        {
                            CurrentPaymentSession.PaymentInProgress = true;
                            CurrentPaymentSession.PaySessionId = status.SessionId;
                        }
                        else
                        {
                            result.m_bError = true;
                            if (string.IsNullOrEmpty(status.Message))
                            {

                                result.m_szError = "Failed To Create Payment";
                            }
                            else
                            {
                                result.m_szError = status.Message;
                            }
                        }
                    }
                    else
                    {
                        result.m_bError = true;
                        result.m_szError = "Failed To Create Payment";
                    }
                }
                else
                {
                    result.m_bError = true;
                    result.m_szError = "Failed To Create Basket";
                }
            }
            else
            {
                result.m_bError = true;
                result.m_szError = "Failed To Start Payment Session";
            }
            return result;
        }

        /// <summary>
        /// Never null: an unset address reads as an empty string.
        /// </summary>
        public string TerminalIp
        {
            get
            {
                if (string.IsNullOrEmpty(m_szIpAddress))
                {
                    return string.Empty;
                }
                else
                {
                    return m_szIpAddress;
                }
            }
        }

        /// <summary>
        /// The instance id from the constructor. It is also the SDK's identifier and is sent in
        /// every status event.
        /// </summary>
        public int EftNo
        {
            get
            {
                return m_iInstanceId;
            }
        }

        /// <summary>
        /// Runs on the SDK listener's thread for every callback. The event is queued first, and a
        /// PaymentCompleted event is followed by a synthetic EndTheSession, so session-end handling
        /// always follows the payment result. Then the matching waiter is signalled directly, so a
        /// blocked request can finish without waiting for the queue thread. With no queue, before
        /// Initialize or after CloseInstance, the callback is dropped, waiters included.
        /// </summary>
        private void listener1__Notification(object sender, Listener.ProcessEventArgs e)
        {
            // Sleep(0) only yields the thread and changes no state.
            if (e.StatusCode != 0)
            {
                System.Threading.Thread.Sleep(0);
            }

            if (m_objEventQueue != null)
            {
                m_objEventQueue.AddEvent(e);
                if (e.EventType == Listener.EventTypes.PaymentCompleted)
                {
                    Listener.ProcessEventArgs objEndEvent = new Listener.ProcessEventArgs();
                    objEndEvent.EventType = Listener.EventTypes.EndTheSession;
                    m_objEventQueue.AddEvent(objEndEvent);
                }

                // Each waiter still ignores events whose Type is not the one it was last reset
                // for.
                switch (e.EventType)
                {
                    case Listener.EventTypes.TransactionEvent:
                        {
                            this.m_objTransactionEvent.GotEvent(e.transactionEvent);
                            break;
                        }
                    case Listener.EventTypes.BasketEvent:
                        {
                            this.m_objBasketEvent.GotEvent(e.basketEvent);
                            break;
                        }
                    case Listener.EventTypes.UserInput:
                        {
                            m_objUserInputEvent.GotEvent(e.userInputEvent);
                            break;
                        }
                    case Listener.EventTypes.CommerceEvent:
                        {
                            this.m_objCommerceEvent.GotEvent(e.commerceEvent);
                            break;
                        }
                    case Listener.EventTypes.ReconciliationEvent:
                        {
                            this.m_objReconsileEvent.GotEvent(e.reconciliationEvent);
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Runs on the queue thread, one event at a time in arrival order, and routes each event to
        /// its handler. OnStatusMessage, OnTransactionStart, OnTransactionResult and OnSessionEnded
        /// raised from here all reach their handlers on this thread.
        /// </summary>
        private void m_objEventQueue_OnNewEvent(object sender, Listener.ProcessEventArgs e)
        {
            switch (e.EventType)
            {
                case Listener.EventTypes.Status:
                    {
                        HandleStatusEvent(e.statusEvent);
                        break;
                    }
                case Listener.EventTypes.TransactionEvent:
                    {
                        HandleTransactionEvent(e.transactionEvent);
                        break;
                    }
                case Listener.EventTypes.DeviceVitalsInformation:
                    {
                        HandleDeviceVitalsEvent(e.deviceVitalsInformationEvent);
                        break;
                    }
                case Listener.EventTypes.Notification:
                    {
                        HandleNotificationEvent(e.notificationEvent);
                        break;
                    }
                case Listener.EventTypes.UserInput:
                    {
                        HandleUserInputEvent(e.userInputEvent);
                        break;
                    }
                case Listener.EventTypes.BasketEvent:
                    {
                        HandleBasketEvent(e.basketEvent);
                        break;
                    }
                case Listener.EventTypes.CommerceEvent:
                    {
                        HandleCommerceEvent(e.commerceEvent);
                        break;
                    }
                case Listener.EventTypes.PaymentCompleted:
                    {
                        HandlePaymentCompletedEvent(e.paymentCompletedEvent);
                        break;
                    }
                case Listener.EventTypes.PrintEvent:
                    {
                        HandlePrintEvent(e.printEvent);
                        break;
                    }
                case Listener.EventTypes.ReconciliationEvent:
                    {
                        HandleReconciliationEvent(e.reconciliationEvent);
                        break;
                    }
                // The synthetic event queued after a payment completion. It hands the session to
                // OnSessionEnded, moves the pay-at-table dialogue to ContinueTransaction in any
                // device mode, and marks the payment finished.
                case Listener.EventTypes.EndTheSession:
                    {
                        OnSessionEnded?.Invoke(this, new SessionEventArgs(this.m_eDevice_Mode, CurrentPaymentSession));
                        this.PatStage = PayAtTableStages.ContinueTransaction;
                        CurrentPaymentSession.PaymentInProgress = false;
                        break;
                    }
            }
        }

        private void HandlePrintEvent(VerifoneSdk.PrintEvent eventMsg)
        {
        }
        /// <summary>
        /// Stores the payment outcome on CurrentPaymentSession and always raises
        /// OnTransactionResult, even for event types it does not match.
        /// TRANSACTION_PAYMENT_COMPLETED keeps the payment on success or records the error message.
        /// TRANSACTION_ENDED keeps the first payment of the transaction; on a non-zero status it
        /// does so only when the status is not -11 and at least one payment exists.
        /// </summary>
        private void HandlePaymentCompletedEvent(VerifoneSdk.PaymentCompletedEvent eventMsg)
        {
            string type = eventMsg.Type ?? "";
            switch (type)
            {
                case "TRANSACTION_PAYMENT_COMPLETED":
                    {
                        if (eventMsg.Status == 0)
                        {
                            CurrentPaymentSession.PayMentResult = eventMsg.Payment;
                        }
                        else
                        {
                            {
                                CurrentPaymentSession.IsError = true;
                                CurrentPaymentSession.ErrorMessage = eventMsg.Message;
                            }
                        }

                        break;
                    }
                case "TRANSACTION_ENDED":
                    {
                        if (eventMsg.Status == 0)
                        {
                            CurrentPaymentSession.PayMentResult = eventMsg.Transaction.Payments[0];
                        }
                        else
                        {
                            {
                                if (eventMsg.Status != -11)
                                {
                                    if (eventMsg.Transaction != null)
                                    {
                                        if (eventMsg.Transaction.Payments != null)
                                        {
                                            if (eventMsg.Transaction.Payments.Count > 0)
                                            {
                                                CurrentPaymentSession.PayMentResult = eventMsg.Transaction.Payments[0];
                                            }
                                        }
                                    }

                                }
                            }
                        }

                        break;
                    }
            }
            OnTransactionResult?.Invoke(this, CurrentPaymentSession);
            System.Threading.Thread.Sleep(0);
        }

        private void HandleReconciliationEvent(VerifoneSdk.ReconciliationEvent eventMsg)
        {
            string type = eventMsg.Type ?? "";
            if (type == "ReconciliationEvent")
            {
            }
        }

        #endregion
    }
}
