// Stand-in for the SagePay (Integral) client library and the payment service and PIN pad behind
// it, not the real library: written from the callers (src/cSagePay*.cs), in process, no network.
//
// PrClient, the direct gateway: a session starts once it has an address and port (nothing is
// opened), a login needs merchant id, client id and password, a transaction reads the PIN pad's card.
using System;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Xml;

namespace Integral.Library.PrClient;

public class PRClientParms
{
    public string strIPAddress1 = "";
    public int lPort1;

    /// <summary>Reads a plain XML file: the first elements named IPAddress1 and Port1. False when missing or unreadable.</summary>
    public bool SetSettingsFromConfigFile(string strFolder, string strFileName)
    {
        string folder = (strFolder ?? "").TrimEnd('\\', '/');
        string path = folder + "\\" + strFileName; // as the program names it
        if (!File.Exists(path)) path = Path.Combine(folder, strFileName ?? "");
        try
        {
            var doc = new XmlDocument { XmlResolver = null };
            doc.Load(path);
            XmlNode ip = doc.SelectSingleNode("//IPAddress1"), port = doc.SelectSingleNode("//Port1");
            if (ip != null) strIPAddress1 = ip.InnerText.Trim();
            if (port != null && int.TryParse(port.InnerText.Trim(), out int p)) lPort1 = p;
            return true;
        }
        catch (Exception) { return false; }
    }
}

public class PRClientSession
{
    internal bool Started, LoggedOn;
    internal string MerchantId = "", ClientId = "";

    /// <summary>0 when the address and port are set; 1 no settings, 2 no address, 3 port out of range.</summary>
    public int StartClient(ref PRClientParms parms, bool bContinuous, bool bPinpadKeypad, string strCulture)
    {
        Started = LoggedOn = false;
        if (parms == null) return 1;
        if (string.IsNullOrWhiteSpace(parms.strIPAddress1)) return 2;
        if (parms.lPort1 <= 0 || parms.lPort1 > 65535) return 3;
        Started = true;
        return 0;
    }

    public void StopClient() => Started = LoggedOn = false;
}

public class PRClientLogin
{
    public enum PRLOGIN_CLIENTTYPE { PRLOGIN_CLIENTTYPE_MERCHANT = 0 }
    public enum PRLOGIN_LOGINRESPONSE { PRLOGIN_LOGINRESPONSE_LOGGEDON = 0, PRLOGIN_LOGINRESPONSE_NOTCONNECTED = 1, PRLOGIN_LOGINRESPONSE_REFUSED = 2 }

    public PRClientSession Session { get; set; }

    public PRLOGIN_LOGINRESPONSE Login(string strMerchantId, string strClientId, string strPassword, PRLOGIN_CLIENTTYPE clientType)
    {
        if (Session == null || !Session.Started) return PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_NOTCONNECTED;
        Session.LoggedOn = !string.IsNullOrWhiteSpace(strMerchantId) && !string.IsNullOrWhiteSpace(strClientId) && !string.IsNullOrEmpty(strPassword);
        if (!Session.LoggedOn) return PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_REFUSED;
        Session.MerchantId = strMerchantId.Trim();
        Session.ClientId = strClientId.Trim();
        return PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_LOGGEDON;
    }

    public void Logout()
    {
        if (Session != null) Session.LoggedOn = false;
    }
}

/// <summary>A transaction's request and, after AuthTransaction, its outcome. Amounts: minor units as text.</summary>
public class PRClientTransInfo
{
    public enum PRTRANSINFO_DATAENTRY { PRTRANSINFO_DATAENTRY_EMV = 1 }
    public enum PRTRANSINFO_TRANSMODE { PRTRANSINFO_TRANSMODE_CUSTOMERPRESENT = 0, PRTRANSINFO_TRANSMODE_MAILORDER = 1 }
    public enum PRTRANSINFO_TRANSTYPES { PRTRANSINFO_TRANSTYPE_SALE = 0, PRTRANSINFO_TRANSTYPE_REFUND = 1 }
    public enum PRTRANSINFO_RESPONSECODE { PRTRANSINFO_RESPONSECODE_OK = 1 } // 0: no answer yet
    public enum PRTRANSINFO_CARDCLASS { PRTRANSINFO_CARDCLASS_CREDIT = 1, PRTRANSINFO_CARDCLASS_DEBIT = 2 }

