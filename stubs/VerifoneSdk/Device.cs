// Stand-in for the Verifone payment terminal SDK (a device and its services), not the real library.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace VerifoneSdk;

/// <summary>
/// One terminal, found by its address. It outlives the PaymentSdk objects that connect to it, so
/// its ids, its reference numbers and its open period carry over from one connection to the next.
/// </summary>
internal sealed class Device
{
    /// <summary>The test card that every customer presents.</summary>
    internal const string TestCardNumber = "4111111111111111";

    internal static readonly CardInformation TestCard = new CardInformation
    {
        CardPan = TestCardNumber.Substring(0, 6) + "******" + TestCardNumber.Substring(12),
        PanLast4 = TestCardNumber.Substring(12),
        PaymentSchemeName = "VISA"
    };

    private const string CodeCharacters = "ABCDEFGHJKLMNPQRSTUVWXYZ0123456789";

    private static readonly Dictionary<string, Device> Devices = new Dictionary<string, Device>(StringComparer.OrdinalIgnoreCase);
    private static readonly Random Random = new Random();

    private readonly object sync = new object();
    private int sequence;
    private int period = 1;
    private int sales;
    private int refunds;
    private decimal salesTotal;
    private decimal refundsTotal;

    private Device(string address)
    {
        ulong hash = Hash(address);
        TerminalId = (hash % 100000000UL).ToString("D8", CultureInfo.InvariantCulture);
        MerchantId = (hash / 100000000UL % 1000000000UL).ToString("D9", CultureInfo.InvariantCulture);
    }

    internal string TerminalId { get; }

    /// <summary>The merchant the terminal belongs to, for a login that names none.</summary>
    internal string MerchantId { get; }

    internal static Device At(string address)
    {
        lock (Devices)
        {
            if (!Devices.TryGetValue(address, out Device device))
            {
                device = new Device(address);
                Devices.Add(address, device);
            }

            return device;
        }
    }

    /// <summary>The same card at the same merchant always has the same token.</summary>
    internal static string TokenFor(string merchantId, string cardNumber) => Hash(merchantId + "/" + cardNumber).ToString("X16");

    /// <summary>Twelve digits: the date and the terminal's sequence number.</summary>
    internal string NextReference()
    {
        lock (sync)
        {
            sequence = sequence % 999999 + 1;
            return DateTime.Now.ToString("yyMMdd", CultureInfo.InvariantCulture) + sequence.ToString("D6");
        }
    }

    internal string NewAuthCode()
    {
        lock (Random)
        {
            return new string(Enumerable.Range(0, 6).Select(i => CodeCharacters[Random.Next(CodeCharacters.Length)]).ToArray());
        }
    }

    /// <summary>Adds an approved payment to the open period; a card check moves no money.</summary>
    internal void Record(Payment payment, bool refund)
    {
        decimal amount = Decimal.ToDecimal(payment.Amounts.Total);
        lock (sync)
        {
            if (refund)
            {
                refunds++;
                refundsTotal += amount;
            }
            else if (payment.TransactionType != TransactionType.CARD_VERIFICATION)
            {
                sales++;
                salesTotal += amount;
            }
        }
    }

    /// <summary>Closes the open period and tells what it held; the next period starts empty.</summary>
    internal string ClosePeriod(string reference)
    {
        lock (sync)
        {
            string report = FormattableString.Invariant(
                $"Period {period} closed on terminal {TerminalId}{(string.IsNullOrEmpty(reference) ? "" : " (" + reference + ")")}: {sales} sale(s) {salesTotal:0.00}, {refunds} refund(s) {refundsTotal:0.00}, net {salesTotal - refundsTotal:0.00}");
            period++;
            sales = refunds = 0;
            salesTotal = refundsTotal = 0m;
            return report;
        }
    }

    /// <summary>FNV-1a, so that ids stay the same from one run to the next.</summary>
    private static ulong Hash(string text)
    {
        ulong hash = 14695981039346656037UL;
        foreach (char c in text)
        {
            hash = (hash ^ c) * 1099511628211UL;
        }

        return hash;
    }
}
