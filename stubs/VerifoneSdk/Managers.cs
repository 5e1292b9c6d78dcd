// Stand-in for the Verifone payment terminal SDK (a device and its services), not the real library.
using System.Collections.Generic;

namespace VerifoneSdk;

public sealed class BasketManager
{
    private readonly TransactionManager terminal;

    internal BasketManager(TransactionManager terminal) => this.terminal = terminal;

    /// <summary>The totals of the session's basket; null when it has none.</summary>
    public AmountTotals CurrentAmountTotals => terminal.CurrentAmountTotals;

    /// <summary>Answered by the BasketEvent "BASKET_EVENT". Needs a session.</summary>
    public BasketResult AddMerchandise(List<Merchandise> merchandise, AmountTotals totals) => terminal.AddMerchandise(merchandise, totals);
}

public sealed class BasketResult
{
    internal BasketResult(int status) => Status = status;

    /// <summary>0 when the terminal took the basket.</summary>
    public int Status { get; }
}

public sealed class ReportManager
{
    private readonly TransactionManager terminal;

    internal ReportManager(TransactionManager terminal) => this.terminal = terminal;

    /// <summary>
    /// Closes the terminal's open period; answered by the ReconciliationEvent "ReconciliationEvent",
    /// whose message gives the period's totals, which the printer prints. Needs a login.
    /// </summary>
    public Status ClosePeriodAndReconcile(string reference) => terminal.ClosePeriod(reference);
}
