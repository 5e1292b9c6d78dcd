// A stand-in for the PAX card terminal's POSLink library (the terminal device and its services),
// simulated in process for EFTConnectV3: no network, no serial port. It is not the real library.
// This file is the link to one terminal: its settings, the requests it runs, and its progress.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;

namespace POSLink;

public class PosLink : IDisposable
{
    // The simulated customer's cards, used in turn: card type, number, name on card, expiry (MMYY).
    private static readonly string[][] s_cards =
    {
        new[] { "VISA", "4111111111111111", "CARDHOLDER/VISA", "1229" },
        new[] { "MASTERCARD", "5454545454545454", "CARDHOLDER/MASTERCARD", "0630" },
        new[] { "AMEX", "371449635398431", "CARDHOLDER/AMEX", "0331" }
    };
    private static readonly Random s_random = new Random();

    private const int StepMs = 700;
    private const int NoStatus = -1, CardInput = 0, PinEntry = 1, OnlineProcessing = 3;

    private readonly object m_gate = new object();
    private PaymentRequest m_paymentRequest;
    private ReportRequest m_reportRequest;
    private bool m_reportNext;
    private bool m_cancel;
    private volatile int m_status = NoStatus;
    private volatile bool m_disposed;

    public CommSetting CommSetting { get; set; }

    public PaymentRequest PaymentRequest
    {
        get => m_paymentRequest;
        set { m_paymentRequest = value; m_reportNext = false; }
    }

    public ReportRequest ReportRequest
    {
        get => m_reportRequest;
        set { m_reportRequest = value; m_reportNext = true; }
    }

    public PaymentResponse PaymentResponse { get; private set; } = new PaymentResponse();
    public ReportResponse ReportResponse { get; private set; } = new ReportResponse();

    /// <summary>During a payment that asks for status reports: 0 card input, 1 PIN, 3 online; else -1.</summary>
    public int GetReportedStatus() => m_status;

    /// <summary>From any thread: the running ProcessTrans (or else the next one on this object) ends cancelled.</summary>
    public void CancelTrans()
    {
        lock (m_gate)
        {
            m_cancel = true;
            Monitor.PulseAll(m_gate);
        }
    }

    public void Dispose()
    {
        m_disposed = true;
        m_status = NoStatus;
    }

    /// <summary>Runs the request set last and blocks; OK means the terminal answered, in PaymentResponse or ReportResponse.</summary>
    public ProcessTransResult ProcessTrans()
    {
        if (m_disposed) return Failed("The PosLink object has been disposed.");

        string address = Address(CommSetting, out string error);
        if (address == null) return Failed(error);

        Batch batch = Batch.For(address);

        if (m_reportNext && m_reportRequest != null)
        {
            ReportResponse = TakeCancel()
                ? new ReportResponse { ResultCode = Codes.Cancelled, ResultTxt = "REPORT CANCELLED" }
                : batch.Answer(m_reportRequest);
        }
        else if (!m_reportNext && m_paymentRequest != null)
        {
            PaymentResponse = Pay(batch, m_paymentRequest);
        }
        else
        {
            return Failed("No PaymentRequest or ReportRequest has been set.");
        }

        return new ProcessTransResult { Code = ProcessTransResultCode.PTRANSRESULT_OK, Msg = "OK" };
    }

    private static ProcessTransResult Failed(string message)
    {
        return new ProcessTransResult { Code = ProcessTransResultCode.PTRANSRESULT_ERROR, Msg = message };
    }

    /// <summary>The terminal's address (the key of its batch), or null with the reason.</summary>
    private static string Address(CommSetting setting, out string error)
    {
        error = null;

        if (setting == null)
        {
            error = "No CommSetting: set a TCP (DestIP, DestPort) or UART (SerialPort, BaudRate) setting.";
            return null;
        }

        switch ((setting.CommType ?? "").Trim().ToUpperInvariant())
        {
            case "TCP":
                if (string.IsNullOrWhiteSpace(setting.DestIP) || !int.TryParse(setting.DestPort, out int port) || port < 1 || port > 65535)
                {
                    error = "TCP setting needs DestIP and a DestPort from 1 to 65535.";
                    return null;
                }
                return "TCP:" + setting.DestIP.Trim() + ":" + port;

            case "UART":
                if (string.IsNullOrWhiteSpace(setting.SerialPort) || !int.TryParse(setting.BaudRate, out int baud) || baud < 1)
                {
                    error = "UART setting needs SerialPort and a BaudRate above 0.";
                    return null;
                }
                return "UART:" + setting.SerialPort.Trim();

            default:
                error = "CommType must be TCP or UART, not '" + setting.CommType + "'.";
                return null;
        }
    }

