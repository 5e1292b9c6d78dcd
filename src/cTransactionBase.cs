/*
 * Handles the terminal side of a conversation with a POS. A request arrives on a server
 * connection, ProcessPosRequest parses its JSON, and Connect opens a second, outbound TCPClientEx
 * back to the requesting POS's IP on the ListenPortNo that the request named. Instructions,
 * receipts, print data and results then go over that outbound client as STX-framed, EOT-terminated
 * UTF-8 JSON, and each send waits for a reply framed the same way. Immediate answers go back on
 * the inbound connection through SendClientResponse. The outbound client is shared state that
 * Connect reuses while it is connected and that RespondError and CloseClient drop, so any send
 * must come after Connect and before CloseClient.
 */
using System;
using Microsoft.VisualBasic.CompilerServices;
using System.Collections.Generic;

namespace EFTConnectV3
{
    /// <summary>
    /// Each instance owns at most one outbound reply client at a time. ProcessPosRequest is
    /// virtual, and this base version answers every transaction request with an unknown-device
    /// error, so device-specific behaviour belongs in an override.
    /// </summary>
    public class cTransactionBase
    {

        // Object For Client End Comms

        public string m_szAppPath = "";

        /// <summary>
        /// The single outbound connection back to the POS. Connect creates or replaces it,
        /// CloseClient swaps it to null, and every send method checks it for null before use.
        /// </summary>
        private TCPClientEx m_objTCPClient;
        /// <summary>
        /// Holds the outcome of the most recent Connect attempt rather than a live reading of the
        /// socket. CloseClient resets it to false.
        /// </summary>
        private bool m_bClientConnected;

        // Enumerations

        public enum eInstructionType
        {
            /// <summary>
            /// These integers are written into the "Message" field of outgoing JSON, so they are
            /// the wire values the POS switches on and must not be renumbered.
            /// </summary>
            DisplayMessage = 0,
            AskQuestion = 1,
            GetValue = 2,
            PrintData = 3,
            DisplayMessageWithOkButton = 4,
            TransactionSent = 9991,
            TransactionProcessed = 9992,
            PATEnquiry = 9993,
            ShowButtonPrompt = 9994,
            CardPresented = 9995,
            ReceiptData = 9997,
            ReportResult = 9998,
            /// <summary>
            /// Also used for error replies in RespondError.
            /// </summary>
            TransactionResult = 9999
        }

        /// <summary>
        /// Cast to int and sent as the "ValueType" field by the long SendMessage overload.
        /// </summary>
        public enum eSagePayGetValueType
        {
            Numeric = 0,
            AlphaNumeric = 1,
            Currency = 2
        }

        public enum eCommsType
        {
            eNone = 0,
            eSerial = 1,
            eTCPIP = 2
        }

        public enum eEFTReportTypes
        {
            eNONE = 0,
            eZReport = 1,
            eXReport = 2,
            eTransReport = 3,
            eQReport = 5,
            eLastPrintedReport = 10,
            eStoredOffLineTransactions = 11,
            eProductList = 100,
            eReprintsCustomerReceipt = 101,
            eReprintsMerchantReceipt = 102,
            ePrintsSystemInformationReport = 103,
            eLiveStore = 201,
            eSessionReport = 202,
            eSummarySettlementReport = 203,
            eDetailedSettlementReport = 204,
            eTMSCall = 3000,
            eCloseBatch = 3001,
            eReconciliation = 4001,
            eConnectionTest = 4002,
            eTransactionAnalysis = 4003,
            eTransactionDCCAnalysis = 4004,
            eLocalTotalReport = 5001,
            eLocalDetailReport = 5002,
            eLocalFailedReport = 5003
        }

        public enum enumChipPinMode
        {
            eTransaction = 0,
            eSendOffLineTransactions = 1,
            eEFTReport = 2,
            eOciusSetOffLineMode = 3,
            eOciusCheckForUpdate = 4,
            eSendZCode = 5,
            eGetCardDetails = 6,
            eGetTokenWithValue = 7,
            eGetEFTInfo = 8,
            eGetTokenVerificationOnly = 9,
            eLogout = 10,
            eReprintEFTReceipt = 11,
            eIncrementPreAuth = 12
        }

