/*
 * Runs a TCP server that accepts connections on a background thread and wraps each accepted socket
 * in a TCPClientEx and a TcpSessionEx. It relays their events through its own Status, OnConnect,
 * OnDisconnect and OnPacketsRecieved events. Live sessions are kept in a Hashtable keyed by
 * SessionKey, guarded by one lock object. The listen thread, session event callbacks and outside
 * callers all touch that table. StartServer always calls StopServer before listening, and the
 * m_bRunning flag is what tells the listen loop to keep accepting or to quit.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Net.Sockets;
using System.Net;
using System.Threading;
using System.Collections;

namespace EFTConnectV3
{
    public class TcpServerEx
    {
        /// <summary>
        /// Set true only after the listener starts. StopServer clears it before stopping the
        /// listener, so the listen loop can tell a deliberate stop from an accept error.
        /// </summary>
        private bool m_bRunning = false;

        private int m_iPort;

        private TcpListener m_Listener = null;

        private Thread m_ListenThread = null;

        /// <summary>
        /// The start and end marker bytes are not read here; they are handed to each new session's
        /// constructor and to its Start call.
        /// </summary>
        private byte m_iEndMarker;

        private byte m_iStartMarker;

        private eEncodingMethod m_eEncodingMethod = eEncodingMethod.eASCii;

        public event TcpServerEx.StatusEventHandler Status;

        public event OnConnectEventHandler OnConnect;

        public event OnDisconnectEventHandler OnDisconnect;

        public event OnPacketsRecievedEventHandler OnPacketsRecieved;

        public bool IsRunning => m_bRunning;

        /// <summary>
        /// Returns true only when both the listener and the listen thread start. For example, if
        /// the port is already in use, Start throws, a Status error is raised and false is
        /// returned.
        /// </summary>
        public bool StartServer(int iPort, string szAppPath, byte iEndMarker, byte iStartMarker,
            eEncodingMethod encodingMethod)
        {
            m_iPort = iPort;

            m_iEndMarker = iEndMarker;

            m_iStartMarker = iStartMarker;

            m_eEncodingMethod = encodingMethod;

            // This stops any earlier listen loop and sessions before a restart. It raises the
            // "Trying To Stop Server" and "Server Stopped" status events even on a first start.
            StopServer();

            // The existing listener is reused when the port is unchanged. A restart on port 5000
            // after 5000 reuses it, while a restart on 5001 builds a new one bound to all
            // interfaces.
            if (m_Listener == null || ((IPEndPoint)m_Listener.LocalEndpoint).Port != m_iPort)
            {
                m_Listener = new TcpListener(IPAddress.Any, m_iPort);
            }

            // The caller's thread id is what gets reported in the status events raised below.
            int iThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId;

            try
            {
                m_Listener.Start(); m_bRunning = true;
            }
            catch (Exception)
            {
                Status?.Invoke(this, new TCPServerEventArgs(iThreadID, string.Empty, "Cannot Start Server", true, null, false, m_iPort));
                m_bRunning = false;
            }

            if (m_bRunning)
            {
                m_ListenThread = new Thread(DoListen);

                m_ListenThread.Name = "TCP Listen Thread";

                try
                {
                    m_ListenThread.Start();
                }
                catch (Exception e)
                {
                    m_ListenThread = null;

                    Status?.Invoke(this, new TCPServerEventArgs(iThreadID, string.Empty, "Listen Thread Start Failed: " + e.Message, true, null, false, m_iPort));
                }

                if (m_ListenThread != null)
                {
                    Status?.Invoke(this, new TCPServerEventArgs(iThreadID, string.Empty, "Server Started On Port: " + iPort.ToString(), false, null, false, m_iPort));
                }
                else
                {
                    // If the thread could not start, StopServer clears m_bRunning, so the method
                    // returns false with the listener stopped.
                    StopServer();
                }
            }

            return m_bRunning;
        }

        /// <summary>
        /// Both eASCii and any unlisted value use Encoding.Default. Only eUTF8 selects UTF-8.
        /// </summary>
        public byte[] ConvertStringToByteArray(string stringToConvert)
        {
            Encoding enc;

            switch (m_eEncodingMethod)
            {
                case eEncodingMethod.eASCii:
                    enc = Encoding.Default;

                    break;

                case eEncodingMethod.eUTF8:
                    enc = Encoding.UTF8;

                    break;

                default:
                    enc = Encoding.Default;

                    break;
            }

            if (enc != null)
            {
                return enc.GetBytes(stringToConvert);
            }

            return null;
        }

        /// <summary>
        /// AcceptTcpClient blocks until a client connects. When StopServer stops the listener, the
        /// blocked call throws; with m_bRunning false the loop breaks. While still running, a
        /// failed accept is ignored and the loop waits again.
        /// </summary>
        private void DoListen()
        {
            TcpClient theClient;

            int iThreadID = Thread.CurrentThread.ManagedThreadId;

            try
            {
                while (m_bRunning)
                {
                    try
                    {
                        theClient = m_Listener.AcceptTcpClient();
                    }
                    catch (Exception)
                    {
                        if (!m_bRunning)
                        {
                            theClient = null; break;
                        }
                        else
                        {
                            theClient = null;
                        }
                    }

                    if (theClient != null)
                    {
                        // Every handler is attached before the session is stored or started, so no
                        // event from the client or session is missed.
                        TCPClientEx client = new TCPClientEx(theClient);

                        client.Encoding = m_eEncodingMethod;

                        client.OnSendData += Client_OnSendData;

                        client.OnRecieveData += Client_OnRecieveData;

                        client.OnDisconnect += Client_OnDisconnect;

                        TcpSessionEx session = new TcpSessionEx(client, m_iEndMarker, m_iStartMarker, m_eEncodingMethod);

                        session.OnDisconnect += Session_OnDisconnect;

                        session.OnPacketsRecieved += Session_OnPacketsRecieved;

                        session.Status += Session_Status;

                        lock (m_objSessionLock)
                        {
                            // If a session key is already present, the new session is not stored
                            // but is still started below. Because it is not in the table,
                            // CloseAllSessions cannot reach it.
                            if (!m_arrSessions.ContainsKey(session.SessionKey))
                            {
                                m_arrSessions.Add(session.SessionKey, session);
                            }
                        }

                        // OnConnect is raised before session.Start is called. Any exception from
                        // Start is swallowed, and the session stays in the table.
                        OnConnect?.Invoke(this, new TCPServerEventArgs(iThreadID, client.IPAddress, "Connected", false, null, true, client.PortNo));

                        try
                        {
                            session.Start(m_iEndMarker, m_iStartMarker);
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
            catch (ThreadAbortException)
            {
            }
        }

        /// <summary>
        /// Handlers are detached first so the server holds no references to the session. The outer
        /// OnDisconnect subscribers run before the entry is removed, so the session is still listed
        /// in the table while they run.
        /// </summary>
        private void Session_OnDisconnect(object sender, TCPServerEventArgs e)
        {
            TcpSessionEx session = (TcpSessionEx)sender;

            session.OnDisconnect -= Session_OnDisconnect;

            session.OnPacketsRecieved -= Session_OnPacketsRecieved;

            session.Status -= Session_Status;

            OnDisconnect?.Invoke(sender, e);

            lock (m_objSessionLock)
            {
                if (m_arrSessions.ContainsKey(session.SessionKey))
                {
                    m_arrSessions.Remove(session.SessionKey);
                }
            }
        }

        private void Client_OnSendData(object sender, TCPServerEventArgs e)
        {
            Status?.Invoke(sender, e);
        }

        public void Client_OnRecieveData(object sender, TCPServerEventArgs e)
        {
            Status?.Invoke(sender, e);
        }

        /// <summary>
        /// A client disconnect is reported only as a Status event, not through OnDisconnect. The
        /// server's handlers are then detached from the client.
        /// </summary>
        public void Client_OnDisconnect(object sender, TCPServerEventArgs e)
        {
            Status?.Invoke(sender, e);

            TCPClientEx client = (TCPClientEx)sender;

            client.OnSendData -= Client_OnSendData;

            client.OnRecieveData -= Client_OnRecieveData;

            client.OnDisconnect -= Client_OnDisconnect;
        }

        /// <summary>
        /// Exceptions thrown by OnPacketsRecieved subscribers are swallowed, so they never
        /// propagate back into the session that raised the event.
        /// </summary>
        private void Session_OnPacketsRecieved(object sender, TCPServerEventArgs e)
        {
            try
            {
                OnPacketsRecieved?.Invoke(sender, e);
            }
            catch (Exception)
            {
            }
        }

        private void Session_Status(object sender, TCPServerEventArgs e)
        {
            Status?.Invoke(sender, e);
        }

        public int PortNo => m_iPort;

        /// <summary>
        /// Each session only has its AbortSessions flag set here; closing it is left to the
        /// session. The table is cleared right away, so any later Session_OnDisconnect finds no key
        /// to remove.
        /// </summary>
        public void CloseAllSessions()
        {
            lock (m_objSessionLock)
            {
                if (m_arrSessions != null && m_arrSessions.Count > 0)
                {
                    foreach (TcpSessionEx session in m_arrSessions.Values)
                    {
                        session.AbortSessions = true;
                    }

                    m_arrSessions.Clear();
                }
            }
        }

        /// <summary>
        /// m_bRunning is cleared before the listener stops, so the AcceptTcpClient exception ends
        /// the listen loop. The loop polls every 50 ms until the listening socket reports it is not
        /// connected. The method returns true in every case.
        /// </summary>
        public bool StopServer()
        {
            m_bRunning = false;

            Status?.Invoke(this, new TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, string.Empty, "Trying To Stop Server", false, null, true, m_iPort));

            CloseAllSessions();

            if (m_Listener != null)
            {
                m_Listener.Stop();

                while (m_Listener.Server.Connected)
                {
                    Thread.Sleep(50);
                }
            }

            m_bRunning = false;

            Status?.Invoke(this, new TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, string.Empty, "Server Stopped", false, null, true, m_iPort));

            return true;
        }

        /// <summary>
        /// Maps SessionKey to TcpSessionEx. Every read and write in this class happens under
        /// m_objSessionLock.
        /// </summary>
        private Hashtable m_arrSessions = new Hashtable();

        private object m_objSessionLock = new object();

        /// <summary>
        /// One argument type serves every event. The constructor sets the thread id, client IP,
        /// message, error flag, bytes, was-connected flag and port. BytesRecieved, Client,
        /// SessionKey, ReplyData and Disconnect can be set afterwards.
        /// </summary>
        public class TCPServerEventArgs : EventArgs
        {
            private string m_szMessage = string.Empty;

            private string m_szClientIP = string.Empty;

            private long m_lThreadID;

            private byte[] m_arrBytesRecieved;

            private TCPClientEx m_objclient;

            private long m_lPortNo;

            private bool m_bError;

            private string m_szReplyMsg;

            private bool m_bWasConnected;

            private string m_szSessionKey;

            private bool m_bDisconnect;

            public bool WasConnected => m_bWasConnected;

            public bool Disconnect
            {
                get => m_bDisconnect;
                set => m_bDisconnect = value;
            }

            public byte[] BytesRecieved
            {
                get => m_arrBytesRecieved;
                set => m_arrBytesRecieved = value;
            }

            /// <summary>
            /// A null key is read back as an empty string, so callers can compare it without a null
            /// check.
            /// </summary>
            public string SessionKey
            {
                get
                {
                    if (m_szSessionKey == null) { return string.Empty; }
                    return m_szSessionKey;
                }
                set => m_szSessionKey = value;
            }

            public string ReplyData
            {
                get
                {
                    if (m_szReplyMsg == null) { return string.Empty; }
                    return m_szReplyMsg;
                }
                set => m_szReplyMsg = value;
            }

            public bool IsError => m_bError;

            public TCPClientEx Client
            {
                get => m_objclient;
                set => m_objclient = value;
            }

            public long ThreadID => m_lThreadID;

            public string ClientIP
            {
                get
                {
                    if (m_szClientIP == null) { return string.Empty; }
                    return m_szClientIP;
                }
            }

            public long PortNo => m_lPortNo;

            /// <summary>
            /// Unlike the other string getters, Message passes a null value through as null rather
            /// than returning an empty string.
            /// </summary>
            public string Message
            {
                get
                {
                    if (m_szMessage == null) { return null; }
                    return m_szMessage;
                }
            }

            public TCPServerEventArgs(long lThreadID, string szClientIP, string szMessage, bool bError, byte[] arrBytesRecieved,
                bool bWasConnected, long lPortNo)
            {
                m_lThreadID = lThreadID; m_szClientIP = szClientIP; m_szMessage = szMessage; m_bError = bError; m_bWasConnected = bWasConnected;
                m_arrBytesRecieved = arrBytesRecieved; m_lPortNo = lPortNo;
            }
        }

        public delegate void StatusEventHandler(object sender, TCPServerEventArgs e);

        public delegate void OnConnectEventHandler(object sender, TCPServerEventArgs e);

        public delegate void OnDisconnectEventHandler(object sender, TCPServerEventArgs e);

        public delegate void OnPacketsRecievedEventHandler(object sender, TCPServerEventArgs e);

        /// <summary>
        /// Used by ConvertStringToByteArray and passed on to each client and session to select
        /// their text encoding.
        /// </summary>
        public enum eEncodingMethod
        {
            eASCii,

            eUTF8
        }
    }
}
