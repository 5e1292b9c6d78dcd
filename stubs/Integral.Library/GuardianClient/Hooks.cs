// Stand-in for the SagePay (Integral) client library and the payment service and PIN pad behind
// it, not the real library: written from the callers (src/cSagePay*.cs), in process, no network.
//
// GuardianClient hooks, the entry points the program calls; the work is in GuardianService.cs.
namespace Integral.Library.GuardianClient;

public class TransactionHook
{
    /// <summary>Values follow the program's eSagePayTransType (src/cTransactionBase.cs). PREAUTH is not named
    /// by the callers: it is a type a till can send, which takes the service's own screens.</summary>
    public enum TRANSACTIONHOOK_TRANSACTIONTYPE
    {
        TRANSACTIONHOOK_TRANSACTIONTYPE_PURCHASE = 0, TRANSACTIONHOOK_TRANSACTIONTYPE_REFUND = 1, TRANSACTIONHOOK_TRANSACTIONTYPE_PREAUTH = 2
    }

    /// <summary>Prompts go to the callback. present false: customer not present, the operator keys the card number in.</summary>
    public bool Process(TRANSACTIONHOOK_TRANSACTIONTYPE transactionType, int amount, bool present, string reference,
        ref TillInformation tillInformation, ref TransactionInfo transactionInfo, ClientInstructionCallback callback)
        => GuardianService.Process(transactionType, amount, present ? GuardianService.Entry.Present : GuardianService.Entry.Keyed,
            !present, null, null, reference, tillInformation, ref transactionInfo, callback);

    /// <summary>The same on the service's own screens: nothing is asked of the caller.</summary>
    public bool Process(TRANSACTIONHOOK_TRANSACTIONTYPE transactionType, int amount, bool present, string reference,
        ref TillInformation tillInformation, ref TransactionInfo transactionInfo)
        => Process(transactionType, amount, present, reference, ref tillInformation, ref transactionInfo, null);
}

public class TokenTransactionHook
{
    public enum TOKENTRANSACTIONHOOK_TRANSACTIONMODE { TOKENTRANSACTIONHOOK_TRANSACTIONMODE_PRESENTED = 0, TOKENTRANSACTIONHOOK_TRANSACTIONMODE_MAILORDER = 1 }

    /// <summary>A transaction on a card token that an earlier transaction of this service issued.</summary>
    public bool Process(TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE transactionType, TOKENTRANSACTIONHOOK_TRANSACTIONMODE mode, int amount,
        string token, string expiry, string reference, ref TillInformation tillInformation, ref TransactionInfo transactionInfo,
        ClientInstructionCallback callback)
        => GuardianService.Process(transactionType, amount, GuardianService.Entry.Token,
            mode == TOKENTRANSACTIONHOOK_TRANSACTIONMODE.TOKENTRANSACTIONHOOK_TRANSACTIONMODE_MAILORDER,
            token, expiry, reference, tillInformation, ref transactionInfo, callback);
}

public class ReportHook
{
    /// <summary>Values follow the program's eEFTReportTypes (src/cTransactionBase.cs).</summary>
    public enum REPORTHOOK_REPORTTYPE
    {
        REPORTHOOK_REPORTTYPE_ZREPORT = 1, REPORTHOOK_REPORTTYPE_XREPORT = 2, REPORTHOOK_REPORTTYPE_TRANSACTIONLIST = 3, REPORTHOOK_REPORTTYPE_LASTRECEIPT = 10
    }

    /// <summary>The text of the last report this hook produced.</summary>
    public string Report { get; private set; } = string.Empty;

    public bool Process(ref TillInformation tillInformation, REPORTHOOK_REPORTTYPE reportType)
    {
        bool ok = GuardianService.Report(reportType, tillInformation, out string text);
        Report = text;
        return ok;
    }
}

public class RunTaskHook
{
    /// <summary>UPLOAD sends the authorised transactions not yet sent; ENDOFDAY does that and closes the period.</summary>
    public enum GUARDIAN_TASKTYPE { GUARDIAN_TASKTYPE_UPLOAD = 1, GUARDIAN_TASKTYPE_ENDOFDAY = 2 }

    public bool Run(GUARDIAN_TASKTYPE taskType) => GuardianService.RunTask(taskType);
}

/// <summary>The step-by-step interface. The program declares a user of it but never calls that user,
/// so it is only declared here: it does not start transactions.</summary>
public class NonGuiTransactionHook
{
    public enum NONGUITRANSACTION_DATAENTRY { NONGUITRANSATION_CONTACTLESS = 0 }
    public enum NONGUITRANSACTION_RETURNCODE
    {
        NONGUITRANSATION_PROCEED = 0, NONGUITRANSATION_CASHBACKREQUIRED = 1, NONGUITRANSATION_AUTHORISECANCEL = 2,
        NONGUITRANSATION_AUTHORISEREFERRED = 3, NONGUITRANSATION_TIMEDOUT = 4
    }
    public enum NONGUITRANSACTION_CONFIRMTYPE { NONGUITRANSATION_CONFIRM = 0, NONGUITRANSATION_CANCEL = 1 }

    public string StatusMessage { get; private set; } = string.Empty;
    public string TransactionReference { get; } = string.Empty;

    public bool StartTransaction(ref TillInformation tillInformation)
    {
        StatusMessage = "NOT AVAILABLE";
        return false;
    }

    public NONGUITRANSACTION_RETURNCODE CardEnquiry(TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE transactionType, int amount, NONGUITRANSACTION_DATAENTRY dataEntry)
        => NONGUITRANSACTION_RETURNCODE.NONGUITRANSATION_TIMEDOUT;

    public NONGUITRANSACTION_RETURNCODE AuthoriseTransaction(int cashbackAmount, ref TransactionInfo transactionInfo)
        => NONGUITRANSACTION_RETURNCODE.NONGUITRANSATION_TIMEDOUT;

    public bool ConfirmTransaction(NONGUITRANSACTION_CONFIRMTYPE confirmType, string transactionReference, string authCode, ref TransactionInfo transactionInfo)
        => false;

    public void EndTransaction() => StatusMessage = string.Empty;
}