        public enum eSagePayTransType
        {
            INT_TT_SALE = 0,
            INT_TT_REFUND = 1,
            INT_TT_PREAUTH = 2,
            INT_TT_FINALAUTH = 3,
            INT_TT_PREAUTHPARTIAL = 4,
            INT_TT_FINALAUTHADVISE = 5,
            INT_TT_SALEWITHCASH = 6,
            INT_TT_ACCOUNTVERIFCATION = 7
        }

        public enum eEFTSystem
        {
            eNONE = 0,
            eSagem = 1,
            eOciusForPCScreenLess = 2,
            eOciusDirectLink = 3,
            eWorldPay = 4,
            eOciusDirectLinkRS232 = 5,
            eSentinalScreenLess = 6,
            eIngenico = 7,
            ePaymentSenseV1 = 9,
            eOciusPaymentApplication = 10,
            eVerifonePoint = 11,
            ePaymentSenseConnect = 12,
            eWorldPayHospitality = 13,
            eSagePay = 14,
            eService = 15,
            eSagePayDirect = 16,
            eOciusEngagePAT = 17,
            ePAX = 18,
            eAdyen = 19,
            eGlobalPayPAC = 20,
            eGuestPay = 21,
            eDoJoAPI = 22,
            eVerifonePsdk = 23 //V3 Only
        }

        public enum eEFTPrinting
        {
            ePOS = 0,
            ePDQ = 1
        }

        // Constructor

        public cTransactionBase()
        {

        }

        // Comms Constants

        public const int ENQ = 0x5;
        /// <summary>
        /// Only STX and EOT are used in the code shown here. Every frame is STX, then the JSON
        /// text, then EOT, and the same two bytes are passed to SendAndGetReply to delimit the
        /// reply.
        /// </summary>
        public const int ACK = 0x6;
        public const int NAK = 0x15;
        public const int STX = 0x2;
        public const int ETX = 0x3;
        public const int EOT = 0x4;

        // Comms Objects

        public static void SendClientResponse(ref TcpServerEx.TCPServerEventArgs e, string szJson)
        {
            // Static, and it writes on the inbound connection held by e rather than on
            // m_objTCPClient. It therefore still reaches the POS when the connect-back has failed.
            e.Client.Send(((char)STX).ToString() + szJson + ((char)EOT).ToString());
        }

        /// <summary>
        /// Sends an already-built JSON body with a timeout argument of 300. With no client it
        /// returns null instead of an error result, so callers must null-check before reading the
        /// result.
        /// </summary>
        public TCPClientEx.cGetPacketResult SendMessage(string szJSON)
        {
            TCPClientEx.cGetPacketResult objGetPacketResult = null;

            if (m_objTCPClient != null)
            {
                // Send Message

                objGetPacketResult = m_objTCPClient.SendAndGetReply(((char)STX).ToString() + szJSON + ((char)EOT).ToString(), 300, STX, EOT, TcpServerEx.eEncodingMethod.eUTF8);
            }

            return objGetPacketResult;
        }

