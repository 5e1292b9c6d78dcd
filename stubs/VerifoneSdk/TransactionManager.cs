// Stand-in for the Verifone payment terminal SDK (a device and its services), not the real library.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;

namespace VerifoneSdk;

/// <summary>
/// The terminal behind one PaymentSdk. Each request returns at once, saying whether the terminal
/// took it (StatusCode 0, or true); the terminal then carries it out in turn on its own thread,
/// which makes every report to the listener. The fields are guarded by sync; no lock is held
/// while the listener runs.
/// </summary>
public sealed partial class TransactionManager
{
    internal const int Success = 0;
    internal const int Failure = -1;
    internal const int Cancelled = -2;
    internal const int TimedOut = -3;

    private const TransactionManagerState SessionOpen = (TransactionManagerState)1;

    private readonly object sync = new object();
    private readonly Queue<Action> jobs = new Queue<Action>();
    private readonly string name;
    private CommerceListener2 listener;
    private Thread worker;
    private bool stopping;
    private bool disposed;
    private int epoch; // raised by TearDown and Dispose, which stops the waits of older jobs
    private Device device;
    private PsdkDeviceInformation selected;
    private bool connected;
    private string userId;
    private string merchantId;
    private Session session;
    private int lastId;

    internal TransactionManager(string instanceId)
    {
        name = "Terminal " + instanceId;
        BasketManager = new BasketManager(this);
        ReportManager = new ReportManager(this);
    }

    public TransactionManagerState State => Locked(() => session == null ? TransactionManagerState.NoSession : SessionOpen);

    public BasketManager BasketManager { get; }

    public ReportManager ReportManager { get; }

    internal PsdkDeviceInformation DeviceInformation => Locked(() => selected);

    internal AmountTotals CurrentAmountTotals => Locked(() => session?.Totals);

    internal void Select(PsdkDeviceInformation chosen)
    {
        lock (sync)
        {
            selected = chosen;
        }
    }

    internal Status Initialize(CommerceListener2 newListener, string address, string connectionType)
    {
        lock (sync)
        {
            if (disposed)
            {
                return Refused("The SDK has been disposed");
            }

            address = string.IsNullOrWhiteSpace(address) ? selected?.Address : address.Trim();
            listener = newListener;
            Disconnect();
            stopping = false;
            Enqueue(() => Connect(address, connectionType ?? "tcpip"));
            if (worker == null)
            {
                worker = new Thread(Run) { IsBackground = true, Name = name };
                worker.Start();
            }

            return Accepted();
        }
    }

    private void Connect(string address, string connectionType)
    {
        if (string.IsNullOrEmpty(address))
        {
            Raise(new Status("STATUS_INITIALIZED", Failure, "No device address"));
            return;
        }

        Device found = Device.At(address);
        lock (sync)
        {
            device = found;
            selected = new PsdkDeviceInformation(address);
            connected = true;
        }

        Raise(new Status("STATUS_INITIALIZED", Success, "Terminal " + found.TerminalId + " ready (" + connectionType + " " + address + ")"));
    }

    /// <summary>Answered by the TransactionEvent "LOGIN_COMPLETED".</summary>
    public Status LoginWithCredentials(LoginCredentials credentials)
    {
        string user = (credentials ?? throw new ArgumentNullException(nameof(credentials))).UserId;
        string merchant = credentials.MerchantId;
        return WhenConnected(() => CompleteLogin(user, merchant));
    }

    private void CompleteLogin(string user, string merchant)
    {
        if (string.IsNullOrEmpty(user))
        {
            Raise(new TransactionEvent { Type = "LOGIN_COMPLETED", Status = Failure, Message = "Login refused: no user id" });
            return;
        }

        lock (sync)
        {
            userId = user;
            merchantId = string.IsNullOrEmpty(merchant) ? device.MerchantId : merchant;
        }

        Raise(new TransactionEvent { Type = "LOGIN_COMPLETED", Status = Success, Message = "Logged in: " + user });
    }

    /// <summary>Answered by the TransactionEvent "SESSION_STARTED". Needs a login.</summary>
    public bool StartSession(Transaction transaction)
    {
        lock (sync)
        {
            if (!connected || userId == null || session != null)
            {
                return false;
            }

            session = new Session("S" + (++lastId).ToString("D6"), transaction);
            string message = "Session " + session.Id + " started";
            Enqueue(() => Raise(new TransactionEvent { Type = "SESSION_STARTED", Status = Success, Message = message }));
            return true;
        }
    }

    /// <summary>Answered by the TransactionEvent "SESSION_ENDED". Refused while a payment runs.</summary>
    public bool EndSession()
    {
        lock (sync)
        {
            if (session == null || session.Payment != null && !session.PaymentDone)
            {
                return false;
            }

            string message = "Session " + session.Id + " ended";
            session = null;
            Enqueue(() => Raise(new TransactionEvent { Type = "SESSION_ENDED", Status = Success, Message = message }));
            return true;
        }
    }

    internal BasketResult AddMerchandise(List<Merchandise> merchandise, AmountTotals totals)
    {
        lock (sync)
        {
            if (session == null || session.Payment != null || totals?.Total == null)
            {
                return new BasketResult(Failure);
            }

            session.Items += merchandise?.Count ?? 0;
            session.Totals = totals;
            string message = session.Items + " item(s), total " + Decimal.ToDecimal(totals.Total).ToString("0.00");
            Enqueue(() => Raise(new BasketEvent { Type = "BASKET_EVENT", Status = Success, Message = message }));
            return new BasketResult(Success);
        }
    }

