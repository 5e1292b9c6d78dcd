// Stand-in for the Verifone payment terminal SDK (a device and its services), not the real library.
using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Text.RegularExpressions;

namespace VerifoneSdk;

/// <summary>
/// The terminal's printer: what it prints is added to printed.txt, in the folder of the keypad
/// file, or in the current folder when PSDK_KEYPAD_FILE is unset.
/// </summary>
internal static class Printer
{
    private static readonly object Sync = new object();

    /// <summary>Prints the text under a dated heading. Returns null, or what went wrong.</summary>
    internal static string Print(string text, ReceiptType receiptType, string title)
    {
        string answers = Keypad.AnswersFile;
        string file = Path.Combine(answers == null ? Directory.GetCurrentDirectory() : Path.GetDirectoryName(answers), "printed.txt");
        string heading = "=== " + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + " " + receiptType + " " + title;
        string body = (text ?? string.Empty).Replace("\r\n", "\n").TrimEnd('\n').Replace("\n", Environment.NewLine);
        try
        {
            lock (Sync)
            {
                File.AppendAllText(file, heading.TrimEnd() + " ===" + Environment.NewLine + body + Environment.NewLine);
            }

            return null;
        }
        catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
        {
            return "Printer error: " + ex.Message;
        }
    }

    /// <summary>HTML as it comes out on paper: line breaks kept, tags and the page title left out.</summary>
    internal static string HtmlToText(string html)
    {
        string text = Regex.Replace(html ?? string.Empty, @"<(title|head|style|script)\b[^>]*>.*?</\1\s*>", string.Empty, RegexOptions.IgnoreCase | RegexOptions.Singleline);
        text = Regex.Replace(text, @"<br\s*/?>|</(p|div|h[1-6]|tr|li)\s*>", "\n", RegexOptions.IgnoreCase);
        return WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", string.Empty)).Replace('\u00A0', ' ');
    }
}