        /// <summary>
        /// Builds one instruction object from the arguments and waits iTimeout for the POS's reply.
        /// Booleans go through Conversions.ToString, and enums are sent as their integer values.
        /// </summary>
        public TCPClientEx.cGetPacketResult SendMessage(eInstructionType eMsgType, string szResponseMessage, bool bReturnValue, string szMessage1, string szMessage2, string szMessage3, string szMessage4, bool bclearbuttons, string szItemData, string szterminalip, int ieftNo, int iTimeout, eSagePayGetValueType eValueType)
        {
            TCPClientEx.cGetPacketResult objGetPacketResult = null;
            string szJSON = string.Empty;

            szJSON += "{";
            szJSON += Utilities.AddJSONField("Message", ((int)eMsgType).ToString(), false, true);
            szJSON += Utilities.AddJSONField("Message1", szMessage1, true, true);
            szJSON += Utilities.AddJSONField("Message2", szMessage2, true, true);
            szJSON += Utilities.AddJSONField("Message3", szMessage3, true, true);
            szJSON += Utilities.AddJSONField("Message4", szMessage4, true, true);
            szJSON += Utilities.AddJSONField("itemdata", szItemData, true, true);
            szJSON += Utilities.AddJSONField("ResponseMessage", szResponseMessage, true, true);
            szJSON += Utilities.AddJSONField("returnValue", Conversions.ToString(bReturnValue), false, true);
            szJSON += Utilities.AddJSONField("clearbuttons", Conversions.ToString(bclearbuttons), false, true);
            szJSON += Utilities.AddJSONField("terminalip", szterminalip, true, true);
            szJSON += Utilities.AddJSONField("ValueType", ((int)eValueType).ToString(), false, true);
            // The last field is the only one given false as the fourth argument, and each JSON
            // builder in this class follows that pattern. If a field is appended, that flag must
            // move to the new last field.
            szJSON += Utilities.AddJSONField("eftno", ieftNo.ToString(), false, false);
            szJSON += "}";

            if (m_objTCPClient != null)
            {
                // Debug

                LogType.Log(m_szAppPath, LogType.eLogType.eEFTConnectV3, "About to send message: " + szJSON);

                // Send Message

                objGetPacketResult = m_objTCPClient.SendAndGetReply(((char)STX).ToString() + szJSON + ((char)EOT).ToString(), iTimeout, STX, EOT, TcpServerEx.eEncodingMethod.eUTF8);

                // Only the result's error flag decides which log line is written. The result is
                // returned unchanged either way, and the caller must inspect m_bError itself.
                if (objGetPacketResult.m_bError)
                {

                    LogType.Log(m_szAppPath, LogType.eLogType.eEFTConnectV3, "Send error: " + objGetPacketResult.m_szError);
                }
                else
                {

                    LogType.Log(m_szAppPath, LogType.eLogType.eEFTConnectV3, "Send OK Got: " + objGetPacketResult.Data);
                }
            }
            else
            {
                // Unlike the other senders, this overload never returns null when no client
                // exists. It builds a result marked as an error with the text "Not Connected", so
                // callers can treat a missing connection like any other send failure.
                objGetPacketResult = new TCPClientEx.cGetPacketResult(STX, EOT, TcpServerEx.eEncodingMethod.eUTF8);
                objGetPacketResult.m_bError = true;
                objGetPacketResult.m_szError = "Not Connected";
                LogType.Log(m_szAppPath, LogType.eLogType.eEFTConnectV3, "Send error: " + objGetPacketResult.m_szError);
            }

            return objGetPacketResult;
        }

        /// <summary>
        /// Sends a report as a single ReceiptData instruction. szReportData goes into the last
        /// field as it is, with no per-line encoding. This method returns null when there is no
        /// client.
        /// </summary>
        public TCPClientEx.cGetPacketResult SendReceiptMessage(string szReportData, string szType, string szTerminalIp, int iEftNo, bool bPromptForType)
        {
            TCPClientEx.cGetPacketResult objGetPacketResult = null;
            string szJSON;
            eInstructionType eMsgType = eInstructionType.ReceiptData;

            szJSON = string.Empty;

            szJSON += "{";
            szJSON += Utilities.AddJSONField("Message", ((int)eMsgType).ToString(), false, true);
            szJSON += Utilities.AddJSONField("PromptForType", Conversions.ToString(bPromptForType), false, true);
            szJSON += Utilities.AddJSONField("type", szType, true, true);
            szJSON += Utilities.AddJSONField("TerminalIp", szTerminalIp, true, true);
            szJSON += Utilities.AddJSONField("EftNo", iEftNo.ToString(), false, true);
            szJSON += Utilities.AddJSONField("ReportData", szReportData, true, false);
            szJSON += "}";

            if (m_objTCPClient != null)
            {

                // Send Message
                objGetPacketResult = m_objTCPClient.SendAndGetReply(((char)STX).ToString() + szJSON + ((char)EOT).ToString(), 300, STX, EOT, TcpServerEx.eEncodingMethod.eUTF8);
            }

            return objGetPacketResult;
        }