    public string strISOCode = "", strSaleAmount = "";
    public PRTRANSINFO_DATAENTRY lDataEntry;
    public PRTRANSINFO_TRANSMODE lTransactionMode;
    public PRTRANSINFO_TRANSTYPES lTransactionType;

    public PRTRANSINFO_RESPONSECODE lResponseCode;
    public string strAuthCode = "", strGratuity = "", strCashAmount = "", strToken = "", strCardHolderName = "", strDccCurrCode = "";
    public string strReceiptData = "", strMerchantNo = "", strMessage = "", strTerminalID = "", strEmvApplicationLabel = "";
    public string strCVV = "";     // CVV result as a number: "0" not checked
    public string strPan = "";     // masked: first 6 and last 4 digits shown
    public string strPanHash = ""; // SHA-256 of the card number, hex
    public int lTransRefNo, iCCPANChars;
    public PRTRANSINFO_CARDCLASS lCardClass;
}

public class PRClientTransaction
{
    private static int s_lastRef;
    private static readonly Random s_random = new Random();

    public PRClientSession Session { get; set; }

    /// <summary>0 when the gateway answered (outcome in lResponseCode); 1 no request, 2 not started,
    /// 3 not logged on, 4 amount not a positive whole number, 5 no currency, 6 unknown type.</summary>
    public int AuthTransaction(ref PRClientTransInfo info)
    {
        if (info == null) return 1;
        if (Session == null || !Session.Started) return 2;
        if (!Session.LoggedOn) return 3;
        if (!int.TryParse((info.strSaleAmount ?? "").Trim(), NumberStyles.None, CultureInfo.InvariantCulture, out int amount) || amount <= 0) return 4;
        string iso = (info.strISOCode ?? "").Trim().ToUpperInvariant();
        if (iso.Length == 0) return 5;
        bool refund = info.lTransactionType == PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_REFUND;
        if (!refund && info.lTransactionType != PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_SALE) return 6;

        string pan = CardData.PinPadCardPan;
        bool debit = CardData.IsDebit(pan);
        int refNo = Interlocked.Increment(ref s_lastRef);
        lock (s_random) info.strAuthCode = s_random.Next(0, 1000000).ToString("D6", CultureInfo.InvariantCulture);
        info.strSaleAmount = amount.ToString(CultureInfo.InvariantCulture);
        info.strISOCode = info.strDccCurrCode = iso; // no currency conversion
        info.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RESPONSECODE_OK;
        info.strGratuity = info.strCashAmount = info.strCVV = "0";
        info.strToken = "PT" + CardData.Sha256Hex(Session.MerchantId + "|" + pan).Substring(0, 18).ToUpperInvariant();
        info.strCardHolderName = CardData.PinPadCardHolder;
        info.strMerchantNo = Session.MerchantId;
        info.strTerminalID = Session.ClientId;
        info.strMessage = "AUTHORISED";
        info.strPan = CardData.Masked(pan);
        info.strPanHash = CardData.Sha256Hex(pan);
        info.strEmvApplicationLabel = CardData.Scheme(pan) + (debit ? " DEBIT" : " CREDIT");
        info.lTransRefNo = refNo;
        info.iCCPANChars = pan.Length;
        info.lCardClass = debit ? PRClientTransInfo.PRTRANSINFO_CARDCLASS.PRTRANSINFO_CARDCLASS_DEBIT : PRClientTransInfo.PRTRANSINFO_CARDCLASS.PRTRANSINFO_CARDCLASS_CREDIT;
        info.strReceiptData = CardData.Lines(
            "MID " + Session.MerchantId + "  TID " + Session.ClientId, DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture), "",
            info.strEmvApplicationLabel, CardData.Hidden(pan),
            "EMV" + (info.lTransactionMode == PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TRANSMODE_MAILORDER ? "  MAIL ORDER" : ""), "",
            refund ? "REFUND" : "SALE", "AMOUNT " + CardData.Money(amount, iso), "",
            "AUTHORISED", "AUTH CODE " + info.strAuthCode, "REF " + refNo.ToString("D6", CultureInfo.InvariantCulture), "",
            "CUSTOMER COPY", "PLEASE RETAIN FOR YOUR RECORDS");
        return 0;
    }
}
