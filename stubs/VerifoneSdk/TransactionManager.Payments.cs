// Stand-in for the Verifone payment terminal SDK (a device and its services), not the real library.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace VerifoneSdk;

/// <summary>
/// Payments and refunds: the card is presented, the till is asked what the terminal needs to know,
/// the host answers, and the outcome comes back as one PaymentCompletedEvent.
/// </summary>
public sealed partial class TransactionManager
{
    // How long the customer takes to present the test card, and the host to answer; an Abort in
    // that time cancels the payment. Then how long the till has to answer a request for input.
    private const int CardWaitMilliseconds = 2000;
    private const int HostWaitMilliseconds = 500;
    private const int TillAnswerMilliseconds = 60000;

    private UserInputEvent tillRequest;
    private InputValues tillAnswer;

    /// <summary>Ends in the PaymentCompletedEvent "TRANSACTION_PAYMENT_COMPLETED".</summary>
    public Status StartPayment(Payment payment) => Pay(payment, false);

    /// <summary>Asks the till to confirm, then goes on as StartPayment.</summary>
    public Status ProcessRefund(Payment payment) => Pay(payment, true);

    /// <summary>Answers the USER_INPUT_REQUESTED_EVENT that the response was made from.</summary>
    public Status SendInputResponse(UserInputEventResponse response)
    {
        lock (sync)
        {
            if (response == null || tillRequest == null || response.RequestId != tillRequest.RequestId)
            {
                return Refused("No request is waiting for this answer");
            }

            tillAnswer = new InputValues { IsConfirmed = response.ResponseValues.IsConfirmed, Value = response.ResponseValues.Value ?? string.Empty };
            Monitor.PulseAll(sync);
            return Accepted();
        }
    }

    private Status Pay(Payment payment, bool refund)
    {
        lock (sync)
        {
            Decimal total = payment?.RequestedAmounts?.Total;
            if (session == null || session.Payment != null || total == null || total.Value < 0)
            {
                return Refused(session == null ? "No session" : session.Payment != null ? "The session has had its payment" : "No amount asked for");
            }

            Session current = session;
            int started = epoch;
            current.Payment = payment;
            Enqueue(() => RunPayment(current, payment, refund, started));
            return Accepted(current.Id);
        }
    }

    private void RunPayment(Session current, Payment request, bool refund, int started)
    {
        Func<bool> interrupted = () => current.AbortRequested || epoch != started;
        AuthorizationResult outcome = Process(current, request, refund, interrupted, out bool cardRead);
        if (outcome == AuthorizationResult.USER_CANCELLED && Locked(() => epoch != started))
        {
            outcome = AuthorizationResult.DEVICE_CANCELLED;
        }

        Payment result = Complete(current, request, refund, outcome, cardRead);
        lock (sync)
        {
            current.PaymentDone = true;
            current.Transaction?.Payments.Add(result);
        }

        Raise(new PaymentCompletedEvent { Type = "TRANSACTION_PAYMENT_COMPLETED", Status = Success, Message = outcome.ToString(), Payment = result, Transaction = current.Transaction });
    }