        /// <summary>
        /// Describes one formatted print line. SendPrintDataMessage serialises each record through
        /// SendString.
        /// </summary>
        public class ReceiptDataRec
        {
            public enum eJustify
            {
                eNone = 0,
                eLeft = 1,
                eRight = 2,
                eCentre = 3
            }

            public enum eLineType
            {
                /// <summary>
                /// eText is the only line type defined here, so every record currently sends
                /// lineType 0.
                /// </summary>
                eText = 0
            }

            public string m_szText;
            public bool m_bBold;
            public bool m_bDblWidth;
            public bool m_bDblHeight;
            public bool m_bUnderLine;
            public eLineType m_eLineType;
            public eJustify m_eJustification;
            public string SendString { 
                get 
                { 
                    // Produces one self-contained JSON object per line, with the justification and
                    // style flags ahead of the text. Integers come from the enums, and the
                    // booleans come from Conversions.ToString.
                    return "" + "{" + 
                    Utilities.AddJSONField("lineType", ((int)m_eLineType).ToString(), false, true) +
                    Utilities.AddJSONField("justification", ((int)m_eJustification).ToString(), false, true) +
                    Utilities.AddJSONField("IsBold", Conversions.ToString(m_bBold), false, true) +
                    Utilities.AddJSONField("IsDblWidth", Conversions.ToString(m_bDblWidth), false, true) +
                    Utilities.AddJSONField("IsDblHeight", Conversions.ToString(m_bDblHeight), false, true) +
                    Utilities.AddJSONField("IsUnderLine", Conversions.ToString(m_bUnderLine), false, true) +
                    Utilities.AddJSONField("lineText", m_szText, true, false) +
                    "}";
                } 
            }
        }

        /// <summary>
        /// Sends a list of formatted lines as one PrintData instruction. The "v2" flag set to true
        /// marks the line-by-line Base64 layout built below, as distinct from SendReceiptMessage's
        /// single raw string. This method returns null when there is no client.
        /// </summary>
        public TCPClientEx.cGetPacketResult SendPrintDataMessage(List<ReceiptDataRec> arrLines, string szType, string szTerminalIp, int iEftNo, bool bPromptForType)
        {
            TCPClientEx.cGetPacketResult objGetPacketResult = null;
            string szJSON;
            eInstructionType eMsgType = eInstructionType.PrintData;
            string szPrintData = "";

            

            // Each line's JSON is Base64-encoded and the lines are joined with CRLF, with no
            // separator before the first line. For example, two records give "A\r\nB", where A and
            // B are their encoded objects, and an empty list sends an empty PrintData string.
            foreach (ReceiptDataRec rec in arrLines)
            {
                if (szPrintData.Length > 0)
                {
                    szPrintData += "\r\n";
                }
                szPrintData += Utilities.ToBase64String(rec.SendString);
            }

            szJSON = string.Empty;

            szJSON += "{";
            szJSON += Utilities.AddJSONField("Message", ((int)eMsgType).ToString(), false, true);
            szJSON += Utilities.AddJSONField("PromptForType", Conversions.ToString(bPromptForType), false, true);
            szJSON += Utilities.AddJSONField("type", szType, true, true);
            szJSON += Utilities.AddJSONField("TerminalIp", szTerminalIp, true, true);
            szJSON += Utilities.AddJSONField("EftNo", iEftNo.ToString(), false, true);
            szJSON += Utilities.AddJSONField("v2", Conversions.ToString(true), false, true);
            szJSON += Utilities.AddJSONField("PrintData", szPrintData, true, false);
            szJSON += "}";

            if (m_objTCPClient != null)
            {
                // Send Message
                objGetPacketResult = m_objTCPClient.SendAndGetReply(((char)STX).ToString() + szJSON + ((char)EOT).ToString(), 300, STX, EOT, TcpServerEx.eEncodingMethod.eUTF8);
            }

            return objGetPacketResult;
        }

