// Stand-in for the Verifone payment terminal SDK (a device and its services), not the real library.
// Only the members that the program names are declared, each with its own value.

namespace VerifoneSdk;

public enum AuthorizationResult
{
    AUTHORIZED,
    DECLINED,
    USER_CANCELLED,
    CANCELLED_EXTERNALLY,
    AUTHORIZED_EXTERNALLY,
    CASH_VERIFIED,
    VOIDED,
    VOID_DECLINED,
    REFUNDED,
    REFUND_DECLINED,
    IN_PROGRESS,
    MERCHANT_ACTION_REQUIRED,
    DEVICE_CANCELLED,
    HOST_RESPONSE_TIMEOUT,
    REVERSED,
    Approved
}

public enum TransactionType
{
    AUTHORIZATION,
    CARD_VERIFICATION,
    PRE_AUTH_COMPLETION,
    PRE_AUTH_INC,
    Sale
}

public enum InputType
{
    Value,
    Confirmation,
    Pin,
    Number
}

public enum ContentType
{
    Text,
    Html
}

public enum DisplayType
{
    Clear
}

/// <summary>Zero is left unnamed, so a payment whose type was never set is not cash.</summary>
public enum PaymentType
{
    Cash = 1
}

public enum OrderType
{
    Mail,
    Card
}

/// <summary>Zero is left unnamed, so an account type that was never set is a card present.</summary>
public enum AccountType
{
    CardNotPresent = 1
}

public enum ReceiptType
{
    CustomerCopy
}

public enum DeliveryMethod
{
    Print
}

public enum PresentationMethod
{
    OffShort,
    Contactless,
    Swipe,
    Keyed
}

public enum TransactionManagerState
{
    NoSession
}

public enum PsdkLogLevel
{
    Debug
}

public enum NotificationType
{
    TamperSwitchAlarm,
    CardWaved,
    ApplicationSelection,
    AccountSelection,
    PinEntry,
    TipRequest,
    SurchargeRequest,
    CurrencySelection,
    DeviceTampered,
    PaymentMethodSelection,
    SignatureCapture,
    CardEntry,
    ExpiryDateRequest,
    CcvRequest,
    TransactionOutcome,
    CardPresented,
    CardProcessing,
    CardRemoved,
    CardRemovedDone,
    TransactionInProgress,
    HostRequestInTransit,
    HostResponseReceived,
    PrintingCashierReceipt,
    PrintingCustomerReceipt,
    WaitForCustomerInput,
    ErrorContactExpiredRetry,
    ErrorContactFallbackRetry,
    ErrorContactlessBadReadRetry,
    ErrorCardBadSwipeRetry,
    ErrorCardNotSupportedConfirmationRequested,
    BeginMaintenance,
    EndMaintenance,
    Connected,
    Shutdown,
    OtherNotification,
    InternalDevice,
    SaleAdminNotification,
    NoActiveRequest,
    DeviceInformation,
    SafInfo,
    SafUploadFailure,
    ConfigurationBegin,
    ConfigurationEnd
}
