using System.Threading;
using Integral.Library.GuardianClient;

namespace EFTConnectV3
{
    /// <summary>
    /// Polls a ReceiptProvider on a background thread. It raises onReceiptData once for each
    /// receipt index, in order, as the provider's count grows.
    /// </summary>
    public class cSagePayReceipt
    {
        private bool m_bRunning;
        private Thread m_objThread;
        private ReceiptProvider m_objReceiptProvider;
        #region Public Methods

        /// <summary>
        /// The worker thread is created only on the first call. A later call swaps the provider,
        /// whose receipts the worker then reports from the first, and sets the running flag again,
        /// but a thread that has already exited after Close is never restarted.
        /// </summary>
        public void Start(ReceiptProvider objReceiptProvider)
        {
            m_objReceiptProvider = objReceiptProvider;
            m_bRunning = true;
            if (m_objThread == null)
            {
                m_objThread = new Thread(new ThreadStart(this.DoWork));
                m_objThread.Start();
            }
        }
        #endregion Public Methods

        /// <summary>
        /// Only clears the flag. The worker stops after its current sleep, within about 600 ms, and
        /// the method does not wait for it.
        /// </summary>
        public void Close()
        {
            m_bRunning = false;
        }

        public delegate void onReceiptDataEventHandler(object sender, string szData, bool bSignature, string szType);

        public event onReceiptDataEventHandler onReceiptData;

        private void DoWork()
        {
            int nCount = 0;
            int nNewCount = 1;
            ReceiptProvider objReceiptProvider = m_objReceiptProvider;

            while (m_bRunning)
            {
                // A new provider's receipts are counted from the first.
                if (objReceiptProvider != m_objReceiptProvider)
                {
                    objReceiptProvider = m_objReceiptProvider;
                    nCount = 0;
                    nNewCount = 1;
                }

                // The count is re-read when the loop is entered. Receipts added between the two
                // calls are included now rather than on the next poll.
                if (nCount < m_objReceiptProvider.GetReceiptCount())
                {
                    nCount = m_objReceiptProvider.GetReceiptCount();
                    // nNewCount is the 1-based number of the next receipt to report, and it
                    // survives across polls. For example, if the count goes from 2 to 5, indices
                    // 2, 3 and 4 are reported. A count that falls back does not trigger a repeat.
                    for (; nNewCount <= nCount; nNewCount++)
                    {
                        if (onReceiptData != null)
                        {
                            // The receipt type enum is passed as its numeric value in text form,
                            // for example "1", not as its name.
                            onReceiptData(this, m_objReceiptProvider.GetReceiptText(nNewCount - 1),
                                m_objReceiptProvider.IsSignatureRequired(nNewCount - 1), ((int)m_objReceiptProvider.GetReceiptType(nNewCount - 1)).ToString());
                        }
                    }
                    Thread.Sleep(300);
                }
                Thread.Sleep(300);
            }
        }
    }
}
