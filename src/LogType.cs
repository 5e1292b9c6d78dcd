/*
 * Writes timestamped log lines to daily text files in a LogFiles folder under an application path,
 * with one file family per log category, and can also send a message as a UDP datagram. Log is the
 * entry point: it drops empty input, then under m_objLock builds a dated file name from the
 * category table and appends one pipe-separated line. The category table in m_arrLogFiles is
 * filled on first use by InitLogFiles, which the constructor, ClearOldLogFiles and GetLogFileName
 * each call first. ClearOldLogFiles uses the same table to build wildcard patterns that match each
 * category's dated files. The nested cLogToIP class sends under its own lock, m_objIPLock, so it
 * does not wait on file writes.
 */
using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Net.Sockets;

namespace EFTConnectV3
{
    public class LogType
    {
       
        /// <summary>
        /// Static, so one value is shared across the process; it starts empty.
        /// </summary>
        private static string m_szLogToIP =  string.Empty;

        public static string LogToIP
        {
            get { return m_szLogToIP; }
            set { m_szLogToIP = value; }
        }
        
                   
        /// <summary>
        /// Makes sure the LogFiles folder exists. Then, for each registered category, it passes a
        /// pattern such as *Psdk.Log, which matches every dated file of that category, to
        /// Utilities.DeleteFilesFromFolder together with the value 40. szAppPath must end with a
        /// path separator, since folder names are appended to it directly.
        /// </summary>
        public static void ClearOldLogFiles(string szAppPath)
        {
            string szFileName;
            LogFileType oLogFile;

            Utilities.CreateFolder(szAppPath + "LogFiles");
            InitLogFiles();                        
            foreach (DictionaryEntry de in m_arrLogFiles) 
            {
                oLogFile = (LogFileType)de.Value;
                szFileName = "*" + oLogFile.FileName + ".Log";
                Utilities.DeleteFilesFromFolder(szAppPath + "LogFiles\\", szFileName, 40);
            }
        }

        
        private static byte[] ConvertStringToByteArray(string stringToConvert)
        {
            // ASCII encoding turns any character outside the 7-bit range into '?', so non-ASCII
            // text is changed before sending.
            return (new System.Text.ASCIIEncoding()).GetBytes(stringToConvert);
        }
        
       
        /// <summary>
        /// Returns the table's name for the category, or an empty string for a category not in the
        /// table, such as eNONE; the file name is then just the date plus .Log.
        /// </summary>
        private static string GetLogFileName(eLogType eLogFile)
        {
            LogFileType oLogFileType = null;
            
            // This runs inside Log's lock on m_objLock, and InitLogFiles takes the same lock
            // again; that works because C# monitors are reentrant on the same thread.
            InitLogFiles();
            if (m_arrLogFiles.ContainsKey(eLogFile))
            {
                oLogFileType = (LogFileType)m_arrLogFiles[eLogFile];
            }

            if (oLogFileType != null)
            {
                return oLogFileType.FileName;
            }
            return string.Empty;
        }

        
        private static void LogFileItem(string szAppPath, DateTime dtDate, string szMessage, eLogType eLogFile)
        {
            string szLogFileName;
            string szLogData = string.Empty;
            int iThreadID;
            StreamWriter oLogStream = null;

        
            // Year, zero-padded month and day, then the category name: month 3, day 9 of the Psdk
            // category gives a name ending in 0309Psdk.Log. The result is one file per category
            // per day, and the names sort by date.
            szLogFileName = dtDate.Year.ToString() + dtDate.Month.ToString().PadLeft(2, '0') + dtDate.Day.ToString().PadLeft(2, '0') + GetLogFileName(eLogFile) + ".Log";
            iThreadID = Environment.CurrentManagedThreadId;            
            try
            {                
                // Opens in append mode and creates the file if it is absent. If the folder is
                // missing or the file can't be opened, the writer stays null and the entry is
                // dropped without an error.
                oLogStream = new StreamWriter(szAppPath + "LogFiles\\" + szLogFileName, true, System.Text.Encoding.Default);
            }
            catch (Exception)
            {
                oLogStream = null;
            }

            if (oLogStream != null)
            {
                using (oLogStream)
                {
                    // The line has four pipe-separated fields: the short date in the current
                    // culture, the time, the thread id and the message.
                    szLogData = szLogData + dtDate.ToShortDateString() + "|";
                    // Each time part is zero-padded, and milliseconds are padded to four digits,
                    // so 7 ms prints as 0007.
                    szLogData = szLogData + dtDate.Hour.ToString().PadLeft(2, '0') + ":" + dtDate.Minute.ToString().PadLeft(2, '0') + ":" + dtDate.Second.ToString().PadLeft(2, '0') + "." + dtDate.Millisecond.ToString().PadLeft(4, '0') + "|";
                    // The managed thread id is padded to ten digits, so thread 12 prints as
                    // 0000000012 and the field keeps a fixed width.
                    szLogData = szLogData + iThreadID.ToString().PadLeft(10, '0') + "|";                    
                    szLogData = szLogData + szMessage;
                  
                    try
                    {
                        oLogStream.WriteLine(szLogData);
                    }
                    catch (Exception)
                    {
                    }
                }
                if (oLogStream != null)
                {
                    oLogStream.Close();
                    oLogStream.Dispose();
                    oLogStream = null;
                }
            }
        }

        
        /// <summary>
        /// Returns silently for eNONE, for a null or empty path, or for a null or empty message. It
        /// also swallows any failure, so logging never throws to the caller.
        /// </summary>
        public static void Log(string szAppPath, eLogType eLogFile, string szMessage)
        {
            DateTime dtNow;

            if (eLogFile == eLogType.eNONE)
            {
                return;
            }
            if (szAppPath == null || szAppPath.Length == 0)
            {
                return;
            }
            if (szMessage == null || szMessage.Length == 0)
            {
                return;
            }
            // The time is read before waiting on the lock, so the stamp records when Log was
            // called, not when the line was written.
            dtNow = DateTime.Now;
            // m_objLock lets only one thread at a time write, so threads of this process never
            // open a log file at the same time.
            lock (m_objLock)
            {
                try
                {
                    LogFileItem(szAppPath, dtNow, szMessage, eLogFile);
                }
                catch (Exception)
                {
                }
            }
            
        }

