using System;

namespace EFTConnectV3
{
    /// <summary>
    /// A count-down: setting TimeOutSeconds starts it again, and TimerNowDue tells when it has run
    /// out.
    /// </summary>
    public class WaitTimer
    {
        private DateTime m_dtDue;

        public WaitTimer(int iTimeOutSeconds)
        {
            TimeOutSeconds = iTimeOutSeconds;
        }

        public int TimeOutSeconds
        {
            set => m_dtDue = DateTime.Now.AddSeconds(value);
        }

        public bool TimerNowDue => DateTime.Now >= m_dtDue;
    }
}
