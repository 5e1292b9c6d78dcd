using System;
using System.Threading;

namespace EFTConnectV3
{
    /// <summary>
    /// One till connection. A thread reads the framed packets (start marker ... end marker) and
    /// raises OnPacketsRecieved for each; after the handlers return it sends e.ReplyData, when
    /// they set it, and closes the connection when they set e.Disconnect. OnDisconnect follows
    /// when the connection ends, whichever side ends it.
    /// </summary>
    public class TcpSessionEx
    {
        private TCPClientEx m_objClient;

        private ClientPacket m_objPacket;

        private TcpServerEx.eEncodingMethod m_eEncodingMethod;

        private Thread m_objThread;

        private bool m_bAbort;

        private readonly string m_szSessionKey = Guid.NewGuid().ToString();

        public event TcpServerEx.OnDisconnectEventHandler OnDisconnect;

        public event TcpServerEx.OnPacketsRecievedEventHandler OnPacketsRecieved;

        public event TcpServerEx.StatusEventHandler Status;

        public TcpSessionEx(TCPClientEx objClient, byte iEndMarker, byte iStartMarker, TcpServerEx.eEncodingMethod eEncodingMethod)
        {
            m_objClient = objClient;
            m_eEncodingMethod = eEncodingMethod;
        }

        public string SessionKey => m_szSessionKey;

        /// <summary>
        /// Ends the session: the read loop stops and the connection closes.
        /// </summary>
        public bool AbortSessions
        {
            set
            {
                m_bAbort = value;
            }
        }

        public void Start(byte iEndMarker, byte iStartMarker)
        {
            m_objPacket = new ClientPacket(iEndMarker, iStartMarker);
            m_objThread = new Thread(DoRead);
            m_objThread.Name = "TCP Session Thread";
            m_objThread.IsBackground = true;
            m_objThread.Start();
        }

        private TcpServerEx.TCPServerEventArgs NewEventArgs(string szClientIP, string szMessage)
        {
            TcpServerEx.TCPServerEventArgs e = new TcpServerEx.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, szClientIP, szMessage, false, null, true, m_objClient.PortNo);
            e.Client = m_objClient;
            e.SessionKey = m_szSessionKey;
            return e;
        }

        private void DoRead()
        {
            string szClientIP = m_objClient.IPAddress;
            byte[] b = new byte[1];
            // One byte at a time, so a packet that follows in the same segment stays unread until
            // the one before it is handled.
            while (!m_bAbort && m_objClient.ConnectedWithPoll())
            {
                if (m_objClient.Available < 1)
                {
                    Thread.Sleep(10);
                    continue;
                }
                if (m_objClient.Receive(ref b) < 1)
                {
                    break;
                }
                m_objPacket.AddData(b, 1, m_eEncodingMethod);
                if (m_objPacket.PacketComplete)
                {
                    TcpServerEx.TCPServerEventArgs e = NewEventArgs(szClientIP, m_objPacket.DataString);
                    m_objPacket.Reset();
                    OnPacketsRecieved?.Invoke(this, e);
                    if (e.ReplyData.Length > 0)
                    {
                        m_objClient.Send(e.ReplyData);
                    }
                    if (e.Disconnect)
                    {
                        break;
                    }
                }
            }
            m_objClient.Close();
            OnDisconnect?.Invoke(this, NewEventArgs(szClientIP, "Disconnected"));
        }
    }
}