        /// <summary>
        /// Maps each eLogType to its LogFileType. It stays empty until InitLogFiles fills it.
        /// </summary>
        private static Hashtable m_arrLogFiles = new Hashtable();
       
        private static void AddLogFile(string szFileName, eLogType eType)
        {
            // Hashtable.Add throws on a duplicate key, so this check means a repeated registration
            // keeps the first name.
            if (!m_arrLogFiles.ContainsKey(eType))
            {
                m_arrLogFiles.Add(eType, new LogFileType(szFileName, eType));
            }
        }

        /// <summary>
        /// This fills the table only when it is empty, so repeated calls from the constructor,
        /// ClearOldLogFiles and GetLogFileName are harmless. It fills the table under m_objLock, so
        /// two first calls at once can't both add.
        /// </summary>
        public static void InitLogFiles()
        {
            lock (m_objLock)
            {
                if (m_arrLogFiles.Count == 0)
                {
                    AddLogFile("EFTConnectV3", eLogType.eEFTConnectV3);
                    AddLogFile("Psdk", eLogType.ePsdk);
                }
            }
        }

        /// <summary>
        /// Instances hold no state of their own; the constructor only makes sure the shared
        /// category table is filled.
        /// </summary>
        public LogType()
        {
            InitLogFiles();
        }


        /// <summary>
        /// Stored as a byte. eNONE makes Log do nothing, and any other value needs an entry in
        /// InitLogFiles to get a file name.
        /// </summary>
        public enum eLogType : byte
        {

            eNONE = 0,

            eEFTConnectV3 = 1,

            ePsdk = 2,
            
        };


        /// <summary>
        /// Pairs a category's base file name with its enum value.
        /// </summary>
        private class LogFileType
        {
            
            private string m_szFileName;
            private eLogType m_eLogID;

            public string FileName
            {
                get
                {
                    // Returns empty instead of null so callers can concatenate the name directly.
                    if (m_szFileName == null)
                    {
                        return string.Empty;
                    }
                    return m_szFileName;
                }
            }
           
            public LogFileType(string szFileName, eLogType eLogfileType)
            {
                m_szFileName = szFileName;
                m_eLogID = eLogfileType;                
            }

        }
            


        private static readonly object m_objLock = new object();

        private static readonly object m_objIPLock = new object();

        
        /// <summary>
        /// Holds one message and a target IP address; Start sends it once as a UDP datagram,
        /// synchronously on the calling thread.
        /// </summary>
        private class cLogToIP
        {
            private string m_szMessage;
            private string m_szIP;

          
            /// <summary>
            /// Encodes the text as ASCII, opens an IPv4 UDP socket with two-second send and receive
            /// timeouts, and sends the whole buffer to port 6000 of the given address. Each step
            /// that fails sets its value to null or -99 and skips the rest, so the method returns
            /// true only when SendTo reports more than zero bytes.
            /// </summary>
            private bool DataTransmit(string szText, string IP)
            {
                int iReturn;
                int iBytesSent = 0;
                IPEndPoint endSend;

                int iPort = 6000;
                byte[] sendbuf;
                Socket sock;
                int iRetries = 6001;

               
                try
                {
                    sendbuf = ConvertStringToByteArray(szText);
                }
                catch (Exception)
                {
                    sendbuf = null;
                }

                if (sendbuf != null)
                {
                    try
                    {
                        sock = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);
                        sock.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 2000);
                        sock.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 2000);
                    }
                    catch (Exception)
                    {
                        sock = null;
                    }
                    if (sock != null)
                    {
                       
                        if (iRetries > 0)
                        {
                            sock.EnableBroadcast = true;
                            sock.SendBufferSize = 65010;
                            sock.ReceiveBufferSize = 65010;
                            try
                            {
                                // IPAddress.Parse throws on text that isn't an address, such as a
                                // host name or an empty string; in that case nothing is sent.
                                endSend = new IPEndPoint(IPAddress.Parse(IP), iPort);
                            }
                            catch (Exception)
                            {
                                endSend = null;
                            }
                            if (endSend != null)
                            {
                                try
                                {
                                    iReturn = sock.SendTo(sendbuf, 0, sendbuf.Length, SocketFlags.None, endSend);
                                }
                                catch (Exception)
                                {
                                    iReturn = -99;
                                }
                                
                                if (iReturn > 0)
                                {
                                    iBytesSent = iBytesSent + iReturn;
                                }
                            }
                        }
                        try
                        {
                            // The socket is closed whether or not the send worked.
                            sock.Close();
                        }
                        catch (Exception)
                        {
                            
                        }
                        
                        
                    }
                }

                if (iBytesSent > 0)
                {
                    return true;
                }
                return false;
              
            }

            public void Start()
            {
                DoWork();
            }

          
            private void DoWork()
            {
                // m_objIPLock lets only one send run at a time across all instances, and it is
                // separate from the file lock.
                lock (m_objIPLock)
                {
                    try
                    {

                        DataTransmit(m_szMessage, m_szIP);
                        
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            public cLogToIP(string szMessage, string szIP)
            {
                m_szMessage = szMessage;
                m_szIP = szIP;
            }
          
        };
    };
};
