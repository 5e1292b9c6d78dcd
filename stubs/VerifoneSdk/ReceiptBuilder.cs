// Stand-in for the Verifone payment terminal SDK (a device and its services), not the real library.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace VerifoneSdk;

/// <summary>
/// Writes a payment's receipts. BusinessInfo holds the heading (merchant and terminal), each line
/// ending in &lt;br&gt;; AsPlainText holds the whole receipt as printed, heading first.
/// </summary>
internal static class ReceiptBuilder
{
    /// <summary>The merchant's copy, which the program never names.</summary>
    internal const ReceiptType MerchantCopy = (ReceiptType)1;

    internal static IDictionary<ReceiptType, Receipt> Build(Payment payment, bool refund, string invoiceId, DateTime time) =>
        new Dictionary<ReceiptType, Receipt>
        {
            [ReceiptType.CustomerCopy] = Build(payment, refund, invoiceId, time, ReceiptType.CustomerCopy),
            [MerchantCopy] = Build(payment, refund, invoiceId, time, MerchantCopy)
        };

    private static Receipt Build(Payment payment, bool refund, string invoiceId, DateTime time, ReceiptType copy)
    {
        bool customer = copy == ReceiptType.CustomerCopy;
        CardInformation card = payment.CardInformation;
        bool keyed = payment.AccountType == AccountType.CardNotPresent || payment.OrderType == OrderType.Mail;
        string[] heading = { "Merchant " + payment.MerchantId, "Terminal " + payment.TerminalId };
        var lines = new List<string>(heading)
        {
            time.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture),
            refund ? "REFUND" : payment.TransactionType switch
            {
                TransactionType.CARD_VERIFICATION => "CARD VERIFICATION",
                TransactionType.PRE_AUTH_COMPLETION => "PRE-AUTH COMPLETION",
                TransactionType.PRE_AUTH_INC => "PRE-AUTH INCREMENT",
                _ => "SALE"
            },
            card.PaymentSchemeName,
            customer ? new string('*', 12) + card.PanLast4 : card.CardPan,
            keyed ? "KEYED, CARD NOT PRESENT" : payment.RequestedCardPresentationMethods?.Count > 0
                ? payment.RequestedCardPresentationMethods[0].ToString().ToUpperInvariant() : "CARD"
        };
        AddAmount(lines, "GRATUITY", payment.Amounts.Gratuity, payment.Currency, true);
        AddAmount(lines, "CASHBACK", payment.Amounts.Cashback, payment.Currency, true);
        AddAmount(lines, "TOTAL", payment.Amounts.Total, payment.Currency, false);
        if (payment.AuthCode.Length > 0)
        {
            lines.Add(Column("AUTH CODE", payment.AuthCode));
        }

        lines.Add(Column("REFERENCE", payment.RetrievalReferenceNumber));
        if (!string.IsNullOrEmpty(invoiceId))
        {
            lines.Add(Column("INVOICE", invoiceId));
        }

        lines.Add(payment.AuthResult switch
        {
            AuthorizationResult.AUTHORIZED => "AUTHORISED",
            AuthorizationResult.USER_CANCELLED or AuthorizationResult.DEVICE_CANCELLED => "CANCELLED",
            _ => payment.AuthResult.ToString().Replace('_', ' ')
        });
        lines.Add(customer ? "CUSTOMER COPY" : "MERCHANT COPY");
        if (customer)
        {
            lines.Add("PLEASE KEEP THIS RECEIPT");
        }

        string businessInfo = "<b>" + heading[0] + "</b><br>\n" + heading[1] + "<br>\n";
        return new Receipt { BusinessInfo = businessInfo, AsPlainText = string.Join("\n", lines), ReceiptType = copy };
    }

    private static void AddAmount(List<string> lines, string label, Decimal amount, string currency, bool skipZero)
    {
        decimal value = Decimal.ToDecimal(amount);
        if (value != 0m || !skipZero)
        {
            lines.Add(Column(label, (currency + " " + value.ToString("0.00", CultureInfo.InvariantCulture)).Trim()));
        }
    }

    private static string Column(string label, string value) => label.PadRight(12) + value;
}