        public void Connect(ref TcpServerEx.TCPServerEventArgs e, int iPortNo)
        {
            // Any port below 1, including 0 from a request that has no ListenPortNo field to read,
            // falls back to 29001.
            if (iPortNo < 1)
            {
                iPortNo = 29001;
            }

            // Create The Reply TCP Connection

            if (m_objTCPClient == null)
            {
                // Create Object

                m_objTCPClient = new TCPClientEx();

                // Connect To It

                TCPClientEx.ConnectResult objConnectResult = m_objTCPClient.Connect(e.ClientIP, iPortNo);

                // The flag takes the client's Connected state only when the connect call reports
                // no error, and is forced to false otherwise.
                if (!objConnectResult.m_bError)
                {
                    m_bClientConnected = m_objTCPClient.Connected;
                }
                else
                {
                    m_bClientConnected = false;
                }

                // Debug

                LogType.Log(m_szAppPath, LogType.eLogType.eEFTConnectV3, "Connect Back To Pos on: " + e.ClientIP + " ClientConnected: " + m_bClientConnected.ToString());
            }
            else if (!m_objTCPClient.Connected)
            {
                // A client that exists but has dropped is closed and disposed before being
                // replaced, so the old socket is not left open. A client that is still connected
                // is kept and reused, and the port and IP passed in on this call are then ignored.
                CloseClient();

                // Create Object

                m_objTCPClient = new TCPClientEx();

                // Connect To It

                TCPClientEx.ConnectResult objConnectResult = m_objTCPClient.Connect(e.ClientIP, iPortNo);

                if (!objConnectResult.m_bError)
                {
                    m_bClientConnected = m_objTCPClient.Connected;
                }
                else
                {
                    m_bClientConnected = false;
                }

                // Debug

                LogType.Log(m_szAppPath, LogType.eLogType.eEFTConnectV3, "Connect Back To Pos on: " + e.ClientIP + " ClientConnected: " + m_bClientConnected.ToString());
            }
        }

        /// <summary>
        /// Ignores e and only releases the outbound client.
        /// </summary>
        public void Disconnect(ref TcpServerEx.TCPServerEventArgs e)
        {
            CloseClient();
        }

        /// <summary>
        /// Reflects the last connect attempt or close, not a fresh check of the socket.
        /// </summary>
        public bool ClientConnected
        {
            get
            {
                return m_bClientConnected;
            }
        }

        /// <summary>
        /// Reports an exception to the POS as an error object. The outbound client is connected
        /// first, but the error itself travels on the inbound connection through
        /// SendClientResponse.
        /// </summary>
        public void SendException(ref TcpServerEx.TCPServerEventArgs e, TcpServerEx objServer, Exception ex)
        {
            SimpleJSONRead objParse = new SimpleJSONRead(e.Message);

            string szJson = string.Empty;
            int iEftNo = objParse.get_GetInteger("eftno");
            int iListenPort = objParse.get_GetInteger("ListenPortNo");
            // Try And Connect Back

            string szErrorMessage = ex.Message.Replace("\\", "\\\\");

            // ListenPortNo is read from the failed request's own JSON, and a missing value falls
            // through to Connect's default port.
            Connect(ref e, iListenPort);

            // Send Response

            szJson += "{";
            // The string "true" is passed with the quoting flag false, so error stays a JSON
            // boolean. The message is the only string field.
            szJson += Utilities.AddJSONField("error", "true", false, true);
            szJson += Utilities.AddJSONField("message", szErrorMessage, true, false);
            szJson += "}";

            SendClientResponse(ref e, szJson);
        }

