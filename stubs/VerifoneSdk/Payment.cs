// Stand-in for the Verifone payment terminal SDK (a device and its services), not the real library.
using System;
using System.Collections.Generic;

namespace VerifoneSdk;

/// <summary>
/// A payment: what the program asks for, and, in the one the terminal sends back, what
/// happened.
/// </summary>
public sealed class Payment : IDisposable
{
    public static Payment Create() => new Payment();

    public AmountTotals RequestedAmounts { get; set; }

    public List<PresentationMethod> RequestedCardPresentationMethods { get; set; }

    public PaymentType PaymentType { get; set; }

    public TransactionType TransactionType { get; set; }

    public OrderType OrderType { get; set; }

    public AccountType AccountType { get; set; }

    /// <summary>The card's token, passed in for a pre-auth and given back with every card payment.</summary>
    public string AppSpecificData { get; set; } = string.Empty;

    public AuthorizationResult? AuthResult { get; set; }

    public PaymentAmounts Amounts { get; } = new PaymentAmounts();

    public IDictionary<ReceiptType, Receipt> Receipts { get; internal set; }

    public string RetrievalReferenceNumber { get; internal set; } = string.Empty;

    public string AuthCode { get; internal set; } = string.Empty;

    public string Currency { get; internal set; } = string.Empty;

    public string MerchantId { get; internal set; } = string.Empty;

    public string TerminalId { get; internal set; } = string.Empty;

    public CardInformation CardInformation { get; internal set; }

    public void Dispose() { }
}

public sealed class CardInformation
{
    internal CardInformation() { }

    /// <summary>The card number with all but its first six and last four digits masked.</summary>
    public string CardPan { get; internal set; }

    public string PanLast4 { get; internal set; }

    public string PaymentSchemeName { get; internal set; }
}

public sealed class Receipt
{
    internal Receipt() { }

    /// <summary>The receipt's heading, one line a line, each ending in &lt;br&gt;.</summary>
    public string BusinessInfo { get; internal set; }

    /// <summary>The whole receipt as plain text, heading included, one line a line.</summary>
    public string AsPlainText { get; internal set; }

    public ReceiptType? ReceiptType { get; internal set; }
}

/// <summary>The terminal adds each payment made in the session to Payments.</summary>
public sealed class Transaction : IDisposable
{
    private Transaction() { }

    public static Transaction Create() => new Transaction();

    public string InvoiceId { get; set; } = string.Empty;

    public string Currency { get; set; } = string.Empty;

    public List<Payment> Payments { get; } = new List<Payment>();

    public void Dispose() { }
}
