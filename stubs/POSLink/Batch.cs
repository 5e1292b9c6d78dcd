// A stand-in for the PAX card terminal's POSLink library (the terminal device and its services),
// simulated in process for EFTConnectV3. It is not the real library. This file is the terminal's
// batch: the transactions it has run, kept in memory, and the reports it answers from them.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace POSLink;

internal static class Codes
{
    public const string Ok = "000000";
    public const string BadRequest = "100001";
    public const string Cancelled = "100002";
    public const string NotFound = "100003";
}

/// <summary>One transaction the terminal ran, approved or failed.</summary>
internal sealed class TxnRecord
{
    public int RefNum;
    public DateTime Time = DateTime.Now;
    public TransTypes Type;
    public TenderTypes Tender;
    public string EcrRef = "", Amount = "", ResultCode = "", ResultTxt = "";
    public string AuthCode = "", HostCode = "", CardType = "", MaskedPan = "", ExtData = "";
}

/// <summary>
/// The batch of one terminal, found by its address, so separate PosLink objects for the same
/// terminal share it. It lives as long as the process.
/// </summary>
internal sealed class Batch
{
    private static readonly Dictionary<string, Batch> s_terminals = new Dictionary<string, Batch>(StringComparer.OrdinalIgnoreCase);

    private readonly List<TxnRecord> m_approved = new List<TxnRecord>();
    private readonly List<TxnRecord> m_failed = new List<TxnRecord>();
    private int m_lastRefNum;

    public static Batch For(string address)
    {
        lock (s_terminals)
        {
            if (!s_terminals.TryGetValue(address, out Batch batch))
            {
                batch = new Batch();
                s_terminals.Add(address, batch);
            }
            return batch;
        }
    }

    public int NextRefNum()
    {
        lock (this) return ++m_lastRefNum;
    }

    public void Add(TxnRecord record)
    {
        lock (this) (record.ResultCode == Codes.Ok ? m_approved : m_failed).Add(record);
    }

    public ReportResponse Answer(ReportRequest request)
    {
        List<TxnRecord> approved, failed;
        lock (this)
        {
            approved = m_approved.FindAll(t => request.EDCType == 0 || (int)t.Tender == request.EDCType);
            failed = m_failed.FindAll(t => request.EDCType == 0 || (int)t.Tender == request.EDCType);
        }

        ReportResponse response = new ReportResponse { ResultCode = Codes.Ok, ResultTxt = "OK" };

        switch (request.TransType)
        {
            case 1:
                response.TotalRecord = approved.Count.ToString();
                response.TransTotal = Totals(approved);
                break;

            case 2:
                if (!int.TryParse(request.RecordNum, NumberStyles.None, CultureInfo.InvariantCulture, out int index))
                {
                    response.ResultCode = Codes.BadRequest;
                    response.ResultTxt = "INVALID RECORD NUMBER";
                }
                else if (index >= approved.Count)
                {
                    response.ResultCode = Codes.NotFound;
                    response.ResultTxt = "NOT FOUND";
                    response.TotalRecord = approved.Count.ToString();
                }
                else
                {
                    TxnRecord t = approved[index];
                    response.TotalRecord = approved.Count.ToString();
                    response.Timestamp = t.Time.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture);
                    response.RefNum = t.RefNum.ToString();
                    response.PaymentType = t.Type.ToString();
                    response.EDCType = t.Tender.ToString();
                    response.ECRRefNum = t.EcrRef;
                    response.ApprovedAmount = t.Amount;
                    response.AuthCode = t.AuthCode;
                    response.CardType = t.CardType;
                    response.HostCode = t.HostCode;
                    response.ExtData = t.ExtData + Tags.Make("MaskedPAN", t.MaskedPan);
                }
                break;

            case 3:
                response.TotalRecord = failed.Count.ToString();
                response.TransTotal = string.Join("|", failed.Select(t =>
                    Tags.Make("RefNum", t.RefNum.ToString()) + Tags.Make("PaymentType", t.Type.ToString()) +
                    Tags.Make("ECRRefNum", t.EcrRef) + Tags.Make("Amount", t.Amount) +
                    Tags.Make("ResultCode", t.ResultCode) + Tags.Make("ResultTxt", t.ResultTxt) +
                    Tags.Make("Timestamp", t.Time.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture))));
                break;

            default:
                response.ResultCode = Codes.BadRequest;
                response.ResultTxt = "REPORT TYPE NOT SUPPORTED";
                break;
        }

        return response;
    }

    /// <summary>Counts and approved amounts (minor units, tips included) by type.</summary>
    private static string Totals(List<TxnRecord> records)
    {
        List<TxnRecord> sales = records.FindAll(t => t.Type == TransTypes.SALE);
        List<TxnRecord> returns = records.FindAll(t => t.Type == TransTypes.RETURN);
        long saleAmount = sales.Sum(t => long.Parse(t.Amount, CultureInfo.InvariantCulture));
        long returnAmount = returns.Sum(t => long.Parse(t.Amount, CultureInfo.InvariantCulture));

        return Tags.Make("SaleCount", sales.Count.ToString()) + Tags.Make("SaleAmount", saleAmount.ToString()) +
               Tags.Make("ReturnCount", returns.Count.ToString()) + Tags.Make("ReturnAmount", returnAmount.ToString()) +
               Tags.Make("NetAmount", (saleAmount - returnAmount).ToString());
    }
}

/// <summary>The terminal's ExtData form: flat tags, &lt;Name&gt;value&lt;/Name&gt;, one after another.</summary>
internal static class Tags
{
    /// <summary>'&lt;' and '&gt;' are dropped from the value so the tags stay readable.</summary>
    public static string Make(string name, string value)
    {
        return "<" + name + ">" + (value ?? "").Replace("<", "").Replace(">", "") + "</" + name + ">";
    }

    /// <summary>The text of the first &lt;name&gt; tag (any case), or "" when there is none.</summary>
    public static string Read(string tags, string name)
    {
        tags ??= "";
        int start = tags.IndexOf("<" + name + ">", StringComparison.OrdinalIgnoreCase);
        if (start < 0) return "";
        start += name.Length + 2;
        int end = tags.IndexOf("</" + name + ">", start, StringComparison.OrdinalIgnoreCase);
        return end < 0 ? "" : tags.Substring(start, end - start).Trim();
    }
}