    /// <summary>
    /// One payment as the terminal runs it. Request ExtData read: CPMode (2 = card not present,
    /// so no PIN), TipRequest 1 (on a sale the customer adds a 10% tip), ReportStatus 1 (as
    /// StatusReportFlag). The approved amount includes the tip.
    /// </summary>
    private PaymentResponse Pay(Batch batch, PaymentRequest request)
    {
        string ext = request.ExtData ?? "";
        TxnRecord record = new TxnRecord
        {
            RefNum = batch.NextRefNum(),
            Type = request.TransType,
            Tender = request.TenderType,
            EcrRef = request.ECRRefNum ?? "",
            Amount = (request.Amount ?? "").Trim()
        };

        if (request.TenderType != TenderTypes.CREDIT)
            return Finish(batch, record, Codes.BadRequest, "TENDER TYPE NOT SUPPORTED");
        if (request.TransType == TransTypes.UNKNOWN)
            return Finish(batch, record, Codes.BadRequest, "TRANS TYPE NOT SUPPORTED");
        if (!int.TryParse(record.Amount, NumberStyles.None, CultureInfo.InvariantCulture, out int amount) || amount <= 0)
            return Finish(batch, record, Codes.BadRequest, "INVALID AMOUNT");

        bool sale = request.TransType == TransTypes.SALE;
        bool present = Tags.Read(ext, "CPMode") != "2";
        bool reportStatus = request.TransactionBehavior?.StatusReportFlag == "1" || Tags.Read(ext, "ReportStatus") == "1";
        int tip = sale && Tags.Read(ext, "TipRequest") == "1" ? (amount + 5) / 10 : 0;

        List<int> steps = new List<int> { CardInput };
        if (sale && present) steps.Add(PinEntry);
        steps.Add(OnlineProcessing);

        try
        {
            foreach (int step in steps)
            {
                if (reportStatus) m_status = step;
                if (TakeCancel(StepMs)) return Finish(batch, record, Codes.Cancelled, "TRANSACTION CANCELLED");
            }
        }
        finally
        {
            m_status = NoStatus;
        }

        string[] card = s_cards[(record.RefNum - 1) % s_cards.Length];
        string pan = card[1];
        string extOut = (tip > 0 ? Tags.Make("TipAmount", tip.ToString()) : "") +
                        Tags.Make("PLNameOnCard", card[2]) + Tags.Make("ExpDate", card[3]);

        lock (s_random)
        {
            record.AuthCode = s_random.Next(0, 1000000).ToString("D6");
            record.HostCode = s_random.Next(100000000, 1000000000).ToString();
        }
        record.Amount = (amount + tip).ToString();
        record.CardType = card[0];
        record.MaskedPan = pan.Substring(0, 6) + new string('*', pan.Length - 10) + pan.Substring(pan.Length - 4);
        record.ExtData = extOut;

        PaymentResponse response = Finish(batch, record, Codes.Ok, "APPROVED");
        response.AuthCode = record.AuthCode;
        response.ApprovedAmount = record.Amount;
        response.CardType = record.CardType;
        response.CardInfo = new CardInfo { CardBin = pan.Substring(0, 6) };
        response.BogusAccountNum = pan.Substring(pan.Length - 4);
        response.ExtData = extOut;
        return response;
    }

    private static PaymentResponse Finish(Batch batch, TxnRecord record, string code, string text)
    {
        record.ResultCode = code;
        record.ResultTxt = text;
        record.Time = DateTime.Now;
        batch.Add(record);
        return new PaymentResponse { ResultCode = code, ResultTxt = text };
    }

    /// <summary>Waits up to the given time for a cancel; true (the cancel then used up) if there is one.</summary>
    private bool TakeCancel(int waitMs = 0)
    {
        lock (m_gate)
        {
            if (!m_cancel && waitMs > 0) Monitor.Wait(m_gate, waitMs);
            bool cancelled = m_cancel;
            m_cancel = false;
            return cancelled;
        }
    }
}
