// Stand-in for the SagePay (Integral) client library and the payment service and PIN pad behind
// it, not the real library: written from the callers (src/cSagePay*.cs), in process, no network.
//
// GuardianClient data types: till details, transaction outcome, PIN pad instructions.
// Numeric values follow the program's own codes in src/cTransactionBase.cs where one exists
// (eInstructionType, eSagePayGetValueType), since they reach the till as numbers.
namespace Integral.Library.GuardianClient;

/// <summary>The PIN pad hands each instruction to this; the handler may answer in the instruction.</summary>
public delegate void ClientInstructionCallback(ref ClientInstruction clientInstruction);

/// <summary>Till details printed on receipts and reports.</summary>
public class TillInformation
{
    public string MerchantName = "", Address1 = "", Address2 = "", Address3 = "", Address4 = "";
    public string OperatorId = "", PhoneNumber = "", ReceiptNumber = "", SiteNumber = "", TillNumber = "";
}

/// <summary>What a transaction came to. Amounts are in minor units (pence).</summary>
public class TransactionInfo
{
    /// <summary>NOTSENT is 0, so a result that was never filled in reads as not sent.</summary>
    public enum TRANSINFO_RESPONSECODE { TRANSINFO_RC_NOTSENT = 0, TRANSINFO_RC_AUTHORISED = 1, TRANSINFO_RC_DECLINED = 2, TRANSINFO_RC_REFERRED = 3, TRANSINFO_RC_CANCELLED = 4 }

    public enum TRANSINFO_CARDCLASS { TRANSINFO_CARDCLASS_UNKNOWN = 0, TRANSINFO_CARDCLASS_CREDIT = 1, TRANSINFO_CARDCLASS_DEBIT = 2 }

    /// <summary>The stand-in takes no CVV, so the result is always "not checked".</summary>
    public enum TRANSINFO_CVVRESULT { TRANSINFO_CVVRESULT_NOTCHECKED = 0 }

    public enum TRANSINFO_DATAENTRY { TRANSINFO_DATAENTRY_UNKNOWN = 0, TRANSINFO_DATAENTRY_ICC = 1, TRANSINFO_DATAENTRY_KEYED = 2, TRANSINFO_DATAENTRY_TOKEN = 3 }

    public TRANSINFO_RESPONSECODE ResponseCode = TRANSINFO_RESPONSECODE.TRANSINFO_RC_NOTSENT;
    public string AuthorisationCode = "", CardHolderName = "", CurrencyCode = "", MerchantNo = "", PanFirst6Digits = "", PanLast4Digits = "";
    public string SchemeName = "", TerminalId = "", Token = "", CustomerReceipt = "";
    public TRANSINFO_CARDCLASS CardClass;
    public TRANSINFO_CVVRESULT CvvResult;
    public TRANSINFO_DATAENTRY DataEntryMethod;
    public int PanLength, TransactionAmount, CashbackAmount, TransactionRefNo;
}

/// <summary>One step of the PIN pad's dialogue: a message to show, a yes/no question or a value to key in.</summary>
public class ClientInstruction
{
    public enum InstructionType { INSTRUCTIONTYPE_STATUSMESSAGE = 0, INSTRUCTIONTYPE_QUESTION = 1, INSTRUCTIONTYPE_OPERATORINPUT = 2 }

    public enum InputValueType { VALUETYPE_NUMERIC = 0, VALUETYPE_ALPHANUMERIC = 1, VALUETYPE_CURRENCY = 2 }

    public InstructionType Instruction = InstructionType.INSTRUCTIONTYPE_STATUSMESSAGE;
    public string Message1 = "", Message2 = "", Message3 = "", Message4 = "";
    /// <summary>For OPERATORINPUT: what may be keyed in, and how many characters.</summary>
    public InputValueType ValueType = InputValueType.VALUETYPE_NUMERIC;
    public int MaxValueLength, MinValueLength;
    /// <summary>Text to print and whether it is the customer's. The stand-in prints through ReceiptProvider, so these stay empty.</summary>
    public string PrintData = "";
    public bool CustomerReceiptData;
    /// <summary>The answer to a QUESTION: no unless the handler says yes.</summary>
    public bool QuestionResponse;
    /// <summary>The value keyed in for an OPERATORINPUT (spelling as the callers use it).</summary>
    public string EnterdValue = "";
}
