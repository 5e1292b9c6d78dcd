// Stand-in for the SagePay (Integral) client library and the payment service and PIN pad behind
// it, not the real library: written from the callers (src/cSagePay*.cs), in process, no network.
//
// The simulated Guardian service and its PIN pad: runs a transaction's dialogue, keeps this
// process's transactions and card tokens in memory, prints receipts and reports.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using TT = Integral.Library.GuardianClient.TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE;
using RC = Integral.Library.GuardianClient.TransactionInfo.TRANSINFO_RESPONSECODE;
using CC = Integral.Library.GuardianClient.TransactionInfo.TRANSINFO_CARDCLASS;
using DE = Integral.Library.GuardianClient.TransactionInfo.TRANSINFO_DATAENTRY;
using IT = Integral.Library.GuardianClient.ClientInstruction.InstructionType;
using RT = Integral.Library.GuardianClient.ReceiptProvider.RECEIPTTYPE;
using RPT = Integral.Library.GuardianClient.ReportHook.REPORTHOOK_REPORTTYPE;

namespace Integral.Library.GuardianClient;

internal static class GuardianService
{
    internal const string Currency = "GBP";
    private const int ReceiptWaitMs = 3000; // how long the service's own screens wait at most for the receipts to be read

    internal enum Entry { Present, Keyed, Token }
    private const TT Sale = TT.TRANSACTIONHOOK_TRANSACTIONTYPE_PURCHASE, Refund = TT.TRANSACTIONHOOK_TRANSACTIONTYPE_REFUND, PreAuth = TT.TRANSACTIONHOOK_TRANSACTIONTYPE_PREAUTH;

    private sealed class Stored
    {
        internal int RefNo, Amount, Period;
        internal TT Type;
        internal bool Ok, MailOrder, Signature, Uploaded;
        internal string Pan, AuthCode, Customer, Merchant;
    }

    private static readonly object Sync = new object();
    private static readonly List<Stored> s_done = new List<Stored>();
    private static readonly Dictionary<string, string> s_tokenByPan = new Dictionary<string, string>();
    private static readonly Dictionary<string, string> s_panByToken = new Dictionary<string, string>();
    private static readonly Random s_random = new Random();
    private static int s_nextRef = 1, s_period = 1;