    /// <summary>
    /// Cancels the session's payment (USER_CANCELLED), even one not started yet, or else the keypad
    /// prompt on screen.
    /// </summary>
    public Status Abort()
    {
        lock (sync)
        {
            if (session != null && !session.PaymentDone)
            {
                session.AbortRequested = true;
            }
            else if (promptShown)
            {
                promptCancelled = true;
            }
            else
            {
                return Refused("Nothing to abort");
            }

            Monitor.PulseAll(sync);
            return Accepted(session?.Id);
        }
    }

    internal Status ClosePeriod(string reference)
    {
        lock (sync)
        {
            if (!connected || userId == null || session?.Payment != null && !session.PaymentDone)
            {
                return Refused(userId == null ? "Not logged in" : "A payment is in progress");
            }

            Device closing = device;
            Enqueue(() =>
            {
                // The terminal prints the closed period's report, as at any end of day.
                string report = closing.ClosePeriod(reference);
                Printer.Print(report, ReceiptBuilder.MerchantCopy, "Reconciliation");
                Raise(new ReconciliationEvent { Type = "ReconciliationEvent", Status = Success, Message = report });
            });
            return Accepted();
        }
    }

    /// <summary>
    /// Drops the connection and the jobs not yet begun; the job under way stops waiting. TearDown
    /// then reports STATUS_TEARDOWN. Dispose reports a keypad prompt on screen as cancelled, then
    /// nothing more.
    /// </summary>
    internal void Stop(bool dispose)
    {
        CommerceListener2 prompted = null;
        lock (sync)
        {
            epoch++;
            jobs.Clear();
            Disconnect();
            if (dispose)
            {
                prompted = promptShown ? listener : null;
                listener = null;
                disposed = true;
            }

            if (worker != null)
            {
                Enqueue(() => Raise(new Status("STATUS_TEARDOWN", Success, "Terminal disconnected")));
            }
        }

        if (prompted != null && !prompted.IsDisposed)
        {
            prompted.HandleUserInputEvent(Received(Cancelled, "Cancelled: the terminal was closed"));
        }
    }

    private void Disconnect()
    {
        connected = false;
        userId = null;
        session = null;
        stopping = true;
        Monitor.PulseAll(sync);
    }

    private Status WhenConnected(Action job)
    {
        lock (sync)
        {
            if (!connected)
            {
                return Refused("Not connected");
            }

            Enqueue(job);
            return Accepted();
        }
    }

    /// <summary>
    /// The terminal's thread: runs the jobs in turn and ends once stopped with none left. It is
    /// never joined, as its listener may be waiting for a lock that the caller of Dispose holds.
    /// </summary>
    private void Run()
    {
        while (true)
        {
            Action job;
            lock (sync)
            {
                while (jobs.Count == 0 && !stopping)
                {
                    Monitor.Wait(sync);
                }

                if (jobs.Count == 0)
                {
                    worker = null;
                    return;
                }

                job = jobs.Dequeue();
            }

            try
            {
                job();
            }
            catch (Exception ex)
            {
                Trace.TraceError(name + ": " + ex);
            }
        }
    }

    private void Enqueue(Action job)
    {
        if (!disposed)
        {
            jobs.Enqueue(job);
            Monitor.PulseAll(sync);
        }
    }

    /// <summary>Waits until the condition, checked under sync, holds; false when time is up.</summary>
    private bool WaitFor(Func<bool> condition, int milliseconds)
    {
        DateTime end = DateTime.UtcNow.AddMilliseconds(milliseconds);
        lock (sync)
        {
            while (!condition())
            {
                int left = (int)(end - DateTime.UtcNow).TotalMilliseconds;
                if (left <= 0)
                {
                    return false;
                }

                Monitor.Wait(sync, left);
            }

            return true;
        }
    }

    private T Locked<T>(Func<T> read)
    {
        lock (sync)
        {
            return read();
        }
    }

    private void Raise(Status status) => Deliver(target => target.HandleStatus(status));

    private void Raise(SdkEvent sdkEvent)
    {
        switch (sdkEvent)
        {
            case TransactionEvent e:
                Deliver(target => target.HandleTransactionEvent(e));
                break;
            case BasketEvent e:
                Deliver(target => target.HandleBasketEvent(e));
                break;
            case NotificationEvent e:
                Deliver(target => target.HandleNotificationEvent(e));
                break;
            case UserInputEvent e:
                Deliver(target => target.HandleUserInputEvent(e));
                break;
            case PaymentCompletedEvent e:
                Deliver(target => target.HandlePaymentCompletedEvent(e));
                break;
            case CommerceEvent e:
                Deliver(target => target.HandleCommerceEvent(e));
                break;
            case ReconciliationEvent e:
                Deliver(target => target.HandleReconciliationEvent(e));
                break;
        }
    }

    private void Deliver(Action<CommerceListener2> handle)
    {
        CommerceListener2 target = Locked(() => listener);
        if (target == null || target.IsDisposed)
        {
            return;
        }

        try
        {
            handle(target);
        }
        catch (Exception ex)
        {
            Trace.TraceError(name + ": the listener failed: " + ex);
        }
    }

    private static Status Accepted(string sessionId = "") => new Status("REQUEST_ACCEPTED", Success, string.Empty, sessionId);

    private static Status Refused(string message) => new Status("REQUEST_REFUSED", Failure, message);

    private sealed class Session
    {
        public Session(string id, Transaction transaction)
        {
            Id = id;
            Transaction = transaction;
        }

        public string Id { get; }

        public Transaction Transaction { get; }

        public AmountTotals Totals { get; set; }

        public int Items { get; set; }

        /// <summary>The payment asked for in this session; a session takes one.</summary>
        public Payment Payment { get; set; }

        public bool PaymentDone { get; set; }

        public bool AbortRequested { get; set; }
    }
}
