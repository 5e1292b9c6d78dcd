// Stand-in for the SagePay (Integral) client library and the payment service and PIN pad behind
// it, not the real library: written from the callers (src/cSagePay*.cs), in process, no network.
//
// ReceiptProvider: the receipts the service prints. The callers never hand a provider to a hook,
// so the service keeps one in-process link: the provider most recently given InitialiseReceipts
// receives the receipts of every transaction and report processed after that call.
using System;
using System.Collections.Generic;
using System.Threading;

namespace Integral.Library.GuardianClient;

public class ReceiptProvider
{
    public enum RECEIPTTYPE { RECEIPTTYPE_CUSTOMER = 0, RECEIPTTYPE_MERCHANT = 1, RECEIPTTYPE_REPORT = 2 }

    private static volatile ReceiptProvider s_current;
    private readonly List<(string text, bool signature, RECEIPTTYPE type)> m_receipts = new List<(string, bool, RECEIPTTYPE)>();
    private int m_read;    // receipts whose text has been asked for
    private int m_settled; // receipts read before the latest count check: the reader is done with them

    internal static ReceiptProvider Current => s_current;

    /// <summary>Empties this provider's list and makes it the one that receives new receipts.</summary>
    public void InitialiseReceipts()
    {
        lock (m_receipts) { m_receipts.Clear(); m_read = m_settled = 0; }
        s_current = this;
    }

    public int GetReceiptCount()
    {
        lock (m_receipts)
        {
            m_settled = m_read;
            Monitor.PulseAll(m_receipts);
            return m_receipts.Count;
        }
    }

    public string GetReceiptText(int index)
    {
        lock (m_receipts)
        {
            if (index < 0 || index >= m_receipts.Count) return string.Empty;
            m_read = Math.Max(m_read, index + 1);
            return m_receipts[index].text;
        }
    }

    public bool IsSignatureRequired(int index)
    {
        lock (m_receipts) return index >= 0 && index < m_receipts.Count && m_receipts[index].signature;
    }

    public RECEIPTTYPE GetReceiptType(int index)
    {
        lock (m_receipts) return index >= 0 && index < m_receipts.Count ? m_receipts[index].type : RECEIPTTYPE.RECEIPTTYPE_CUSTOMER;
    }

    internal void Add(string text, bool signature, RECEIPTTYPE type)
    {
        lock (m_receipts) m_receipts.Add((text ?? string.Empty, signature, type));
    }

    /// <summary>The service's own screens stay up until the receipts are printed: waits until the reader
    /// has read them all and come back for the count (its handling of them is over), or time runs out.</summary>
    internal void WaitUntilCollected(int milliseconds)
    {
        DateTime end = DateTime.UtcNow.AddMilliseconds(milliseconds);
        lock (m_receipts)
        {
            while (m_settled < m_receipts.Count)
            {
                int left = (int)(end - DateTime.UtcNow).TotalMilliseconds;
                if (left <= 0 || !Monitor.Wait(m_receipts, left)) return;
            }
        }
    }
}