    private static string S(string s) => (s ?? "").Trim();
    private static string Opt(string prefix, string value) => S(value).Length > 0 ? prefix + S(value) : null;
    private static string Stamp() => DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture);
    private static string Money(int amount) => CardData.Money(amount, Currency);

    private static string KindText(TT type) => type == Sale ? "SALE" : type == Refund ? "REFUND" : type == PreAuth ? "PRE-AUTH" : null;

    private static ClientInstruction Send(ClientInstructionCallback cb, IT type, string m1, string m2 = "", string m3 = "", int min = 0, int max = 0)
    {
        var ci = new ClientInstruction { Instruction = type, Message1 = m1, Message2 = m2, Message3 = m3, MinValueLength = min, MaxValueLength = max };
        cb?.Invoke(ref ci);
        return ci ?? new ClientInstruction();
    }

    private static void Status(ClientInstructionCallback cb, string m1, string m2 = "", string m3 = "") => Send(cb, IT.INSTRUCTIONTYPE_STATUSMESSAGE, m1, m2, m3);

    /// <summary>One transaction. cb null: the service's own screens, nothing is asked of the caller.</summary>
    internal static bool Process(TT type, int amount, Entry entry, bool mailOrder, string token, string expiry, string reference,
        TillInformation till, ref TransactionInfo info, ClientInstructionCallback cb)
    {
        info = new TransactionInfo { CurrencyCode = Currency };
        till = till ?? new TillInformation();
        string kind = KindText(type), money = Money(amount);
        // Refused before anything is sent (the result stays NOTSENT).
        if (kind == null) throw new NotSupportedException("Transaction type " + (int)type + " is not supported");
        if (amount <= 0) throw new ArgumentException("Invalid amount " + amount);

        if (type == Refund && cb != null
            && !Send(cb, IT.INSTRUCTIONTYPE_QUESTION, "REFUND", money, "CONFIRM REFUND?").QuestionResponse)
            return Cancel(cb, info);

        string pan = null, holder = "", decline = null;
        DE dem;
        if (entry == Entry.Token)
        {
            dem = DE.TRANSINFO_DATAENTRY_TOKEN;
            Status(cb, "PROCESSING TOKEN", kind, money);
            lock (Sync) s_panByToken.TryGetValue(S(token), out pan);
            if (pan == null) decline = "TOKEN NOT RECOGNISED";
            else if (!CardData.ExpiryAcceptable(expiry, DateTime.Now)) decline = "CARD EXPIRED";
        }
        else if (entry == Entry.Keyed)
        {
            dem = DE.TRANSINFO_DATAENTRY_KEYED;
            if (cb == null) pan = CardData.PinPadCardPan; // keyed on the service's own screen
            else
            {
                string keyed = S(Send(cb, IT.INSTRUCTIONTYPE_OPERATORINPUT, "ENTER CARD NUMBER", kind, money, 12, 19).EnterdValue).Replace(" ", "").Replace("-", "");
                if (keyed.Length == 0) return Cancel(cb, info);
                if (CardData.IsValidPan(keyed)) pan = keyed; else decline = "INVALID CARD NUMBER";
            }
        }
        else
        {
            dem = DE.TRANSINFO_DATAENTRY_ICC;
            Status(cb, "INSERT OR PRESENT CARD", kind, money);
            pan = CardData.PinPadCardPan;
            holder = CardData.PinPadCardHolder;
        }
        Status(cb, "PROCESSING", "PLEASE WAIT");

        bool ok = decline == null;
        info.ResponseCode = ok ? RC.TRANSINFO_RC_AUTHORISED : RC.TRANSINFO_RC_DECLINED;
        info.MerchantNo = CardData.Code8("MID" + S(till.MerchantName).ToUpperInvariant());
        string site = "000" + CardData.DigitsOnly(till.SiteNumber), no = "0000" + CardData.DigitsOnly(till.TillNumber);
        info.TerminalId = "2" + site.Substring(site.Length - 3) + no.Substring(no.Length - 4);
        info.DataEntryMethod = dem;
        info.CvvResult = TransactionInfo.TRANSINFO_CVVRESULT.TRANSINFO_CVVRESULT_NOTCHECKED;
        info.TransactionAmount = amount;
        info.CashbackAmount = 0;

        Stored t = null;
        if (pan != null)
        {
            t = new Stored { Type = type, Amount = amount, Pan = pan, Ok = ok, MailOrder = mailOrder, AuthCode = "" };
            t.Signature = ok && type == Refund && dem == DE.TRANSINFO_DATAENTRY_ICC;
            lock (Sync)
            {
                t.RefNo = s_nextRef++;
                t.Period = s_period;
                if (ok)
                {
                    t.AuthCode = s_random.Next(0, 1000000).ToString("D6", CultureInfo.InvariantCulture);
                    if (!s_tokenByPan.TryGetValue(pan, out string tk))
                    {
                        tk = "TK" + Guid.NewGuid().ToString("N").Substring(0, 18).ToUpperInvariant();
                        s_tokenByPan[pan] = tk;
                        s_panByToken[tk] = pan;
                    }
                    info.Token = tk;
                }
            }
            info.AuthorisationCode = t.AuthCode;
            info.CardHolderName = holder;
            info.PanFirst6Digits = CardData.First6(pan);
            info.PanLast4Digits = CardData.Last4(pan);
            info.PanLength = pan.Length;
            info.SchemeName = CardData.Scheme(pan);
            info.CardClass = CardData.IsDebit(pan) ? CC.TRANSINFO_CARDCLASS_DEBIT : CC.TRANSINFO_CARDCLASS_CREDIT;
            info.TransactionRefNo = t.RefNo;
            t.Merchant = ReceiptText(t, info, till, reference, decline, true);
            t.Customer = info.CustomerReceipt = ReceiptText(t, info, till, reference, decline, false);
            lock (Sync) s_done.Add(t);
        }

        if (ok) Status(cb, "AUTHORISED", "AUTH CODE " + t.AuthCode, money);
        else Status(cb, "DECLINED", decline);
        Status(cb, "DISCONNECTING FROM SERVER");

        if (t != null) Print(cb == null, (t.Merchant, t.Signature, RT.RECEIPTTYPE_MERCHANT), (t.Customer, false, RT.RECEIPTTYPE_CUSTOMER));
        return ok;
    }

    private static bool Cancel(ClientInstructionCallback cb, TransactionInfo info)
    {
        info.ResponseCode = RC.TRANSINFO_RC_CANCELLED;
        Status(cb, "TRANSACTION CANCELLED");
        return false;
    }

    /// <summary>Hands receipts to the current ReceiptProvider; when wait, until they are read (or time runs out).</summary>
    private static void Print(bool wait, params (string text, bool signature, RT type)[] receipts)
    {
        ReceiptProvider rp = ReceiptProvider.Current;
        if (rp == null) return;
        foreach (var r in receipts) rp.Add(r.text, r.signature, r.type);
        if (wait) rp.WaitUntilCollected(ReceiptWaitMs);
    }

    private static List<string> Header(TillInformation till) => new List<string>
    {
        S(till.MerchantName), Opt("", till.Address1), Opt("", till.Address2), Opt("", till.Address3), Opt("", till.Address4), Opt("TEL ", till.PhoneNumber), ""
    };

    private static string ReceiptText(Stored t, TransactionInfo info, TillInformation till, string reference, string decline, bool merchantCopy)
    {
        var l = Header(till);
        l.AddRange(new[]
        {
            "TID " + info.TerminalId + "  MID " + info.MerchantNo,
            "SITE " + S(till.SiteNumber) + "  TILL " + S(till.TillNumber) + "  OP " + S(till.OperatorId),
            Stamp(), "",
            info.SchemeName + (info.CardClass == CC.TRANSINFO_CARDCLASS_DEBIT ? " DEBIT" : " CREDIT"),
            CardData.Hidden(t.Pan),
            info.DataEntryMethod.ToString().Substring("TRANSINFO_DATAENTRY_".Length) + (t.MailOrder ? "  MAIL ORDER" : ""), "",
            KindText(t.Type), "AMOUNT " + Money(t.Amount), "",
            t.Ok ? "AUTHORISED" : "DECLINED", t.Ok ? "AUTH CODE " + t.AuthCode : decline
        });
        if (t.Signature && merchantCopy) l.AddRange(new[] { "", "PLEASE SIGN BELOW", "", "X____________________________" });
        else if (t.Ok && info.DataEntryMethod == DE.TRANSINFO_DATAENTRY_ICC && t.Type != Refund) l.Add("PIN VERIFIED");
        l.AddRange(new[] { "REF " + t.RefNo.ToString("D6", CultureInfo.InvariantCulture), Opt("YOUR REF ", reference), Opt("RECEIPT ", till.ReceiptNumber), "",
            merchantCopy ? "MERCHANT COPY" : "CUSTOMER COPY", merchantCopy ? null : "PLEASE RETAIN FOR YOUR RECORDS" });
        return CardData.Lines(l.ToArray());
    }

    private static bool Banked(Stored t) => t.Ok && t.Type != PreAuth;

    private static string Totals(string label, IEnumerable<Stored> xs) => label + " " + xs.Count() + " " + Money(xs.Sum(x => x.Amount));

    /// <summary>Builds the report from the transactions kept in memory and prints it.</summary>
    internal static bool Report(RPT type, TillInformation till, out string text)
    {
        var l = Header(till ?? new TillInformation());
        text = "";
        Stored last = null;
        lock (Sync)
        {
            var period = s_done.Where(x => x.Period == s_period).ToList();
            if (type == RPT.REPORTHOOK_REPORTTYPE_LASTRECEIPT)
            {
                if ((last = s_done.LastOrDefault()) == null) return false;
            }
            else if (type == RPT.REPORTHOOK_REPORTTYPE_XREPORT || type == RPT.REPORTHOOK_REPORTTYPE_ZREPORT)
            {
                var sales = period.Where(x => Banked(x) && x.Type == Sale).ToList();
                var refunds = period.Where(x => Banked(x) && x.Type == Refund).ToList();
                l.AddRange(new[]
                {
                    type == RPT.REPORTHOOK_REPORTTYPE_ZREPORT ? "Z REPORT" : "X REPORT", "PERIOD " + s_period + "  " + Stamp(), "",
                    Totals("SALES", sales), Totals("REFUNDS", refunds), "NET " + Money(sales.Sum(x => x.Amount) - refunds.Sum(x => x.Amount)),
                    Totals("PRE-AUTHS", period.Where(x => x.Ok && x.Type == PreAuth)),
                    "DECLINED " + period.Count(x => !x.Ok), "AWAITING UPLOAD " + s_done.Count(x => Banked(x) && !x.Uploaded)
                });
                if (type == RPT.REPORTHOOK_REPORTTYPE_ZREPORT) { l.Add(""); l.Add("PERIOD " + s_period + " CLOSED"); s_period++; }
            }
            else if (type == RPT.REPORTHOOK_REPORTTYPE_TRANSACTIONLIST)
            {
                l.AddRange(new[] { "TRANSACTION LIST", "PERIOD " + s_period + "  " + Stamp(), "" });
                foreach (var x in period)
                    l.Add(x.RefNo.ToString("D6", CultureInfo.InvariantCulture) + " " + KindText(x.Type) + " " + CardData.Hidden(x.Pan) + " "
                        + Money(x.Amount) + " " + (x.Ok ? "AUTH " + x.AuthCode : "DECLINED"));
                if (period.Count == 0) l.Add("NO TRANSACTIONS");
            }
            else return false;
        }
        if (last == null) Print(true, (text = CardData.Lines(l.ToArray()), false, RT.RECEIPTTYPE_REPORT));
        else Print(true, ("DUPLICATE\n" + last.Merchant, last.Signature, RT.RECEIPTTYPE_MERCHANT), (text = "DUPLICATE\n" + last.Customer, false, RT.RECEIPTTYPE_CUSTOMER));
        return true;
    }

    /// <summary>Carries out a task; true when done. An unknown task is refused with an exception.</summary>
    internal static bool RunTask(RunTaskHook.GUARDIAN_TASKTYPE task)
    {
        bool endOfDay = task == RunTaskHook.GUARDIAN_TASKTYPE.GUARDIAN_TASKTYPE_ENDOFDAY;
        if (!endOfDay && task != RunTaskHook.GUARDIAN_TASKTYPE.GUARDIAN_TASKTYPE_UPLOAD)
            throw new NotSupportedException("Unknown task type " + (int)task);
        lock (Sync)
        {
            foreach (var t in s_done.Where(x => Banked(x) && !x.Uploaded)) t.Uploaded = true;
            if (endOfDay) s_period++;
        }
        return true;
    }
}
