// A stand-in for the PAX card terminal's POSLink library (the terminal device and its services),
// simulated in process for EFTConnectV3. It is not the real library: it is written from the
// program's calls only (src/cPAXTransaction.cs) and declares only the members the program uses.
using System;

namespace POSLink;

public enum ProcessTransResultCode
{
    PTRANSRESULT_OK = 0,
    PTRANSRESULT_ERROR = 1
}

/// <summary>Whether ProcessTrans reached the terminal; the terminal's own answer is in the response.</summary>
public class ProcessTransResult
{
    public ProcessTransResultCode Code { get; internal set; }
    public string Msg { get; internal set; } = "";
}

/// <summary>CommType "TCP" needs DestIP and DestPort; "UART" needs SerialPort and BaudRate.</summary>
public class CommSetting
{
    public string CommType { get; set; } = "";
    public string DestIP { get; set; } = "";
    public string DestPort { get; set; } = "";
    public string SerialPort { get; set; } = "";
    public string BaudRate { get; set; } = "";
    public string TimeOut { get; set; } = "";
}

public class TransactionBehavior
{
    /// <summary>"1": the terminal reports its progress through PosLink.GetReportedStatus.</summary>
    public string StatusReportFlag { get; set; } = "";
}

/// <summary>Tender of a payment; the numbers are also the EDC types a ReportRequest filters on (0 = all).</summary>
public enum TenderTypes
{
    UNKNOWN = 0,
    CREDIT = 1
}

public enum TransTypes
{
    UNKNOWN = 0,
    SALE = 1,
    RETURN = 2
}

public class PaymentRequest
{
    public TenderTypes TenderType { get; set; }
    public TransTypes TransType { get; set; }
    public string Amount { get; set; } = "";
    public string ECRRefNum { get; set; } = "";
    public string ExtData { get; set; } = "";
    public TransactionBehavior TransactionBehavior { get; set; } = new TransactionBehavior();

    public TenderTypes ParseTenderType(string name) => Parse(name, TenderTypes.UNKNOWN);
    public TransTypes ParseTransType(string name) => Parse(name, TransTypes.UNKNOWN);

    private static T Parse<T>(string name, T unknown) where T : struct
    {
        return Enum.TryParse((name ?? "").Trim(), true, out T value) && Enum.IsDefined(typeof(T), value) ? value : unknown;
    }
}

public class CardInfo
{
    public string CardBin { get; internal set; } = "";
}

public class PaymentResponse
{
    public string ResultCode { get; internal set; } = "";
    public string ResultTxt { get; internal set; } = "";
    public string AuthCode { get; internal set; } = "";
    public string ApprovedAmount { get; internal set; } = "";
    public string CardType { get; internal set; } = "";
    public CardInfo CardInfo { get; internal set; } = new CardInfo();
    public string BogusAccountNum { get; internal set; } = "";
    public string ExtData { get; internal set; } = "";
}

public class ReportRequest
{
    /// <summary>1 totals, 2 one approved record (RecordNum, from 0), 3 the failed transactions.</summary>
    public int TransType { get; set; }
    /// <summary>0 all tenders, otherwise a TenderTypes number.</summary>
    public int EDCType { get; set; }
    public string RecordNum { get; set; } = "";
}

public class ReportResponse
{
    public string ResultCode { get; internal set; } = "";
    public string ResultTxt { get; internal set; } = "";
    public string TransTotal { get; internal set; } = "";
    public string TotalRecord { get; internal set; } = "";
    public string ExtData { get; internal set; } = "";
    public string Timestamp { get; internal set; } = "";
    public string RefNum { get; internal set; } = "";
    public string PaymentType { get; internal set; } = "";
    public string EDCType { get; internal set; } = "";
    public string ECRRefNum { get; internal set; } = "";
    public string ApprovedAmount { get; internal set; } = "";
    public string AuthCode { get; internal set; } = "";
    public string CardType { get; internal set; } = "";
    public string HostCode { get; internal set; } = "";
}
