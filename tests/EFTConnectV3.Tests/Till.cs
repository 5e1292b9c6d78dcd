/*
 * Gives the tests a running program and a fake till. ProgramFixture starts the built exe under
 * mono once for all tests in the Program collection, waits until port 29000 accepts connections,
 * and kills the process afterwards; LogHas polls the day's log file. Till listens on its own port
 * for the program's connections back, records every STX…EOT frame it reads and replies with
 * Answer, while Connection carries requests to port 29000. Parallel test runs are turned off,
 * since the tests share one process, one set of ports and one log file. NonPublic reaches private
 * members by reflection.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace EFTConnectV3.Tests
{
    /// <summary>
    /// The built program, started as a person starts it (mono on the exe, MONO_IOMAP=all), and
    /// stopped after the tests that share it.
    /// </summary>
    public sealed class ProgramFixture : IDisposable
    {
        /// <summary>
        /// This is the folder holding the test binaries, where the exe, the keypad file and
        /// LogFiles are expected to be.
        /// </summary>
        public static readonly string AppPath = AppDomain.CurrentDomain.BaseDirectory;

        /// <summary>
        /// The terminal's keypad answers (PSDK_KEYPAD_FILE), emptied at the start; tests append to
        /// it. What the terminal prints goes to printed.txt beside it.
        /// </summary>
        public static readonly string KeypadFile = Path.Combine(AppPath, "keypad.txt");

        /// <summary>
        /// The process started for the collection; Dispose kills it.
        /// </summary>
        public readonly Process Program;

        public ProgramFixture()
        {
            // The keypad answers are emptied and old printed output is removed before the program
            // starts.
            File.WriteAllText(KeypadFile, "");
            File.Delete(Path.Combine(AppPath, "printed.txt"));
            Program = Start();
            // The whole collection fails if the port does not open within 30 s.
            if (!Till.WaitForServer(30000))
            {
                throw new InvalidOperationException("The program did not listen on port " + Till.ServerPort);
            }
        }

        public static Process Start()
        {
            // The exe path is quoted, so a folder name with spaces stays one argument.
            ProcessStartInfo objInfo = new ProcessStartInfo("mono", "\"" + Path.Combine(AppPath, "EFTConnectV3.exe") + "\"");
            // Setting EnvironmentVariables requires UseShellExecute to be false.
            objInfo.UseShellExecute = false;
            objInfo.WorkingDirectory = AppPath;
            objInfo.EnvironmentVariables["MONO_IOMAP"] = "all";
            objInfo.EnvironmentVariables["PSDK_KEYPAD_FILE"] = KeypadFile;
            return Process.Start(objInfo);
        }

        /// <summary>
        /// The path is worked out on every call, so it always names the current day's file.
        /// </summary>
        public static string LogFile => Path.Combine(AppPath, "LogFiles", DateTime.Now.ToString("yyyyMMdd") + "EFTConnectV3.Log");

        /// <summary>
        /// Waits until the day's log file holds szText.
        /// </summary>
        public static bool LogHas(string szText, int iTimeoutMs = 10000)
        {
            Stopwatch objWatch = Stopwatch.StartNew();
            do
            {
                try
                {
                    // Reading can fail while the program is writing to the file; an IOException
                    // just means the next pass tries again.
                    if (File.Exists(LogFile) && File.ReadAllText(LogFile).Contains(szText))
                    {
                        return true;
                    }
                }
                catch (IOException)
                {
                }
                Thread.Sleep(100);
            } while (objWatch.ElapsedMilliseconds < iTimeoutMs);
            return false;
        }

        public void Dispose()
        {
            try
            {
                // Kill throws InvalidOperationException if the process has already ended, and that
                // case is ignored.
                Program.Kill();
                Program.WaitForExit(10000);
            }
            catch (InvalidOperationException)
            {
            }
            // This waits until port 29000 stops accepting connections.
            Till.WaitForServerGone(10000);
        }
    }

    /// <summary>
    /// Binds the "Program" collection name to one shared ProgramFixture.
    /// </summary>
    [CollectionDefinition("Program")]
    public class ProgramCollection : ICollectionFixture<ProgramFixture>
    {
    }

    /// <summary>
    /// The program's private members, reached by name for the rule tests.
    /// </summary>
    public static class NonPublic
    {
        /// <summary>
        /// Only non-public instance members are found; static and public ones are not.
        /// </summary>
        private const BindingFlags Flags = BindingFlags.Instance | BindingFlags.NonPublic;

        public static object Call(object objTarget, string szMethod, params object[] arrArgs)
        {
            try
            {
                // The lookup is by name alone, so an overloaded name makes GetMethod throw
                // AmbiguousMatchException.
                return objTarget.GetType().GetMethod(szMethod, Flags).Invoke(objTarget, arrArgs);
            }
            catch (TargetInvocationException ex)
            {
                // The program's own exception is rethrown, so a test can assert on it directly.
                throw ex.InnerException;
            }
        }

        /// <summary>
        /// Sets a field, or a property where there is no field of that name.
        /// </summary>
        public static void Set(object objTarget, string szName, object objValue)
        {
            FieldInfo objField = objTarget.GetType().GetField(szName, Flags);
            if (objField != null)
            {
                objField.SetValue(objTarget, objValue);
            }
            else
            {
                objTarget.GetType().GetProperty(szName, Flags).SetValue(objTarget, objValue);
            }
        }

        public static T Get<T>(object objTarget, string szName)
        {
            // Unlike Set, this reads fields only.
            return (T)objTarget.GetType().GetField(szName, Flags).GetValue(objTarget);
        }
    }

    /// <summary>
    /// A till: it sends framed requests to port 29000 and listens on its own port for the
    /// program's connection back, answering each framed message there with Answer's reply.
    /// </summary>
    public sealed class Till : IDisposable
    {
        public const int ServerPort = 29000;

        /// <summary>
        /// Each frame is STX, then the UTF-8 JSON, then EOT.
        /// </summary>
        public const char STX = (char)2;

        public const char EOT = (char)4;

        private readonly TcpListener m_objListener;

        /// <summary>
        /// Access is guarded by a lock on the list itself; callers read it through the Messages
        /// copy.
        /// </summary>
        private readonly List<string> m_arrMessages = new List<string>();

        /// <summary>
        /// These are kept so Dispose can close them.
        /// </summary>
        private readonly List<TcpClient> m_arrBackConnections = new List<TcpClient>();

        /// <summary>
        /// The till's answer to each message sent back to it; "{}" unless a test sets it.
        /// </summary>
        public Func<string, string> Answer = szMessage => "{}";

        public readonly int ListenPort;

        /// <summary>
        /// The default of 29001 matches the ListenPortNo that the tests send, so the program
        /// connects back here.
        /// </summary>
        public Till(int iListenPort = 29001)
        {
            ListenPort = iListenPort;
            m_objListener = new TcpListener(IPAddress.Loopback, iListenPort);
            m_objListener.Start();
            // Background threads do not keep the test host alive.
            new Thread(AcceptBackConnections) { IsBackground = true }.Start();
        }

        /// <summary>
        /// Every message that the program sent back to the till, in order.
        /// </summary>
        public List<string> Messages
        {
            get
            {
                lock (m_arrMessages)
                {
                    // Returning a copy lets callers scan it while new messages arrive.
                    return new List<string>(m_arrMessages);
                }
            }
        }

        private void AcceptBackConnections()
        {
            try
            {
                while (true)
                {
                    // This blocks until the program connects back; Stop in Dispose ends the loop
                    // through the caught exceptions.
                    TcpClient objClient = m_objListener.AcceptTcpClient();
                    lock (m_arrBackConnections)
                    {
                        m_arrBackConnections.Add(objClient);
                    }
                    // Each back connection gets its own thread, since one connection can carry
                    // several question-and-answer frames.
                    new Thread(() => AnswerBackConnection(objClient)) { IsBackground = true }.Start();
                }
            }
            catch (SocketException)
            {
            }
            catch (ObjectDisposedException)
            {
            }
        }

        private void AnswerBackConnection(TcpClient objClient)
        {
            NetworkStream objStream = objClient.GetStream();
            string szMessage;
            // Frames are read with no time limit until the program closes the connection or
            // Dispose closes the client.
            while ((szMessage = ReadFrame(objStream, Timeout.Infinite)) != null)
            {
                lock (m_arrMessages)
                {
                    // The message is recorded before the reply, so WaitFor sees it even if the
                    // write fails.
                    m_arrMessages.Add(szMessage);
                }
                try
                {
                    // Answer is read again for every message, so a test can change it between
                    // requests.
                    WriteFrame(objStream, Answer(szMessage));
                }
                catch (IOException)
                {
                    return;
                }
            }
        }

        /// <summary>
        /// Waits for a message back that contains every one of the texts, and returns it.
        /// </summary>
        public string WaitFor(int iTimeoutMs, params string[] arrTexts)
        {
            return WaitFor(iTimeoutMs, 0, arrTexts);
        }

        /// <summary>
        /// The same, among the messages from position iFrom on.
        /// </summary>
        public string WaitFor(int iTimeoutMs, int iFrom, params string[] arrTexts)
        {
            Stopwatch objWatch = Stopwatch.StartNew();
            do
            {
                List<string> arrMessages = Messages;
                // The scan runs from iFrom in arrival order and returns the first match, so an
                // earlier matching message wins over a later one.
                for (int i = iFrom; i < arrMessages.Count; i++)
                {
                    // Every text must appear in the same single message.
                    if (Array.TrueForAll(arrTexts, szText => arrMessages[i].Contains(szText)))
                    {
                        return arrMessages[i];
                    }
                }
                Thread.Sleep(50);
            } while (objWatch.ElapsedMilliseconds < iTimeoutMs);
            return null;
        }

        public Connection Connect()
        {
            return new Connection();
        }

        /// <summary>
        /// Sends one request on a new connection and returns the program's reply on it.
        /// </summary>
        public string Request(string szJson, int iTimeoutMs = 15000)
        {
            using (Connection objConnection = Connect())
            {
                return objConnection.Request(szJson, iTimeoutMs);
            }
        }

        public static void WriteFrame(Stream objStream, string szJson)
        {
            // STX and EOT are one byte each in UTF-8, so the reader can find them byte by byte.
            byte[] arrBytes = Encoding.UTF8.GetBytes(STX + szJson + EOT);
            objStream.Write(arrBytes, 0, arrBytes.Length);
        }

        /// <summary>
        /// The text between STX and EOT, or null when the connection closes or the time runs out.
        /// </summary>
        public static string ReadFrame(NetworkStream objStream, int iTimeoutMs)
        {
            List<byte> arrBytes = new List<byte>();
            // Timeout.Infinite, which is -1, means no limit.
            objStream.ReadTimeout = iTimeoutMs;
            try
            {
                int iByte;
                while ((iByte = objStream.ReadByte()) != -1)
                {
                    if (iByte == STX)
                    {
                        // An STX discards anything read before it, so stray bytes between frames
                        // are dropped.
                        arrBytes.Clear();
                    }
                    else if (iByte == EOT)
                    {
                        // Decoding waits until EOT, so a multi-byte character is never split.
                        return Encoding.UTF8.GetString(arrBytes.ToArray());
                    }
                    else
                    {
                        arrBytes.Add((byte)iByte);
                    }
                }
            }
            catch (IOException)
            {
            }
            catch (ObjectDisposedException)
            {
            }
            // The result is null when the stream ends before an EOT or when the read times out,
            // which surfaces as an IOException.
            return null;
        }

        public static bool CanConnect()
        {
            try
            {
                using (TcpClient objClient = new TcpClient())
                {
                    // The connection is only a probe and is closed at once by the using block.
                    objClient.Connect(IPAddress.Loopback, ServerPort);
                    return true;
                }
            }
            catch (SocketException)
            {
                return false;
            }
        }

        public static bool WaitForServer(int iTimeoutMs)
        {
            Stopwatch objWatch = Stopwatch.StartNew();
            while (!CanConnect())
            {
                if (objWatch.ElapsedMilliseconds > iTimeoutMs)
                {
                    return false;
                }
                Thread.Sleep(200);
            }
            return true;
        }

        public static bool WaitForServerGone(int iTimeoutMs)
        {
            Stopwatch objWatch = Stopwatch.StartNew();
            while (CanConnect())
            {
                if (objWatch.ElapsedMilliseconds > iTimeoutMs)
                {
                    return false;
                }
                Thread.Sleep(200);
            }
            return true;
        }

        public void Dispose()
        {
            m_objListener.Stop();
            lock (m_arrBackConnections)
            {
                // Closing the back connections ends their blocked reads, so their threads stop.
                m_arrBackConnections.ForEach(objClient => objClient.Close());
            }
        }

        /// <summary>
        /// One connection from the till to the program's port 29000.
        /// </summary>
        public sealed class Connection : IDisposable
        {
            private readonly TcpClient m_objClient = new TcpClient();

            public Connection()
            {
                // The constructor connects at once and throws SocketException if nothing is
                // listening.
                m_objClient.Connect(IPAddress.Loopback, ServerPort);
            }

            public void Send(string szJson)
            {
                WriteFrame(m_objClient.GetStream(), szJson);
            }

            public string Read(int iTimeoutMs = 15000)
            {
                return ReadFrame(m_objClient.GetStream(), iTimeoutMs);
            }

            public string Request(string szJson, int iTimeoutMs = 15000)
            {
                Send(szJson);
                return Read(iTimeoutMs);
            }

            /// <summary>
            /// True once the program has closed this connection.
            /// </summary>
            public bool WaitClosed(int iTimeoutMs = 15000)
            {
                NetworkStream objStream = m_objClient.GetStream();
                objStream.ReadTimeout = iTimeoutMs;
                try
                {
                    // Any bytes still to come, such as an unread reply, are discarded until the
                    // end of the stream.
                    while (objStream.ReadByte() != -1)
                    {
                    }
                    return true;
                }
                catch (IOException ex)
                {
                    // A timeout means the connection is still open; any other socket error, such
                    // as a reset, counts as closed.
                    return !(ex.InnerException is SocketException objSocketException && objSocketException.SocketErrorCode == SocketError.TimedOut);
                }
            }

            public void Dispose()
            {
                m_objClient.Close();
            }
        }
    }
}
