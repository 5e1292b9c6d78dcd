// Stand-in for the Verifone payment terminal SDK (a device and its services), not the real library.
using System.Collections.Generic;

namespace VerifoneSdk;

/// <summary>What every event from the terminal carries. Status 0 is success.</summary>
public abstract class SdkEvent
{
    public int Status { get; internal set; }

    public string Type { get; internal set; } = string.Empty;

    public string Message { get; internal set; } = string.Empty;
}

public sealed class PinEvent : SdkEvent { }
public sealed class ScannerDataEvent : SdkEvent { }
public sealed class ScannerStateEvent : SdkEvent { }
public sealed class AmountAdjustedEvent : SdkEvent { }
public sealed class BasketAdjustedEvent : SdkEvent { }
public sealed class BasketEvent : SdkEvent { }
public sealed class CardInformationReceivedEvent : SdkEvent { }
public sealed class CommerceEvent : SdkEvent { }
public sealed class DeviceManagementEvent : SdkEvent { }
public sealed class HostAuthorizationEvent : SdkEvent { }
public sealed class HostFinalizeTransactionEvent : SdkEvent { }
public sealed class LoyaltyReceivedEvent : SdkEvent { }
public sealed class PrintEvent : SdkEvent { }
public sealed class ReceiptDeliveryMethodEvent : SdkEvent { }
public sealed class ReconciliationEvent : SdkEvent { }
public sealed class ReconciliationsListEvent : SdkEvent { }
public sealed class StoredValueCardEvent : SdkEvent { }
public sealed class TransactionEvent : SdkEvent { }
public sealed class TransactionQueryEvent : SdkEvent { }
public sealed class DeviceVitalsInformationEvent : SdkEvent { }
public sealed class ConfigurationRequestEvent : SdkEvent { }

public sealed class NotificationEvent : SdkEvent
{
    public NotificationType NotificationType { get; internal set; }
}

public sealed class PaymentCompletedEvent : SdkEvent
{
    public Payment Payment { get; internal set; }

    public Transaction Transaction { get; internal set; }
}

/// <summary>
/// Either the terminal asking the till for input (USER_INPUT_REQUESTED_EVENT, with
/// RequestParameters) or the answer typed on the terminal's own keypad
/// (USER_INPUT_RECEIVED_EVENT, with Values).
/// </summary>
public sealed class UserInputEvent : SdkEvent
{
    internal int RequestId { get; set; }

    public RequestParameters RequestParameters { get; internal set; }

    public InputValues Values { get; internal set; } = new InputValues();

    /// <summary>An empty answer to this request, to fill in and pass to SendInputResponse.</summary>
    public UserInputEventResponse GenerateUserInputEventResponse() => new UserInputEventResponse(RequestId);
}

/// <summary>
/// The outcome of a request, or a change of the terminal's state (STATUS_INITIALIZED,
/// STATUS_TEARDOWN). StatusCode 0 is success.
/// </summary>
public sealed class Status
{
    internal Status(string type, int statusCode, string message, string sessionId = "")
    {
        Type = type;
        StatusCode = statusCode;
        Message = message ?? string.Empty;
        SessionId = sessionId ?? string.Empty;
    }

    public int StatusCode { get; }

    public string Message { get; }

    public string Type { get; }

    public string SessionId { get; }
}

public sealed class RequestParameters
{
    public ContentType ContentType { get; set; }

    public InputType? InputType { get; set; }

    public string Content { get; set; } = string.Empty;

    public string DefaultValue { get; set; } = string.Empty;
}

/// <summary>An answer: the chosen list positions, the text typed, yes or no, or a number.</summary>
public sealed class InputValues
{
    public List<int> SelectedIndices { get; } = new List<int>();

    public string Value { get; set; } = string.Empty;

    public bool IsConfirmed { get; set; }

    public Decimal NumericValue { get; internal set; }
}

/// <summary>The till's answer to one USER_INPUT_REQUESTED_EVENT.</summary>
public sealed class UserInputEventResponse
{
    internal UserInputEventResponse(int requestId) => RequestId = requestId;

    internal int RequestId { get; }

    public InputValues ResponseValues { get; } = new InputValues();
}
