/*
 * Two plain data holders with public, directly settable fields: one carries the outcome of a
 * direct card transaction with its card, amount and receipt details, and the other carries the
 * success flag, message and text of a report.
 */
namespace EFTConnectV3;

public class ProcessDirectTransactionResult
{
    public enum TransactionOutcome
    {
        Authorised,
        Declined
    }
    /// <summary>
    /// Starts as Declined, so a result whose fields are never set reads as a declined transaction
    /// rather than an authorised one.
    /// </summary>
    public TransactionOutcome m_transactionOutcome = TransactionOutcome.Declined;
    public string m_authCode = "";
    public string m_szMessage1 = string.Empty;
    public string m_szMessage2 = string.Empty;
    public string m_szMessage3 = string.Empty;
    public string m_szMessage4 = string.Empty;
    public string m_szCardClass = string.Empty;
    public string m_szCustomerReceipt = string.Empty;
    public string m_szCardHolderName = string.Empty;
    public string m_szExpDate = string.Empty;
    public string m_szCurrencyCode = string.Empty;
    public string m_szSchemeName = string.Empty;
    public string m_szTerminalID = string.Empty;
    public string m_szCvvResult = string.Empty;
    public string m_szMerchantNo = string.Empty;
    public string m_szDataEntryMethod = string.Empty;
    public string m_szPanFirst6Digits = string.Empty;
    public string m_szPanLast4Digits = string.Empty;
    public string m_szToken = string.Empty;
    /// <summary>
    /// This is the only numeric field without an initialiser, but as an int field it still starts
    /// at 0.
    /// </summary>
    public int m_transactionReference;
    public bool m_bReturn        = false;
    public int m_iCashBackAmount = 0;
    public int m_iGratuityAmount = 0;
    public int m_iSaleAmount     = 0;
    public int m_iTransactionAmount = 0;
    public int m_iPanLength         = 0;
    public int m_iResponseCode      = 0;
    public int m_iTransactionRefNo  = 0;
}

public class ProcessReportResult
{
    /// <summary>
    /// False by default, so a report counts as unsuccessful until something sets it.
    /// </summary>
    public bool m_bReturn       = false;
    public string m_szMessage   = string.Empty;
    public string m_szReport    = string.Empty;
}
