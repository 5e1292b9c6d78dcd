/*
 * Wraps a TcpClient socket so that callers can connect with a timeout, send text and read back a
 * framed reply one byte at a time. Connect starts an asynchronous connect and blocks on an
 * AutoResetEvent that the completion callback sets. The two share the m_bTimeout flag, so a
 * callback that arrives after the wait has expired skips the signal. GetPacket polls Available,
 * reads single bytes and appends them to a cGetPacketResult, whose PacketComplete check looks for
 * the start and end marker bytes and extracts the text between them. SendAndGetReply chains Send
 * and GetPacket. Connect, send, receive and close each raise an event that carries the thread id,
 * the remote address and a message.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
namespace EFTConnectV3
{
    public class TCPClientEx : IDisposable
    {
        private TcpClient m_objTCPClient;
        /// <summary>
        /// Created at the start of each Connect and closed and set to null at its end, so it exists
        /// only while a connect is in progress.
        /// </summary>
        private AutoResetEvent m_objWaitHandle;
        /// <summary>
        /// Shared between Connect and ConnectCompletedWithTimeout. It is set when the wait expires,
        /// so a callback arriving afterwards does not signal the handle.
        /// </summary>
        private bool m_bTimeout;
        /// <summary>
        /// Holds the port last passed to Connect. A client built from an existing TcpClient reports
        /// 0 until Connect is called.
        /// </summary>
        private long m_lPortNo;

        #region dispose
        /// <summary>
        /// Guards Dispose so the close steps run at most once.
        /// </summary>
        private bool disposedValue;

        #endregion

        /// <summary>
        /// Outcome of Connect: m_bError is set on failure, and m_szError names the step that
        /// failed.
        /// </summary>
        public class ConnectResult
        {
            public bool m_bError;
            // true if error
            public string m_szError;
        }
        /// <summary>
        /// Accumulates the bytes received during one GetPacket call and decides when they form a
        /// whole packet framed by the given start and end marker bytes.
        /// </summary>
        public class cGetPacketResult
        {
            public bool m_bError;
            // true if error
            public TcpServerEx.eEncodingMethod Encoding { get; set; }
            public string m_szError = string.Empty;
            private bool m_bTimeout;
            public bool TimeOut
            {
                get
                {
                    return m_bTimeout;
                }
                set
                {
                    m_bTimeout = value;
                }
            }
            // true if timeout
            private string m_szData = string.Empty;
            private byte[] m_arrBytes;          // the bytecode from the socket received so far
            private byte m_iStartMarker;        // start marker positon in the string
            private int m_iStartMarkerPos = -1; // start marker positon in the string
            private byte m_iEndMarker;
            private int m_iEndMarkerPos = -1;

            /// <summary>
            /// A marker of 0 means that marker is not waited for, because PacketComplete treats 0
            /// as absent.
            /// </summary>
            public cGetPacketResult(byte iStartMarker, byte iEndMarker, TcpServerEx.eEncodingMethod encodingMethod)
            {
                m_iStartMarker = iStartMarker;
                m_iEndMarker = iEndMarker;
                Encoding = encodingMethod;
            }
            /// <summary>
            /// Splits Data on the character with code 4 and returns field iField, counting from 1.
            /// Any index outside the fields, including 0, is caught and gives an empty string. For
            /// Data made of A, the code-4 character, then B, field 2 is B and field 3 is empty.
            /// </summary>
            public string get_ReplyString(int iField)
            {
                string szRet = string.Empty;
                var arrFields = Data.Split(Convert.ToChar(4));
                try
                {
                    szRet = arrFields[(iField - 1)];
                }
                catch (Exception)
                {
                    szRet = string.Empty;
                }
                return szRet;
            }
            /// <summary>
            /// Converts the field text with the Visual Basic runtime conversion. Any failure,
            /// including a missing or non-numeric field, yields 0.
            /// </summary>
            public double get_ReplyDouble(int iField)
            {
                double dRet = 0;
                try
                {
                    dRet = Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(get_ReplyString(iField));
                }
                catch (Exception)
                {
                    dRet = 0;
                }
                return dRet;
            }

            /// <summary>
            /// Holds the text set by the last PacketComplete read. That read clears it first, so it
            /// holds text only when a packet was found there.
            /// </summary>
            public string Data
            {
                get
                {
                    if ((m_szData != null))
                    {
                        return m_szData;
                    }
                    return string.Empty;
                }
            }
            /// <summary>
            /// Appends the first lBytesToAdd bytes of arrBytes to the bytes held so far. GetPacket
            /// passes a one-byte buffer, so the array grows one byte per call.
            /// </summary>
            public void AddData(byte[] arrBytes, int lBytesToAdd)
            {
                // # get size of new data...
                // # resize the memory to accomodate the chunk of data added
                // # copy the new data...
                AddToArray(arrBytes, ref m_arrBytes, lBytesToAdd);
            }
            /// <summary>
            /// Recomputes Data on every read. Marker positions already found are kept between
            /// calls, so once a marker has been located it is not searched for again as further
            /// bytes arrive.
            /// </summary>
            public bool PacketComplete
            {
                get
                {
                    m_szData = string.Empty;
                    // # get start and end markers into the array
                    // # cater for NO start and or a NO end mark - e.g. first and last
                    if ((m_arrBytes != null) && (m_arrBytes.Length > 0))
                    {
                        if (m_iStartMarker > 0)
                        {
                            if (m_iStartMarkerPos == -1)
                            {
                                for (int n = 0; n < m_arrBytes.Length; n++)
                                {
                                    if (m_arrBytes[n] == m_iStartMarker)
                                    {
                                        m_iStartMarkerPos = n;
                                        break;
                                    }
                                }
                            }
                        }
                        else
                        {
                            m_iStartMarkerPos = 0;
                        }
                        if (m_iEndMarker > 0)
                        {
                            if (m_iEndMarkerPos == -1)
                            {
                                // The end marker counts only after the start marker.
                                for (int n = m_iStartMarkerPos + 1; n < m_arrBytes.Length; n++)
                                {
                                    if (m_arrBytes[n] == m_iEndMarker)
                                    {
                                        m_iEndMarkerPos = n;
                                        break;
                                    }
                                }
                            }
                        }
                        else
                        {
                            // An end marker of 0 leaves the position at 0; the packet is then
                            // complete as soon as there is data.
                            m_iEndMarkerPos = 0;
                        }
                        // # see if we have the complete packet - DPTs have no start or end marker
                        if (m_iEndMarker > 0)
                        {
                            if (m_iEndMarkerPos > 0)
                            {
                                // This is one less than the number of bytes strictly between the
                                // markers, hence the +1 below. For bytes start, A, B, end at
                                // indexes 0 to 3 it is 3-1-(0+1)=1, and copying two bytes from
                                // index 1 gives AB. Adjacent markers give -1 and an empty string.
                                var lPacketSize = (m_iEndMarkerPos - 1 - (m_iStartMarkerPos + 1));
                                var arrBytesPacket = new byte[lPacketSize + 1];
                                Array.Copy(m_arrBytes, (m_iStartMarkerPos + 1), arrBytesPacket, 0, lPacketSize + 1);
                                m_szData = Utilities.ConvertByteArrayToString(arrBytesPacket);
                                return true;
                            }
                        }
                        else
                        {
                            // # no end marker - so as soon as we have some data.. we return it...
                            m_szData = Utilities.ConvertByteArrayToString(m_arrBytes);
                            return true;
                        }
                    }
                    // Reached when no end marker has been seen yet, or no data is held.
                    return false;
                }
            }

            /// <summary>
            /// Grows arrMain by lBytesToAdd with Array.Resize, which keeps the existing bytes, or
            /// creates it on first use. It then copies from the start of arrToAdd into the new tail
            /// at offset lLen.
            /// </summary>
            private void AddToArray(byte[] arrToAdd, ref byte[] arrMain, long lBytesToAdd)
            {
                long lLen = 0;
                if ((arrMain != null))
                {
                    lLen = arrMain.Length;
                    Array.Resize(ref arrMain, (int)(lLen + lBytesToAdd));
                }
                else
                {
                    arrMain = new byte[(int)lBytesToAdd];
                }
                Array.Copy(arrToAdd, 0, arrMain, lLen, lBytesToAdd);
            }
        }

        #region "Events"
        /// <summary>
        /// The receive, send, disconnect and connect events are invoked on the thread that makes
        /// the call, and that thread's managed id goes into their arguments.
        /// </summary>
        public delegate void OnRecieveDataEventHandler(object sender, TcpServerEx.TCPServerEventArgs e);

        public event OnRecieveDataEventHandler OnRecieveData;
        public delegate void OnSendDataEventHandler(object sender, TcpServerEx.TCPServerEventArgs e);

        public event OnSendDataEventHandler OnSendData;
        public delegate void OnDisconnectEventHandler(object sender, TcpServerEx.TCPServerEventArgs e);

        public event OnDisconnectEventHandler OnDisconnect;
        public delegate void OnConnectEventHandler(object sender, TcpServerEx.TCPServerEventArgs e);

        public event OnConnectEventHandler OnConnect;
        #endregion

        /// <summary>
        /// Chooses the encoding that ConvertStringToByteArray, and so Send, uses for outgoing text.
        /// </summary>
        public TcpServerEx.eEncodingMethod Encoding { get; set; }
        /// <summary>
        /// Applied to TcpClient.ReceiveTimeout, which is in milliseconds, so 30 means a blocking
        /// receive waits at most 30 ms.
        /// </summary>
        private int m_iReceiveTimeout = 30;
        private int m_iConnectTimeoutSeconds = 5;

        /// <summary>
        /// Creates a fresh, unconnected TcpClient. Send returns false and GetPacket reports
        /// Disconnected until Connect succeeds.
        /// </summary>
        public TCPClientEx()
        {
            m_objTCPClient = new TcpClient();
            m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout;
        }

        /// <summary>
        /// Wraps an existing TcpClient and applies the same receive timeout. The caller's object is
        /// used directly, so Close or Dispose on this wrapper closes it.
        /// </summary>
        public TCPClientEx(TcpClient objClient)
        {
            m_objTCPClient = objClient;
            m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout;
        }

        /// <summary>
        /// Returns an error result rather than throwing. Each step (parsing the address,
        /// BeginConnect, waiting and the final Connected check) catches its own exceptions and
        /// records a message. The address must be a literal IP, since host names fail in
        /// IPAddress.Parse.
        /// </summary>
        public ConnectResult Connect(string szIPAddress, int iPort)
        {
            System.IAsyncResult objAsyncResult = null;
            IPEndPoint objEndPoint = null;
            var objConnectResult = new ConnectResult();
            m_bTimeout = false;
            m_lPortNo = iPort;
            // A new event starts non-signalled, so the wait below ends only on this attempt's
            // callback or on the timeout.
            if ((m_objWaitHandle == null))
            {
                m_objWaitHandle = new AutoResetEvent(false);
            }
            if ((m_objTCPClient.Client != null))
            {
                try
                {
                    objEndPoint = new IPEndPoint(System.Net.IPAddress.Parse(szIPAddress), iPort);
                }
                catch (Exception ex)
                {
                    objEndPoint = null;
                    objConnectResult.m_bError = true;
                    objConnectResult.m_szError = "Failed To Parse IP: " + ex.Message;
                }
                if ((objEndPoint != null))
                {
                    try
                    {
                        // The socket is passed as the state object so the callback can call
                        // EndConnect on it.
                        objAsyncResult = m_objTCPClient.Client.BeginConnect(objEndPoint, ConnectCompletedWithTimeout, m_objTCPClient.Client);
                    }
                    catch (Exception ex)
                    {
                        objConnectResult.m_bError = true;
                        objConnectResult.m_szError = "BeginConnect Error: " + ex.Message;
                    }
                    if ((objAsyncResult != null))
                    {
                        try
                        {
                            // Waits m_iConnectTimeoutSeconds * 1000 ms, which is 5000 ms by
                            // default. The callback signals whether or not the connect succeeded,
                            // so a connect that finished in time is checked below.
                            objConnectResult.m_bError = (m_objWaitHandle.WaitOne(m_iConnectTimeoutSeconds * 1000, false) == false);
                        }
                        catch (Exception ex)
                        {
                            objConnectResult.m_bError = true;
                            objConnectResult.m_szError = "WaitOne Error: " + ex.Message;
                        }
                        if ((objConnectResult.m_bError == false))
                        {
                            // Pauses 20 ms before reading Connected, which then decides between
                            // success and Connection Failed.
                            System.Threading.Thread.Sleep(20);
                            if (m_objTCPClient.Client.Connected == false)
                            {
                                objConnectResult.m_bError = true;
                                objConnectResult.m_szError = "Connection Failed";
                            }
                        }
                        else
                        {
                            // Setting m_bTimeout here stops a callback that completes later from
                            // signalling the handle, which is closed just below.
                            objConnectResult.m_szError = "TimeOut Waiting For Connecton";
                            m_bTimeout = true;
                        }
                    }
                }
            }
            else
            {
                // A closed client has no socket, so nothing is attempted.
                objConnectResult.m_bError = true;
                objConnectResult.m_szError = "Client Closed";
            }
            // The handle is closed on every path. A failure to close only replaces the message and
            // leaves m_bError as it was.
            if ((m_objWaitHandle != null))
            {
                try
                {
                    m_objWaitHandle.Close();
                }
                catch (Exception ex)
                {
                    objConnectResult.m_szError = "CloseHandle Error: " + ex.Message;
                }
                m_objWaitHandle = null;
            }
            // notify subscribers client is connected...
            if ((objConnectResult.m_bError == false) && (m_objTCPClient != null) && (m_objTCPClient.Client != null) && (m_objTCPClient.Client.Connected == true))
            {
                OnConnect?.Invoke(this, new TcpServerEx.TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, IPAddress, "Connected", false, null, m_objTCPClient.Client.Connected, PortNo));
            }
            return objConnectResult;
        }
        /// <summary>
        /// Completion callback for BeginConnect, run on a different thread from Connect. EndConnect
        /// completes the attempt, and its exceptions, such as a refused connection, are swallowed,
        /// so Connect reads the outcome from the socket itself.
        /// </summary>
        protected void ConnectCompletedWithTimeout(System.IAsyncResult iResult)
        {
            bool bConnected = false;
            try
            {
                {
                    var objSocket = (Socket)iResult.AsyncState;
                    if ((objSocket != null))
                    {
                        try
                        {
                            objSocket.EndConnect(iResult);
                        }
                        catch (Exception)
                        {
                        }
                        try
                        {
                            bConnected = objSocket.Connected;
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            // Signals the waiting Connect unless it has already timed out. If Connect has already
            // closed or cleared the handle, Set throws, and that exception is swallowed.
            if (m_bTimeout == false)
            {
                try
                {
                    m_objWaitHandle.Set();
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// The port given to the last Connect, not one read from the socket.
        /// </summary>
        public long PortNo
        {
            get
            {
                return m_lPortNo;
            }
        }
        public string IPAddress
        {
            get
            {
                string szRet = "0.0.0.0";
                if ((m_objTCPClient != null) && (m_objTCPClient.Client != null))
                {
                    try
                    {
                        szRet = ((IPEndPoint)m_objTCPClient.Client.RemoteEndPoint).Address.ToString();
                    }
                    catch (Exception)
                    {
                    }
                }
                return szRet;
            }
        }
        /// <summary>
        /// Reads the remote endpoint's port, giving 0 when there is no socket or the endpoint
        /// cannot be read.
        /// </summary>
        public int ClientPort
        {
            get
            {
                int iRet = 0;
                if ((m_objTCPClient != null) && (m_objTCPClient.Client != null))
                {
                    try
                    {
                        iRet = ((IPEndPoint)m_objTCPClient.Client.RemoteEndPoint).Port;
                    }
                    catch (Exception)
                    {
                    }
                }
                return iRet;
            }
        }
        /// <summary>
        /// Stop when start marker recevied, and then look for end Marker...  0 marker indicates do not wait for that marker...
        /// </summary>
        /// <param name="iTimeOutSecs"></param>
        /// <param name="iStartMarker"></param>
        /// <param name="iEndMarker"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        public cGetPacketResult GetPacket(int iTimeOutSecs, byte iStartMarker, byte iEndMarker, TcpServerEx.eEncodingMethod encodingMethod)
        {
            // A new result is made for each call, so bytes and marker positions from an earlier
            // reply are not carried over.
            var getPacketResult = new cGetPacketResult(iStartMarker, iEndMarker, encodingMethod);
            int lBytes;
            WaitTimer objReceiveTimer = new WaitTimer(0);
            // One-byte buffer: each Receive takes a single byte, so no bytes beyond the end marker
            // are taken off the socket.
            byte[] b = new byte[1];
            do
            {
                if (Connected == false)
                {
                    getPacketResult.m_bError = true;
                    getPacketResult.m_szError = "Disconnected";
                    break;
                }
                else
                {
                    // The timer is given iTimeOutSecs on each pass of the outer loop, before each
                    // byte is awaited.
                    objReceiveTimer.TimeOutSeconds = iTimeOutSecs;
                    Array.Clear(b, 0, b.Length);
                    lBytes = -1;
                    // Sets the socket's blocking receive timeout to 10 ms before each read.
                    ReceiveTimeOut = 10;
                    // Polls every 10 ms until Available reports at least one byte or the timer is
                    // due. Connected is checked on each pass, so a socket already marked as
                    // disconnected ends the call with Disconnected instead of waiting out the
                    // timeout.
                    while (!(lBytes >= 1 || objReceiveTimer.TimerNowDue == true))
                    {
                        lBytes = Available;
                        if (lBytes >= 1)
                            break;
                        if (Connected == false)
                        {
                            getPacketResult.m_bError = true;
                            getPacketResult.m_szError = "Disconnected";
                            return getPacketResult;
                        }
                        System.Threading.Thread.Sleep(10);
                    }
                    // No byte arrived before the timer was due, so the result is marked as an
                    // error and TimeOut is set.
                    if (lBytes < 1)
                    {
                        getPacketResult.m_bError = true;
                        getPacketResult.m_szError = "TimeOut";
                        getPacketResult.TimeOut = true;
                        break;
                    }
                    else
                    {
                        try
                        {
                            lBytes = Receive(ref b);
                        }
                        catch (Exception)
                        {
                            lBytes = -1;
                            getPacketResult.m_bError = true;
                            getPacketResult.m_szError = "TimeOut";
                            break;
                        }
                        // A read of zero or fewer bytes adds nothing, and the loop goes round
                        // again to the Connected check.
                        if (lBytes > 0)
                        {
                            getPacketResult.AddData(b, lBytes);
                            // PacketComplete is evaluated after every byte. When it is true, Data
                            // already holds the packet text.
                            if (getPacketResult.PacketComplete == true)
                            {
                                break;
                            }
                        }
                    }
                }
            } while (true);
            return getPacketResult;
        }
        /// <summary>
        /// Checks the connection by polling. Poll with 1000 microseconds waits up to 1 ms, and a
        /// socket that is readable yet has nothing available has been closed by the peer, so it
        /// counts as disconnected. Pending data counts as connected, and any exception gives false.
        /// </summary>
        public bool ConnectedWithPoll()
        {
            bool bConnected = false;
            try
            {
                if (m_objTCPClient != null)
                {
                    if (m_objTCPClient.Client != null)
                    {
                        if (m_objTCPClient.Client.Connected == true)
                        {
                            bool bReadable = m_objTCPClient.Client.Poll(1000, SelectMode.SelectRead);
                            bool bNothingToRead = (m_objTCPClient.Client.Available == 0);
                            if ((bReadable && bNothingToRead))
                            {
                                bConnected = false;
                                // Disconnected
                            }
                            else
                            {
                                bConnected = true;
                                // Connected
                            }
                        }
                        else
                        {
                            return false;
                        }
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (Exception)
            {
                return false;
            }
            if (bConnected == false)
            {
                // Sleep(0) yields the rest of the time slice to other ready threads before
                // returning false.
                System.Threading.Thread.Sleep(0);
            }
            return bConnected;
        }
        /// <summary>
        /// Reads Socket.Connected, which reflects the state as of the last socket operation and
        /// does not probe the connection the way ConnectedWithPoll does.
        /// </summary>
        public bool Connected
        {
            get
            {
                bool bRet = false;
                if ((m_objTCPClient != null) && (m_objTCPClient.Client != null))
                {
                    try
                    {
                        bRet = m_objTCPClient.Client.Connected;
                    }
                    catch (Exception)
                    {
                        bRet = false;
                    }
                }
                return bRet;
            }
        }
        /// <summary>
        /// Returns the string's bytes in the encoding chosen by the Encoding property.
        /// </summary>
        public byte[] ConvertStringToByteArray(string stringToConvert)
        {
            System.Text.Encoding objEncoding;
            // eUTF8 sends UTF-8; the others send the platform's default code page.
            switch (Encoding)
            {
                case TcpServerEx.eEncodingMethod.eASCii:
                    {
                        objEncoding = System.Text.Encoding.Default;
                        break;
                    }
                case TcpServerEx.eEncodingMethod.eUTF8:
                    {
                        objEncoding = System.Text.Encoding.UTF8;
                        break;
                    }
                default:
                    {
                        objEncoding = System.Text.Encoding.Default;
                        break;
                    }
            }
            if (objEncoding != null)
            {
                return objEncoding.GetBytes(stringToConvert);
            }
            return null;
        }
        /// <summary>
        /// Raises OnSendData with the text before sending, and again with the error flag set if the
        /// socket throws. Returns true only when one Send call accepted every byte, so a partial or
        /// failed send gives false.
        /// </summary>
        public bool Send(string szData)
        {
            byte[] b = ConvertStringToByteArray(szData);
            OnSendData?.Invoke(this, new TcpServerEx.TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, IPAddress, "Sending: " + szData, false, null, true, PortNo));
            int lBytesSent;
            try
            {
                lBytesSent = m_objTCPClient.Client.Send(b, 0, b.Length, SocketFlags.None);
            }
            catch (Exception ex)
            {
                lBytesSent = -1;
                OnSendData?.Invoke(this, new TcpServerEx.TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, IPAddress, "Failed To Send: " + szData + " Ex: " + ex.Message, true, null, true, PortNo));
            }

            if (lBytesSent == b.Length)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Sends the text, then waits for a reply framed by the given markers. If the send fails,
        /// no read is attempted, and the returned result, built with both markers 0, carries Failed
        /// To Send Data.
        /// </summary>
        public cGetPacketResult SendAndGetReply(string szData, int iTimeout, byte iStartMarker, byte iEndMarker, TcpServerEx.eEncodingMethod encodingMethod)
        {
            cGetPacketResult getPacketResult;
            if (Send(szData) == true)
            {
                getPacketResult = GetPacket(iTimeout, iStartMarker, iEndMarker, encodingMethod);
            }
            else
            {
                getPacketResult = new cGetPacketResult(0, 0, encodingMethod);
                getPacketResult.m_bError = true;
                getPacketResult.m_szError = "Failed To Send Data";
            }
            return getPacketResult;
        }
        /// <summary>
        /// The value is in milliseconds and is passed to TcpClient.ReceiveTimeout only when it
        /// changes. Errors from the client are ignored, and the stored value is kept.
        /// </summary>
        public int ReceiveTimeOut
        {
            get
            {
                return m_iReceiveTimeout;
            }
            set
            {
                if ((m_iReceiveTimeout != value))
                {
                    m_iReceiveTimeout = value;
                    if ((m_objTCPClient != null))
                    {
                        try
                        {
                            m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout;
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Fills up to the whole buffer in one Socket.Receive and returns the count, or -1 when the
        /// socket throws, including when the receive timeout expires. On data it raises
        /// OnRecieveData with text decoded by Encoding.Default, whatever the Encoding property is
        /// set to, and passes the whole buffer.
        /// </summary>
        public int Receive(ref byte[] bytes)
        {
            int bytesReceived;
            try
            {
                bytesReceived = m_objTCPClient.Client.Receive(bytes, 0, bytes.Length, SocketFlags.None);
            }
            catch (Exception)
            {
                bytesReceived = -1;
            }
            if (bytesReceived > 0)
            {
                var szDataReceived = System.Text.Encoding.Default.GetString(bytes, 0, bytesReceived);
                OnRecieveData?.Invoke(this, new TcpServerEx.TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, IPAddress, "Recv: " + szDataReceived, false, bytes, true, PortNo));
            }
            return bytesReceived;
        }
        /// <summary>
        /// Bytes waiting to be read, or 0 when there is no socket or reading the count fails, which
        /// GetPacket treats as no data yet.
        /// </summary>
        public int Available
        {
            get
            {
                int iRet = 0;
                if ((m_objTCPClient != null) && (m_objTCPClient.Client != null))
                {
                    try
                    {
                        iRet = m_objTCPClient.Client.Available;
                    }
                    catch (Exception)
                    {
                        iRet = 0;
                    }
                }
                return iRet;
            }
        }
        /// <summary>
        /// Reads the connected state before closing, so OnDisconnect can report whether the client
        /// was connected. The event is raised even when there is no client.
        /// </summary>
        public void Close()
        {
            bool bConnected = false;
            if ((m_objTCPClient != null))
            {
                try
                {
                    bConnected = m_objTCPClient.Connected;
                }
                catch (Exception)
                {
                    bConnected = false;
                }
                try
                {
                    m_objTCPClient.Close();
                }
                catch (Exception)
                {
                }
            }
            OnDisconnect?.Invoke(this, new TcpServerEx.TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, IPAddress, "Disconnected", false, null, bConnected, PortNo));
        }

        #region dispose
        /// <summary>
        /// Only a call with disposing true closes and clears the handle and the client. Either way
        /// the object is marked disposed, so later calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing == true)
                {
                    // # 0 - Manually release managed objects

                    // # clean up things that can be freed only be windows to do...
                    if ((m_objWaitHandle != null))
                    {
                        try
                        {
                            m_objWaitHandle.Close();
                        }
                        catch (Exception)
                        {
                        }
                        m_objWaitHandle = null;
                    }
                    if ((m_objTCPClient != null))
                    {
                        try
                        {
                            m_objTCPClient.Close();
                        }
                        catch (Exception)
                        {
                        }
                        m_objTCPClient = null;
                    }
                }
            }
            disposedValue = true;
        }

        public void Dispose()
        {
            Dispose(true);
        }
        #endregion
    }
}