        // Instruction Handlers

        public virtual void ProcessPosRequest(ref TcpServerEx.TCPServerEventArgs e, TcpServerEx objServer)
        {
            // Case matters on both sides here. Field names are read as eftno, messagetype,
            // TerminalIP and ListenPortNo, but the messagetype value is lower-cased before the
            // switch, so "StartTransaction" and "starttransaction" match alike.
            SimpleJSONRead objParse = new SimpleJSONRead(e.Message);

            string szJson = string.Empty;
            int iEftNo = objParse.get_GetInteger("eftno");
            string szProcessType = objParse.get_GetString("messagetype");
            string szIpAddress = objParse.get_GetString("TerminalIP");

            // Connects back before the message type is examined. Every branch needs the outbound
            // client, and the error path sends over it before closing it.
            Connect(ref e, objParse.get_GetInteger("ListenPortNo"));

            switch (szProcessType.ToLower())
            {

                case "status":
                    {
                        szJson = "";
                        szJson += "{";
                        // The base class never reports a connected device. Overrides that talk to
                        // a real terminal are expected to answer status themselves.
                        szJson += Utilities.AddJSONField("connected", Conversions.ToString(false), true, false);
                        szJson += "}";

                        SendClientResponse(ref e, szJson);

                        break;
                    }

                case "starttransaction":
                    {
                        szJson = string.Empty;

                        szJson += "{";

                        szJson += Utilities.AddJSONField("status", "ProcessStarted", true, false);

                        szJson += "}";

                        // The POS first gets an immediate "ProcessStarted" reply on the inbound
                        // connection. The base class then has no device to run the transaction on,
                        // so it follows with the error result over the outbound client.
                        SendClientResponse(ref e, szJson);
                        RespondError("Unknown Device Type", ref e, ref szIpAddress, iEftNo);

                        break;
                    }

                default:
                    {
                        RespondError("Unknown Device Type", ref e, ref szIpAddress, iEftNo);
                        break;
                    }
            }
        }

        /// <summary>
        /// Sends a TransactionResult whose returnValue is false, which is how errors are reported.
        /// It then clears ReplyData and sets Disconnect on e so the inbound connection gets no
        /// further reply, and closes the outbound client.
        /// </summary>
        private void RespondError(string ResponseMessage1, ref TcpServerEx.TCPServerEventArgs e, ref string szTerminalIp, int iEftNo)
        {

            string json = string.Empty;

            json += "{";

            json += Utilities.AddJSONField("Message", ((int)eInstructionType.TransactionResult).ToString(), false, true);  // Error
            json += Utilities.AddJSONField("ResponseMessage1", ResponseMessage1, true, true);
            json += Utilities.AddJSONField("TerminalIp", szTerminalIp, true, true);
            json += Utilities.AddJSONField("EftNo", iEftNo.ToString(), false, true);
            json += Utilities.AddJSONField("returnValue", "false", false, false);

            json += "}";

            // This send must come before CloseClient, because CloseClient nulls m_objTCPClient and
            // SendMessage would then send nothing and return null. The reply result is not
            // examined.
            SendMessage(json);
            e.ReplyData = string.Empty;
            e.Disconnect = true;

            CloseClient();
        }

        /// <summary>
        /// The client is taken out of the field in one step, so that when two threads call this at
        /// once only one of them closes and disposes it, and Connect's null check and the sends'
        /// null checks see it as gone. m_bClientConnected is reset alongside it.
        /// </summary>
        public void CloseClient()
        {
            // Reads and clears the field in one atomic step, so only one caller ever sees the
            // non-null client.
            TCPClientEx objClient = System.Threading.Interlocked.Exchange(ref m_objTCPClient, null);
            if (objClient != null)
            {
                objClient.Close();
                objClient.Dispose();
                m_bClientConnected = false;
            }
        }
    }
    // End Class

}
// End Namespace
