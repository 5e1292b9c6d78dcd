// Stand-in for the Verifone payment terminal SDK (a device and its services), not the real library.
using System;
using System.Globalization;

namespace VerifoneSdk;

/// <summary>A scaled whole number: Value 1234 with Scale 2 is 12.34.</summary>
public sealed class Decimal
{
    public Decimal(int scale, long value)
    {
        Scale = scale;
        Value = value;
    }

    public long Value { get; }

    public int Scale { get; }

    /// <summary>The amount as a number; 0 for null.</summary>
    internal static decimal ToDecimal(Decimal amount)
    {
        decimal result = amount?.Value ?? 0;
        for (int i = 0; i < (amount?.Scale ?? 0); i++)
        {
            result /= 10;
        }

        return result;
    }

    /// <summary>A number typed on a keypad, such as "12.50"; null when it is not one.</summary>
    internal static Decimal Parse(string text)
    {
        int point = text.IndexOf('.');
        string digits = text.Remove(Math.Max(point, 0), point < 0 ? 0 : 1);
        if (digits.Length == 0 || text.IndexOf('.', point + 1) >= 0
            || !long.TryParse(digits, NumberStyles.None, CultureInfo.InvariantCulture, out long value))
        {
            return null;
        }

        return new Decimal(point < 0 ? 0 : text.Length - point - 1, value);
    }
}

/// <summary>The amounts a payment asks for. The total includes gratuity, fees and cash-back.</summary>
public sealed class AmountTotals : IDisposable
{
    private AmountTotals() { }

    public static AmountTotals Create(bool isFinal) => new AmountTotals();

    internal Decimal Gratuity { get; private set; }

    internal Decimal Cashback { get; private set; }

    internal Decimal Total { get; private set; }

    /// <summary>Only the total is needed; tax, discounts, fees and donation are not used.</summary>
    public void SetWithAmounts(Decimal tax, Decimal discounts, Decimal gratuity, Decimal fees, Decimal cashback, Decimal donation, Decimal total)
    {
        Gratuity = gratuity;
        Cashback = cashback;
        Total = total;
    }

    public void Dispose() { }
}

/// <summary>The amounts of a completed payment.</summary>
public sealed class PaymentAmounts
{
    internal PaymentAmounts() { }

    public Decimal Total { get; set; }

    public Decimal Cashback { get; set; }

    public Decimal Gratuity { get; set; }
}

/// <summary>A basket line; the program sends the whole amount as totals.</summary>
public sealed class Merchandise : IDisposable
{
    private Merchandise() { }

    public static Merchandise Create() => new Merchandise();

    public void Dispose() { }
}