    private AuthorizationResult Process(Session current, Payment request, bool refund, Func<bool> interrupted, out bool cardRead)
    {
        cardRead = false;
        if (refund)
        {
            string amount = (current.Transaction?.Currency + " " + Decimal.ToDecimal(request.RequestedAmounts.Total).ToString("0.00")).Trim();
            InputValues answer = AskTill(InputType.Confirmation, "Refund " + amount + "?", interrupted);
            if (answer == null || !answer.IsConfirmed)
            {
                return AuthorizationResult.USER_CANCELLED;
            }
        }

        if (WaitFor(interrupted, CardWaitMilliseconds))
        {
            return AuthorizationResult.USER_CANCELLED;
        }

        cardRead = true;
        Raise(new NotificationEvent { Type = "NOTIFICATION_EVENT", Status = Success, Message = "Card presented", NotificationType = NotificationType.CardPresented });
        if (request.AccountType == AccountType.CardNotPresent || request.OrderType == OrderType.Mail)
        {
            string code = AskTill(InputType.Value, "Enter the card's security code", interrupted)?.Value;
            if (code == null)
            {
                return AuthorizationResult.USER_CANCELLED;
            }

            if (code.Length < 3 || code.Length > 4 || !code.All(char.IsDigit))
            {
                return AuthorizationResult.DECLINED;
            }
        }

        Raise(new NotificationEvent { Type = "NOTIFICATION_EVENT", Status = Success, Message = "Card processing", NotificationType = NotificationType.CardProcessing });
        if (WaitFor(interrupted, HostWaitMilliseconds))
        {
            return AuthorizationResult.USER_CANCELLED;
        }

        // Completing or adding to a pre-authorisation needs the token it was given.
        bool needsToken = request.TransactionType == TransactionType.PRE_AUTH_COMPLETION || request.TransactionType == TransactionType.PRE_AUTH_INC;
        if (needsToken && string.IsNullOrEmpty(request.AppSpecificData))
        {
            return AuthorizationResult.DECLINED;
        }

        return refund ? AuthorizationResult.REFUNDED : AuthorizationResult.AUTHORIZED;
    }

    /// <summary>
    /// Raises USER_INPUT_REQUESTED_EVENT and waits for SendInputResponse. Returns null when the
    /// payment is cancelled or the till does not answer in time.
    /// </summary>
    private InputValues AskTill(InputType inputType, string prompt, Func<bool> interrupted)
    {
        var request = new UserInputEvent
        {
            Type = "USER_INPUT_REQUESTED_EVENT",
            Status = Success,
            Message = prompt,
            RequestParameters = new RequestParameters { ContentType = ContentType.Text, InputType = inputType, Content = prompt }
        };
        lock (sync)
        {
            request.RequestId = ++lastId;
            tillRequest = request;
            tillAnswer = null;
        }

        Raise(request);
        WaitFor(() => tillAnswer != null || interrupted(), TillAnswerMilliseconds);
        lock (sync)
        {
            InputValues answer = interrupted() ? null : tillAnswer;
            tillRequest = null;
            tillAnswer = null;
            return answer;
        }
    }

    /// <summary>
    /// The payment the terminal sends back: the amounts asked for, the outcome, the terminal's
    /// and the host's codes, the card's token, and the receipts when a card was read.
    /// </summary>
    private Payment Complete(Session current, Payment request, bool refund, AuthorizationResult outcome, bool cardRead)
    {
        Device paying = Locked(() => device);
        string merchant = Locked(() => merchantId) ?? string.Empty;
        bool approved = outcome == AuthorizationResult.AUTHORIZED || outcome == AuthorizationResult.REFUNDED;
        string token = string.IsNullOrEmpty(request.AppSpecificData) && cardRead ? Device.TokenFor(merchant, Device.TestCardNumber) : request.AppSpecificData;
        var result = new Payment
        {
            RequestedAmounts = request.RequestedAmounts,
            RequestedCardPresentationMethods = request.RequestedCardPresentationMethods,
            PaymentType = request.PaymentType,
            TransactionType = request.TransactionType,
            OrderType = request.OrderType,
            AccountType = request.AccountType,
            AppSpecificData = token ?? string.Empty,
            AuthResult = outcome,
            RetrievalReferenceNumber = paying.NextReference(),
            AuthCode = approved ? paying.NewAuthCode() : string.Empty,
            Currency = current.Transaction?.Currency ?? string.Empty,
            MerchantId = merchant,
            TerminalId = paying.TerminalId,
            CardInformation = cardRead ? Device.TestCard : null
        };
        result.Amounts.Total = request.RequestedAmounts.Total;
        result.Amounts.Cashback = request.RequestedAmounts.Cashback;
        result.Amounts.Gratuity = request.RequestedAmounts.Gratuity;
        result.Receipts = cardRead
            ? ReceiptBuilder.Build(result, refund, current.Transaction?.InvoiceId, DateTime.Now)
            : new Dictionary<ReceiptType, Receipt>();
        if (approved)
        {
            paying.Record(result, refund);
        }

        return result;
    }
}
