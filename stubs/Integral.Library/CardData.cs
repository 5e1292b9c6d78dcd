// Stand-in for the SagePay (Integral) client library and the payment service and PIN pad behind
// it, not the real library: written from the callers (src/cSagePay*.cs), in process, no network.
//
// Card helpers both namespaces share (internal: no public name is added).
using System;
using System.Globalization;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Integral.Library;

internal static class CardData
{
    /// <summary>The card the stand-in PIN pad reads when a card is inserted or presented.</summary>
    internal static readonly string PinPadCardPan = WithCheckDigit("476173000000001");
    internal const string PinPadCardHolder = "TEST CARDHOLDER";
    private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    internal static string DigitsOnly(string s) => new string((s ?? "").Where(c => c >= '0' && c <= '9').ToArray());

    /// <summary>True for 12 to 19 digits that pass the Luhn check.</summary>
    internal static bool IsValidPan(string pan) =>
        pan != null && pan.Length >= 12 && pan.Length <= 19 && DigitsOnly(pan) == pan && LuhnSum(pan, false) % 10 == 0;

    internal static string WithCheckDigit(string body) => body + ((10 - LuhnSum(body, true) % 10) % 10).ToString(Inv);

    // Doubles every second digit from the right; doubleFirst when the check digit is still to come.
    private static int LuhnSum(string digits, bool doubleFirst)
    {
        int sum = 0;
        for (int i = digits.Length - 1, n = 0; i >= 0; i--, n++)
        {
            int d = (digits[i] - '0') * ((n % 2 == 0) == doubleFirst ? 2 : 1);
            sum += d > 9 ? d - 9 : d;
        }
        return sum;
    }

    internal static string Scheme(string pan)
    {
        int two = int.Parse(pan.Substring(0, 2), Inv), four = int.Parse(pan.Substring(0, 4), Inv);
        if (pan[0] == '4') return "VISA";
        if (two == 34 || two == 37) return "AMEX";
        if ((two >= 51 && two <= 55) || (four >= 2221 && four <= 2720)) return "MASTERCARD";
        if (two == 50 || (two >= 56 && two <= 69)) return "MAESTRO";
        return "UNKNOWN";
    }

    /// <summary>The PIN pad's own card is a debit card, as are Maestro cards; others are credit.</summary>
    internal static bool IsDebit(string pan) => pan == PinPadCardPan || Scheme(pan) == "MAESTRO";

    internal static string First6(string pan) => pan.Substring(0, 6);
    internal static string Last4(string pan) => pan.Substring(pan.Length - 4);
    internal static string Masked(string pan) => First6(pan) + new string('*', pan.Length - 10) + Last4(pan);
    internal static string Hidden(string pan) => new string('*', pan.Length - 4) + Last4(pan);

    internal static string Sha256Hex(string s)
    {
        using (var sha = SHA256.Create())
            return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(s ?? ""))).Replace("-", "").ToLowerInvariant();
    }

    /// <summary>An 8-digit number made from a text (FNV-1a): the same text always gives the same number.</summary>
    internal static string Code8(string s)
    {
        uint h = 2166136261;
        foreach (char c in s ?? "") { h ^= c; h *= 16777619; }
        return (h % 100000000).ToString("D8", Inv);
    }

    internal static string Money(int minorUnits, string currency) => currency + " " + (minorUnits / 100m).ToString("0.00", Inv);

    /// <summary>Expiry as MMYY or MM/YY, not past; empty is accepted (none given).</summary>
    internal static bool ExpiryAcceptable(string expiry, DateTime now)
    {
        string d = DigitsOnly(expiry);
        if ((expiry ?? "").Trim().Length == 0) return true;
        if (d.Length != 4) return false;
        int month = int.Parse(d.Substring(0, 2), Inv), year = 2000 + int.Parse(d.Substring(2, 2), Inv);
        return month >= 1 && month <= 12 && (year > now.Year || (year == now.Year && month >= now.Month));
    }

    /// <summary>Receipt text, one line each; a null line is left out, an empty one is a blank line.</summary>
    internal static string Lines(params string[] lines) => string.Concat(lines.Where(l => l != null).Select(l => l.TrimEnd() + "\n"));
}
