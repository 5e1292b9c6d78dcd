// Stand-in for the Verifone payment terminal SDK (a device and its services), not the real library.
using System;

namespace VerifoneSdk;

/// <summary>
/// Receives everything the terminal reports, on the terminal's own thread. Override the
/// handlers of interest; the others do nothing. A disposed listener receives nothing more.
/// </summary>
public abstract class CommerceListener2 : IDisposable
{
    internal bool IsDisposed { get; private set; }

    public virtual void HandlePinEvent(PinEvent sdkEvent) { }

    public virtual void HandleScannerDataEvent(ScannerDataEvent sdkEvent) { }

    public virtual void HandleScannerStateEvent(ScannerStateEvent sdkEvent) { }

    public virtual void HandleAmountAdjustedEvent(AmountAdjustedEvent sdkEvent) { }

    public virtual void HandleBasketAdjustedEvent(BasketAdjustedEvent sdkEvent) { }

    public virtual void HandleBasketEvent(BasketEvent sdkEvent) { }

    public virtual void HandleCardInformationReceivedEvent(CardInformationReceivedEvent sdkEvent) { }

    public virtual void HandleCommerceEvent(CommerceEvent sdkEvent) { }

    public virtual void HandleDeviceManagementEvent(DeviceManagementEvent sdkEvent) { }

    public virtual void HandleHostAuthorizationEvent(HostAuthorizationEvent sdkEvent) { }

    public virtual void HandleHostFinalizeTransactionEvent(HostFinalizeTransactionEvent sdkEvent) { }

    public virtual void HandleLoyaltyReceivedEvent(LoyaltyReceivedEvent sdkEvent) { }

    public virtual void HandleNotificationEvent(NotificationEvent sdkEvent) { }

    public virtual void HandlePaymentCompletedEvent(PaymentCompletedEvent sdkEvent) { }

    public virtual void HandlePrintEvent(PrintEvent sdkEvent) { }

    public virtual void HandleReceiptDeliveryMethodEvent(ReceiptDeliveryMethodEvent sdkEvent) { }

    public virtual void HandleReconciliationEvent(ReconciliationEvent sdkEvent) { }

    public virtual void HandleReconciliationsListEvent(ReconciliationsListEvent sdkEvent) { }

    public virtual void HandleStatus(Status status) { }

    public virtual void HandleStoredValueCardEvent(StoredValueCardEvent sdkEvent) { }

    public virtual void HandleTransactionEvent(TransactionEvent sdkEvent) { }

    public virtual void HandleTransactionQueryEvent(TransactionQueryEvent sdkEvent) { }

    public virtual void HandleUserInputEvent(UserInputEvent sdkEvent) { }

    public virtual void HandleDeviceVitalsInformationEvent(DeviceVitalsInformationEvent sdkEvent) { }

    public virtual void HandleTerminalConfigRequestEvent(ConfigurationRequestEvent sdkEvent) { }

    public void Dispose()
    {
        IsDisposed = true;
    }
}
