// Stand-in for the Verifone payment terminal SDK (a device and its services), not the real library.
using System;
using System.Globalization;
using System.Linq;

namespace VerifoneSdk;

/// <summary>
/// The terminal's screen, keypad and printer. Nobody stands at the stand-in, so the keypad's
/// answers come from the Keypad file, and what is printed goes to the Printer file.
/// </summary>
public sealed partial class TransactionManager
{
    // How long a prompt waits for an answer before it times out, and how often it looks.
    private const int KeypadWaitMilliseconds = 30000;
    private const int KeypadPollMilliseconds = 250;

    private bool promptShown;
    private bool promptCancelled;

    /// <summary>A prompt on the terminal's keypad, answered by USER_INPUT_RECEIVED_EVENT.</summary>
    public Status RequestUserInput2(RequestParameters parameters)
    {
        InputType inputType = (parameters ?? throw new ArgumentNullException(nameof(parameters))).InputType ?? InputType.Value;
        string defaultValue = parameters.DefaultValue;
        return WhenConnected(() => RunPrompt(answer => ReadInput(inputType, answer.Length == 0 ? defaultValue ?? string.Empty : answer)));
    }

    /// <summary>A pick list on the terminal, answered by USER_INPUT_RECEIVED_EVENT.</summary>
    public Status PresentUserOptions(string header, string[] options)
    {
        if (options == null || options.Length == 0)
        {
            return Refused("No options to show");
        }

        string[] shown = (string[])options.Clone();
        return WhenConnected(() => RunPrompt(answer => ReadChoice(shown, answer)));
    }

    /// <summary>
    /// Shows a message until the next one, answered at once by the CommerceEvent "DISPLAY_RESULT".
    /// </summary>
    public Status PresentCustomerContent2(string content, ContentType contentType, int seconds, DisplayType displayType) =>
        WhenConnected(() => Raise(new CommerceEvent { Type = "DISPLAY_RESULT", Status = Success, Message = "Shown for " + seconds + " s" }));

    /// <summary>Prints on the terminal, answered by the CommerceEvent "RECEIPT_PRINTED".</summary>
    public Status Print(string content, ContentType contentType, ReceiptType receiptType, DeliveryMethod deliveryMethod, string title)
    {
        string text = contentType == ContentType.Html ? Printer.HtmlToText(content) : content;
        return WhenConnected(() =>
        {
            string error = Printer.Print(text, receiptType, title);
            Raise(new CommerceEvent { Type = "RECEIPT_PRINTED", Status = error == null ? Success : Failure, Message = error ?? "Printed" });
        });
    }

    /// <summary>
    /// Waits for the next keypad answer until Abort, TearDown or the time-out, then reports
    /// USER_INPUT_RECEIVED_EVENT.
    /// </summary>
    private void RunPrompt(Func<string, UserInputEvent> read)
    {
        int started;
        lock (sync)
        {
            started = epoch;
            promptShown = true;
            promptCancelled = false;
        }

        DateTime end = DateTime.UtcNow.AddMilliseconds(KeypadWaitMilliseconds);
        string answer = Keypad.Take();
        bool cancelled = false;
        while (answer == null && !cancelled && DateTime.UtcNow < end)
        {
            cancelled = WaitFor(() => promptCancelled || epoch != started, KeypadPollMilliseconds);
            answer = cancelled ? null : Keypad.Take();
        }

        lock (sync)
        {
            promptShown = false;
        }

        if (cancelled || string.Equals(answer, "cancel", StringComparison.OrdinalIgnoreCase))
        {
            Raise(Received(Cancelled, "Cancelled"));
        }
        else
        {
            Raise(answer == null ? Received(TimedOut, "No answer: the prompt timed out") : read(answer));
        }
    }

    private static UserInputEvent ReadInput(InputType inputType, string answer)
    {
        UserInputEvent result = Received(Success, "Entered");
        result.Values.Value = answer;
        switch (inputType)
        {
            case InputType.Confirmation:
                bool? yes = answer.ToLowerInvariant() switch { "yes" or "y" or "1" => true, "no" or "n" or "0" => false, _ => null };
                result.Values.IsConfirmed = yes ?? false;
                return yes == null ? Invalid(answer) : result;
            case InputType.Number:
                result.Values.NumericValue = Decimal.Parse(answer);
                return result.Values.NumericValue == null ? Invalid(answer) : result;
            case InputType.Pin:
                return answer.Length == 0 || !answer.All(char.IsDigit) ? Invalid(answer) : result;
            default:
                return result;
        }
    }

    /// <summary>The answer is the option's position in the list, counted from 0.</summary>
    private static UserInputEvent ReadChoice(string[] options, string answer)
    {
        if (!int.TryParse(answer, NumberStyles.None, CultureInfo.InvariantCulture, out int index) || index >= options.Length)
        {
            return Invalid(answer);
        }

        UserInputEvent result = Received(Success, "Chose " + options[index]);
        result.Values.SelectedIndices.Add(index);
        result.Values.Value = options[index];
        return result;
    }

    private static UserInputEvent Invalid(string answer) => Received(Failure, "The keypad does not take \"" + answer + "\" here");

    private static UserInputEvent Received(int status, string message) =>
        new UserInputEvent { Type = "USER_INPUT_RECEIVED_EVENT", Status = status, Message = message };
}
