/*
 * Connects JSON requests from a point-of-sale client, which arrive through a TCP server, to a PAX
 * payment terminal driven by the POSLink library over serial or TCP/IP. ProcessPosRequest
 * dispatches on "messagetype". A "status" message stores the terminal, comms and receipt settings
 * in fields, and later "starttransaction" and "startreport" messages read those fields to build a
 * fresh PosLink with a CommSetting and a payment or report request. Each start message is answered
 * at once, and the blocking terminal call then runs on a worker thread that sends the outcome back
 * as a JSON message and closes the client. During a payment, a second thread polls the terminal's
 * reported status for as long as m_bProcessing stays set.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using POSLink;
using System;
using System.Collections;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;


namespace EFTConnectV3
{
    /// <summary>
    /// Pax Transaction for Serial and TCPIP
    /// </summary>
    public class cPAXTransaction : cTransactionBase
    {
        /// <summary>
        /// Integer codes read from the "transactionType" field. ProcessPAXTransaction maps only
        /// INT_TT_SALE (credit SALE) and INT_TT_REFUND (credit RETURN) onto the payment request.
        /// </summary>
        public enum eTransType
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

        /// <summary>
        /// Codes cast from PosLink.GetReportedStatus during a payment. Nostatus is the local value
        /// used before any code has been read and whenever reading throws; GetStatus turns each
        /// change between these values into a display message.
        /// </summary>
        public enum ePAXStatus
        {
            Nostatus  = -1,
            ReadyForCardInput = 0,
            ReadyForPINEntry = 1,
            ReadyForSignature = 2,
            ReadyForOnlineProcessing = 3,
            ReadyForSecondCardInput = 4,
            ReadyForSignatureRetryByPressingCLEARKey = 5,
            ReadyForPINRetryByInputtingWrongOfflinePINForEMV = 6,
            ReadyForEnteringCashback = 9020002
        }


        private Form1 m_objForm;
        /// <summary>
        /// These settings are filled only by the "status" message and keep their initializer or
        /// default values until then. ProcessPAXTransaction and ProcessPAXReport read them when
        /// building each terminal request.
        /// </summary>
        private string m_szTerminalIP = string.Empty;
        private int m_iEftNo;
        private int m_iTerminalPort;
        private eCommsType m_eCommsType;
        private int m_iComPort;
        private int m_iBaudRate;
        private eEFTSystem m_eEftType;
        private string m_szMerchantID = string.Empty;
        private string m_szClientID = string.Empty;
        private string m_szPassword = string.Empty;
        private string m_szCurrencyCode = string.Empty;
        private bool m_bCustomerReceipt;
        private bool m_bMerchantReceipt;
        private bool m_bPromptForCashBack;
        private bool m_bPromptForGratuityOnPED;
        private eEFTReportTypes m_eftReportType;

        /// <summary>
        /// Set true just before a worker thread starts and cleared by that worker once the terminal
        /// call returns. GetStatus loops for as long as this flag is true.
        /// </summary>
        private bool m_bProcessing;
        /// <summary>
        /// A new instance is created for every transaction or report and is disposed and set to
        /// null by the worker when it finishes. Cancel and GetStatus both check for null to tell
        /// whether a terminal call is active.
        /// </summary>
        private PosLink m_posl;
        private ReportRequest m_reportRequest;
        /// <summary>
        /// A value of -1 selects a single report request. A value of 0 or more is the next record
        /// index for the paged detail report in SendPAXReportProc, and every exit from that paging
        /// loop resets it to -1.
        /// </summary>
        private int m_iRecordNo = -1;
        

        public cPAXTransaction(Form1 objForm)
        {
            m_objForm = objForm;
        }

        /// <summary>
        /// Decodes the JSON message, runs the matching action and sets e.ReplyData to a JSON object
        /// framed by character 2 before it and character 4 after it. A message type that matches no
        /// case leaves ReplyData unset.
        /// </summary>
        public override void ProcessPosRequest(ref TcpServerEx.TCPServerEventArgs e, TcpServerEx objServer)
        {
            SimpleJSONRead objDecoder = new SimpleJSONRead(e.Message);

            string szReturn = string.Empty;


            string szMessageType = objDecoder.get_GetString("messagetype");

            // Called for every message type before dispatch, "disconnect" included.
            Connect(ref e,  29001);
            switch (szMessageType.ToLower())
            {
                case "startreport":
                {
                    // Returns as soon as the worker thread has started, so "result" true only says
                    // the report was started. The report data comes later in a separate
                    // ReportResult message.
                    ProcessPAXReport(objDecoder);
                        
                    szReturn += "{";
                    szReturn += Utilities.AddJSONField("result", Conversions.ToString( true), false, false);
                    szReturn += "}";
                        
                    e.ReplyData = (Strings.Chr(2) + szReturn) + Strings.Chr(4);
                    break;
                }

                case "status":
                {
                    m_szTerminalIP = objDecoder.get_GetString("TerminalIP");
                    m_iEftNo = objDecoder.get_GetInteger("eftno");
                    m_iTerminalPort = objDecoder.get_GetInteger("TerminalPort");
                    // The integers are cast straight to the enums, with no range check. A comms
                    // type other than serial or TCP/IP later leaves the PosLink without a
                    // CommSetting.
                    m_eCommsType = (eCommsType)objDecoder.get_GetInteger("CommsType");
                    m_iComPort = objDecoder.get_GetInteger("ComPort");
                    m_iBaudRate = objDecoder.get_GetInteger("BaudRate");
                    m_eEftType = (eEFTSystem)objDecoder.get_GetInteger("EftType");
                    m_szMerchantID = objDecoder.get_GetString("MerchantID");
                    m_szClientID = objDecoder.get_GetString("ClientID");
                    m_szPassword = objDecoder.get_GetString("Password");
                    m_szCurrencyCode = objDecoder.get_GetString("CurrencyCode");
                    m_bCustomerReceipt = objDecoder.get_GetBool("CustomerReceipt");
                    m_bMerchantReceipt = objDecoder.get_GetBool("MerchantReceipt");
                    m_bPromptForCashBack = objDecoder.get_GetBool("PromptForCashBack");
                    m_bPromptForGratuityOnPED = objDecoder.get_GetBool("PromptForGratuityOnPED");

                    szReturn += "{";
                    // Reports ClientConnected from the base class; it does not come from the
                    // terminal.
                    szReturn = szReturn + Utilities.AddJSONField("connected", Conversions.ToString(ClientConnected), true, false);
                    szReturn += "}";
                    e.ReplyData = (Strings.Chr(2) + szReturn) + Strings.Chr(4);
                    break;
                }

                case "starttransaction":
                    {
                        ProcessPAXTransaction(objDecoder);

                        szReturn += "{";
                        szReturn += Utilities.AddJSONField("result", Conversions.ToString(true), false, false);
                        szReturn += "}";

                        e.ReplyData = (Strings.Chr(2) + szReturn) + Strings.Chr(4);

                        break;
                    }

                case "disconnect":
                    {
                        // The client is closed first, so the reply carries the connection state
                        // after closing. e.Disconnect then asks the server to drop the connection
                        // after replying.
                        CloseClient();
                        szReturn += "{";
                        szReturn = szReturn + Utilities.AddJSONField("connected", Conversions.ToString(ClientConnected), true, false) + "}";
                        e.ReplyData = (Strings.Chr(2) + szReturn) + Strings.Chr(4);
                        e.Disconnect = true;
                    break;
                }

                case "canceltransaction":
                    {
                        bool bReturn = false;
                        // A cancel can only reach the terminal between a start and the worker
                        // nulling m_posl. With no active PosLink, or when CancelTrans throws, the
                        // reply is "result" false.
                        if (m_posl is not null)
                        {
                            try
                            {
                                m_posl.CancelTrans();
                                bReturn = true;
                            }
                            catch (Exception)
                            {
                                bReturn = false;
                            }
                        }

                        szReturn += "{";
                        szReturn += Utilities.AddJSONField("result", Conversions.ToString(bReturn), false, false);
                        szReturn += "}";

                        e.ReplyData = (Strings.Chr(2) + szReturn) + Strings.Chr(4);
                        break;
                    }
            }
        }

        /// <summary>
        /// Runs on its own thread alongside SendPAXProc and polls the shared m_posl without
        /// sleeping. It sends a display message only when the reported code changes, and it ends
        /// when m_bProcessing is cleared or m_posl becomes null.
        /// </summary>
        private void GetStatus()
        {
            // Passed to SendMessage as its poll-time argument for every status message.
            int iPolltime = 30;

            ePAXStatus eStatus = ePAXStatus.Nostatus;

            while (m_bProcessing)
            {

                if (m_posl is not null)
                {


                    ePAXStatus eNew;

                    try
                    {
                        // A failed read counts as Nostatus, so a status seen before the failure is
                        // announced again once it comes back.
                        eNew = (ePAXStatus)m_posl.GetReportedStatus();
                    }
                    catch (Exception)
                    {
                        eNew = ePAXStatus.Nostatus;
                    }

                    // Example: the terminal reports 1, then 1, then -1, then 1. "Enter Pin" is
                    // sent on the first read, nothing on the second, nothing for -1, and "Enter
                    // Pin" again on the fourth read, because eStatus has changed to Nostatus in
                    // between.
                    if (eStatus != eNew)
                    {
                        switch (eNew)
                        {
                            case ePAXStatus.ReadyForCardInput:
                                {
                                    // Card input is the one status sent as TransactionSent with
                                    // the following flag false. Every other status uses
                                    // DisplayMessage with that flag true.
                                    SendMessage(eInstructionType.TransactionSent, "Status", false, "Present / Swipe Card", "", "", "", false, ((int)eNew).ToString(), m_szTerminalIP, m_iEftNo, iPolltime, eSagePayGetValueType.Numeric);
                                    break;
                                }

                            case ePAXStatus.ReadyForPINEntry:
                                {
                                    SendMessage(eInstructionType.DisplayMessage, "Status", false, "Enter Pin", "", "", "", true, ((int)eNew).ToString(), m_szTerminalIP, m_iEftNo, iPolltime, eSagePayGetValueType.Numeric);
                                    break;
                                }

                            case ePAXStatus.ReadyForSignature:
                                {
                                    SendMessage(eInstructionType.DisplayMessage, "Status", false, "Signature Required", "", "", "", true, ((int)eNew).ToString(), m_szTerminalIP, m_iEftNo, iPolltime, eSagePayGetValueType.Numeric);
                                    break;
                                }

                            case ePAXStatus.ReadyForOnlineProcessing:
                                {
                                    SendMessage(eInstructionType.DisplayMessage, "Status", false, "OnLine Processing", "", "", "", true, ((int)eNew).ToString(), m_szTerminalIP, m_iEftNo, iPolltime, eSagePayGetValueType.Numeric);
                                    break;
                                }

                            case ePAXStatus.ReadyForSecondCardInput:
                                {
                                    SendMessage(eInstructionType.DisplayMessage, "Status", false, "Enter Second Card", "", "", "", true, ((int)eNew).ToString(), m_szTerminalIP, m_iEftNo, iPolltime, eSagePayGetValueType.Numeric);
                                    break;
                                }

                            case ePAXStatus.ReadyForSignatureRetryByPressingCLEARKey:
                                {
                                    SendMessage(eInstructionType.DisplayMessage, "Status", false, "Ready For Signature", "", "", "", true, ((int)eNew).ToString(), m_szTerminalIP, m_iEftNo, iPolltime, eSagePayGetValueType.Numeric);
                                    break;
                                }

                            case ePAXStatus.ReadyForPINRetryByInputtingWrongOfflinePINForEMV:
                                {
                                    SendMessage(eInstructionType.DisplayMessage, "Status", false, "Enter PIN", "", "", "", true, ((int)eNew).ToString(), m_szTerminalIP, m_iEftNo, iPolltime, eSagePayGetValueType.Numeric);
                                    break;
                                }

                            case ePAXStatus.ReadyForEnteringCashback:
                                {
                                    SendMessage(eInstructionType.DisplayMessage, "Status", false, "Cashback Required", "", "", "", true, ((int)eNew).ToString(), m_szTerminalIP, m_iEftNo, iPolltime, eSagePayGetValueType.Numeric);
                                    break;
                                }

                            // No message is sent for this code, but eStatus is still updated
                            // below, so the next real status counts as a change.
                            case ePAXStatus.Nostatus:
                                {
                                    break;
                                }
                        }

                        eStatus = eNew;
                    }
                }
                else
                {
                    // The worker nulls m_posl after disposing it, so this branch also ends the
                    // loop if the flag is still set at that point.
                    m_bProcessing = false;
                }
            }
        }


        /// <summary>
        /// Builds a PosLink payment request from the stored settings and the message's amount,
        /// reference and type. It then starts the status poller and the payment worker and returns
        /// without waiting for either.
        /// </summary>
        private void ProcessPAXTransaction(SimpleJSONRead objDecoder)
        {
            // This replaces any previous instance, which both threads of the earlier run were
            // sharing.
            m_posl = new PosLink();

            PaymentRequest objPaymentRequest = new PaymentRequest();
            CommSetting objPaxSettings = new CommSetting();

            double dAmount = objDecoder.get_GetDouble("TransactionAmount");
            bool bCustomerNotPresent = objDecoder.get_GetBool("CustomerNotPresent");
            string szReferenceText = objDecoder.get_GetString("ReferenceText");
            eTransType eTransactionType = (eTransType)objDecoder.get_GetInteger("transactionType");


            // The amount is converted to minor units. For example, 25.00 gives 2500, and 0.125
            // gives 12.5, which Math.Round rounds to the even value 12.
            int iAmount = (int)Math.Round(dAmount * 100);
            int iTimeout = 80000;

            // These defaults are written back to the fields, so they also apply to later requests
            // until a new "status" message arrives.
            if (m_iTerminalPort < 1)
            {
                m_iTerminalPort = 10009;
            }

            if (m_iBaudRate < 1)
            {
                m_iBaudRate = 9600;
            }

            switch (m_eCommsType)
            {
                case eCommsType.eSerial:
                    {
                        objPaxSettings.CommType = "UART";
                        // A ComPort of 3, for example, gives "COM3". Serial links need a baud
                        // rate, while TCP links use the IP and port.
                        objPaxSettings.SerialPort = "COM" + m_iComPort.ToString();
                        objPaxSettings.TimeOut = iTimeout.ToString();
                        objPaxSettings.BaudRate = m_iBaudRate.ToString();

                        m_posl.CommSetting = objPaxSettings;

                        break;
                    }
                case eCommsType.eTCPIP:
                    {
                        objPaxSettings.CommType = "TCP";
                        objPaxSettings.DestIP = m_szTerminalIP;
                        objPaxSettings.DestPort = m_iTerminalPort.ToString();
                        objPaxSettings.TimeOut = iTimeout.ToString();

                        m_posl.CommSetting = objPaxSettings;

                        break;
                    }
            }


            switch (eTransactionType)
            {
                case eTransType.INT_TT_SALE:
                    {
                        objPaymentRequest.TenderType = objPaymentRequest.ParseTenderType("CREDIT");
                        objPaymentRequest.TransType = objPaymentRequest.ParseTransType("SALE");

                        break;
                    }

                case eTransType.INT_TT_REFUND:
                    {
                        objPaymentRequest.TenderType = objPaymentRequest.ParseTenderType("CREDIT");
                        objPaymentRequest.TransType = objPaymentRequest.ParseTransType("RETURN");
                        break;
                    }
            }

            objPaymentRequest.ECRRefNum = szReferenceText;
            objPaymentRequest.Amount = iAmount.ToString();

            // ExtData is a property, and C# cannot pass a property by ref. Each tag is therefore
            // read into a local, appended, and written back. Tags end up in call order after
            // whatever ExtData already held.
            string szExtraData = objPaymentRequest.ExtData;

            AddXMLSetting(ref szExtraData, "ReportStatus", "1");

            objPaymentRequest.ExtData = szExtraData;

            // The receipt option works as bit flags: merchant adds 1 and customer adds 2. Both
            // receipts give 3, customer only gives 2, and neither gives 0.
            int iReceiptOption = 0;

            if (m_bMerchantReceipt)
            {
                iReceiptOption += 1;
            }

            if (m_bCustomerReceipt)
            {
                iReceiptOption += 2;
            }

            szExtraData = objPaymentRequest.ExtData;

            AddXMLSetting(ref szExtraData, "ReceiptPrint", iReceiptOption.ToString());

            objPaymentRequest.ExtData = szExtraData;

            if (m_bPromptForGratuityOnPED)
            {
                szExtraData = objPaymentRequest.ExtData;
                AddXMLSetting(ref szExtraData, "TipRequest", "1");

                objPaymentRequest.ExtData = szExtraData;
            }
            else
            {
                szExtraData = objPaymentRequest.ExtData;
                AddXMLSetting(ref szExtraData, "TipRequest", "0");

                objPaymentRequest.ExtData = szExtraData;
            }

            // CPMode is "2" when the message says the customer is not present and "1" otherwise.
            if (bCustomerNotPresent)
            {
                szExtraData = objPaymentRequest.ExtData;
                AddXMLSetting(ref szExtraData, "CPMode", "2");

                objPaymentRequest.ExtData = szExtraData;
            }
            else
            {

                szExtraData = objPaymentRequest.ExtData;
                AddXMLSetting(ref szExtraData, "CPMode", "1");

                objPaymentRequest.ExtData = szExtraData;
            }

            szExtraData = objPaymentRequest.ExtData;
            AddXMLSetting(ref szExtraData, "Force", "T");

            objPaymentRequest.ExtData = szExtraData;

            TransactionBehavior objBehavior = new TransactionBehavior();
            objBehavior.StatusReportFlag = "1";

            objPaymentRequest.TransactionBehavior = objBehavior;

            m_posl.PaymentRequest = objPaymentRequest;

            // The flag must be true before GetStatus starts, or its loop would exit at once.
            m_bProcessing = true;

            // The status poller starts before the payment worker, and both share m_posl. The
            // poller stops once SendPAXProc clears m_bProcessing or nulls m_posl.
            Thread objStatus = new Thread(new ThreadStart(GetStatus));
            objStatus.Start();


            Thread objThread = new Thread(new ThreadStart(SendPAXProc));
            objThread.Start();

        }

        /// <summary>
        /// Builds a PosLink report request from the stored comms settings and the requested report
        /// type, then starts SendPAXReportProc on a worker thread. No status poller is started for
        /// reports.
        /// </summary>
        private void ProcessPAXReport(SimpleJSONRead objDecoder)
        {
            m_posl = new PosLink();

            m_reportRequest = new ReportRequest();
            CommSetting objPaxSettings = new CommSetting();

            int iTimeout = 80000;
           
            m_eftReportType = (eEFTReportTypes)objDecoder.get_GetInteger("reporttype");

            if (m_iTerminalPort < 1)
            {
                m_iTerminalPort = 10009;
            }

            if (m_iBaudRate < 1)
            {
                m_iBaudRate = 9600;
            }

            switch (m_eCommsType)
            {
                case eCommsType.eSerial:
                    {
                        objPaxSettings.CommType = "UART";
                        objPaxSettings.SerialPort = "COM" + m_iComPort.ToString();
                        objPaxSettings.TimeOut = iTimeout.ToString();
                        objPaxSettings.BaudRate = m_iBaudRate.ToString();

                        m_posl.CommSetting = objPaxSettings;
                        break;
                    }
                case eCommsType.eTCPIP:
                    {
                        objPaxSettings.CommType = "TCP";
                        objPaxSettings.DestIP = m_szTerminalIP;
                        objPaxSettings.DestPort = m_iTerminalPort.ToString();
                        objPaxSettings.TimeOut = iTimeout.ToString();

                        m_posl.CommSetting = objPaxSettings;

                        break;
                    }
            }

            // Total, detail and failed reports map to report TransType 1, 2 and 3, each with
            // EDCType 0. Any other type leaves the ReportRequest defaults in place.
            switch (m_eftReportType)
            {
                case eEFTReportTypes.eLocalTotalReport:
                    {
                        m_reportRequest.TransType = 1;
                        m_reportRequest.EDCType = 0;

                        break;
                    }

                case eEFTReportTypes.eLocalDetailReport:
                    {
                        m_reportRequest.TransType = 2;
                        m_reportRequest.EDCType = 0;

                        // Only the detail report sets a record index. This switches
                        // SendPAXReportProc into paging one record at a time, starting from record
                        // 0.
                        m_iRecordNo = 0;

                        break;
                    }

                case eEFTReportTypes.eLocalFailedReport:
                    {
                        m_reportRequest.TransType = 3;
                        m_reportRequest.EDCType = 0;

                        break;
                    }
            }

            m_posl.ReportRequest = m_reportRequest;


            m_bProcessing = true;

            Thread objThread = new Thread(new ThreadStart(SendPAXReportProc));
            objThread.Start();
        }


        /// <summary>
        /// Appends one element to szXML, with the value inserted as given. For example,
        /// ("TipRequest", "1") appends "&lt;TipRequest&gt;1&lt;/TipRequest&gt;".
        /// </summary>
        private void AddXMLSetting(ref string szXML, string szSetting, string szVal)
        {
            string szTmp = "<" + szSetting + ">" + szVal + "</" + szSetting + ">";

            szXML += szTmp;
        }


        /// <summary>
        /// Runs on the worker thread and blocks in ProcessTrans until the terminal finishes. It
        /// then converts the PaymentResponse into a TransactionResult JSON message, sends it and
        /// closes the client.
        /// </summary>
        private void SendPAXProc()
        {
            ProcessDirectTransactionResult objResult = new ProcessDirectTransactionResult();

            ProcessTransResult objTr = m_posl.ProcessTrans();

            // Cleared straight after the terminal call returns, which lets GetStatus end its loop.
            m_bProcessing = false;

            switch (objTr.Code)
            {
                case ProcessTransResultCode.PTRANSRESULT_OK:
                    {
                        PaymentResponse objResponse = m_posl.PaymentResponse;

                        objResult.m_authCode = objResponse.AuthCode;
                        // Amounts are handled as integers in minor units, matching the amount that
                        // was sent.
                        objResult.m_iSaleAmount = Utilities.StringToInt(objResponse.ApprovedAmount);
                        objResult.m_iResponseCode = Utilities.StringToInt(objResponse.ResultCode);
                        objResult.m_szMessage1 = objResponse.ResultTxt;
                        objResult.m_szCardClass = objResponse.CardType;

                        // Cashback, tip, cardholder name and expiry come only from tags in the
                        // response ExtData, looked up by lowercase tag name.
                        Hashtable hTable = MakeXMLValues(objResponse.ExtData);

                        if (hTable.ContainsKey("cashbackamout"))
                        {
                            objResult.m_iCashBackAmount = Utilities.StringToInt(Conversions.ToString(hTable["cashbackamout"]));

                            // The approved amount includes cashback and tip, so both are taken
                            // away to leave the sale alone. For example: approved 2500, cashback
                            // 500, tip 200 gives a sale of 1800. The TransactionAmount total adds them
                            // back to 2500.
                            objResult.m_iSaleAmount = objResult.m_iSaleAmount - objResult.m_iCashBackAmount;
                        }
                        
                        // The first six digits come from CardInfo.CardBin and the last four from
                        // BogusAccountNum.
                        objResult.m_szPanFirst6Digits = objResponse.CardInfo.CardBin;
                        objResult.m_szPanLast4Digits = objResponse.BogusAccountNum;


                        if (hTable.ContainsKey("tipamount"))
                        {
                            objResult.m_iGratuityAmount = Utilities.StringToInt(Conversions.ToString(hTable["tipamount"]));

                            // The tip is taken off after the cashback, so SaleAmount ends as
                            // approved minus both parts.
                            objResult.m_iSaleAmount = objResult.m_iSaleAmount - objResult.m_iGratuityAmount;
                        }


                        if (hTable.ContainsKey("plnameoncard"))
                        {
                            objResult.m_szCardHolderName = Conversions.ToString(hTable["plnameoncard"]);
                        }

                        if (hTable.ContainsKey("expdate"))
                        {
                            objResult.m_szExpDate = Conversions.ToString(hTable["expdate"]);
                        }

                        objResult.m_szSchemeName = objResponse.CardType;

                        // Success needs both a transport result of OK and a ResultCode that
                        // converts to 0. Any other code returns false, but the amounts and card
                        // details are still filled in.
                        if (objResult.m_iResponseCode == 0)
                        {
                            objResult.m_bReturn = true;
                        }
                        else
                        {
                            objResult.m_bReturn = false;
                        }

                        break;
                    }

                // When the transport fails, only the PosLink message is copied, and every amount
                // keeps the default value of the new result object.
                default:
                    {
                        objResult.m_bReturn = false;
                        objResult.m_szMessage1 = objTr.Msg;
                        break;
                    }
            }

            // Nulling m_posl tells GetStatus and "canceltransaction" that no terminal call is
            // active.
            m_posl.Dispose();
            m_posl = null;


            // A long is used so that adding the three parts back together cannot overflow an int.
            // On a successful response this rebuilds the approved amount.
            long lTotalAmount = objResult.m_iCashBackAmount + objResult.m_iSaleAmount + objResult.m_iGratuityAmount;

            string szResult = string.Empty;

            szResult += "{";
            // The Message field carries the TransactionResult instruction number, which lets the
            // receiver tell this reply apart from a report result. Fields that are not set above
            // go out with the result object's defaults.
            szResult += Utilities.AddJSONField("Message", ((int)eInstructionType.TransactionResult).ToString(), false);
            szResult += Utilities.AddJSONField("AuthorisationCode", objResult.m_authCode);
            szResult += Utilities.AddJSONField("CardClass", objResult.m_szCardClass);
            szResult += Utilities.AddJSONField("CardHolderName", objResult.m_szCardHolderName);
            szResult += Utilities.AddJSONField("CashbackAmount", objResult.m_iCashBackAmount.ToString(), false);
            szResult += Utilities.AddJSONField("GratuityAmount", objResult.m_iGratuityAmount.ToString(), false);
            szResult += Utilities.AddJSONField("SaleAmount", objResult.m_iSaleAmount.ToString(), false);
            szResult += Utilities.AddJSONField("CurrencyCode", objResult.m_szCurrencyCode);
            szResult += Utilities.AddJSONField("CvvResult", objResult.m_szCvvResult, false);
            szResult += Utilities.AddJSONField("DataEntryMethod", objResult.m_szDataEntryMethod, false);
            szResult += Utilities.AddJSONField("MerchantNo", objResult.m_szMerchantNo);
            szResult += Utilities.AddJSONField("PanFirst6Digits", objResult.m_szPanFirst6Digits);
            szResult += Utilities.AddJSONField("PanLast4Digits", objResult.m_szPanLast4Digits);
            szResult += Utilities.AddJSONField("PanLength", objResult.m_iPanLength.ToString(), false);
            szResult += Utilities.AddJSONField("SchemeName", objResult.m_szSchemeName);
            szResult += Utilities.AddJSONField("TerminalId", objResult.m_szTerminalID);
            szResult += Utilities.AddJSONField("Token", objResult.m_szToken);
            szResult += Utilities.AddJSONField("TransactionAmount", lTotalAmount.ToString(), false);
            szResult += Utilities.AddJSONField("TransactionRefNo", objResult.m_iTransactionRefNo.ToString(), false);
            szResult += Utilities.AddJSONField("CustomerReceipt", objResult.m_szCustomerReceipt);
            szResult += Utilities.AddJSONField("ResponseCode", objResult.m_iResponseCode.ToString());
            szResult += Utilities.AddJSONField("ResponseMessage1", objResult.m_szMessage1);
            szResult += Utilities.AddJSONField("ResponseMessage2", objResult.m_szMessage2);
            szResult += Utilities.AddJSONField("ResponseMessage3", objResult.m_szMessage3);
            szResult += Utilities.AddJSONField("ResponseMessage4", objResult.m_szMessage4);
            szResult += Utilities.AddJSONField("ExpDate", objResult.m_szExpDate);
            szResult += Utilities.AddJSONField("returnValue", Conversions.ToString(objResult.m_bReturn), false, false);
            szResult += "}";

            SendMessage(szResult);

            // The client is closed only after the result has been sent.
            CloseClient();
        }

        /// <summary>
        /// Flat parse of tags like "&lt;a&gt;1&lt;/a&gt;&lt;b&gt;2&lt;/b&gt;" into a table of
        /// lowercase tag name to text. The split is on '&lt;', so
        /// "&lt;tipamount&gt;200&lt;/tipamount&gt;" splits into
        /// "", "tipamount&gt;200" and "/tipamount&gt;". Closing pieces and pieces with no '&gt;'
        /// are skipped, which gives tipamount = "200". If a tag repeats, the first value wins. Null
        /// or empty input returns an empty table.
        /// </summary>
        private Hashtable MakeXMLValues(string szXML)
        {
            Hashtable hTable = new Hashtable();

            if ((szXML is not null) && (szXML.Length > 0))
            {
                // This is a flat split with no nesting. For example, "<a><b>1</b></a>" gives a =
                // "" and b = "1".
                string[] szSplit = szXML.Split('<');

                foreach (string szTemp in szSplit)
                {
                    if (szTemp.StartsWith("/") == false)
                    {

                        int iIndex = szTemp.IndexOf(">");

                        if (iIndex > -1)
                        {

                            // Strings.Mid counts from 1. For "tipamount>200", '>' is at index 9,
                            // so Mid(s, 1, 9) gives "tipamount" and Mid(s, 11) gives "200". For
                            // "a>", Mid(s, 3) starts past the end and gives "".
                            string szKey = Strings.Mid(szTemp, 1, iIndex);
                            string szVal = Strings.Mid(szTemp, iIndex + 2);

                            if (hTable.ContainsKey(szKey.ToLower()) == false)
                            {
                                hTable.Add(szKey.ToLower(), szVal);
                            }
                        }
                    }
                }
            }

            return hTable;
        }

        /// <summary>
        /// Builds the same element form as AddXMLSetting but returns it instead of appending. It is
        /// used to tag each report record's fields.
        /// </summary>
        private string AddXMLField(string szfield, string szVal)
        {
            return "<" + szfield + ">" +  szVal + "</" + szfield + ">";
        }

        /// <summary>
        /// Runs on the worker thread in one of two modes. A record index of 0 or more pages through
        /// a detail report one ProcessTrans call at a time; -1 makes a single request whose
        /// TransTotal becomes the report data. Either way it sends a ReportResult JSON message and
        /// closes the client.
        /// </summary>
        private void SendPAXReportProc()
        {
            ProcessReportResult objResult = new ProcessReportResult();

            if (m_iRecordNo >= 0)
            {
                while (m_iRecordNo >= 0)
                {
                    // The record number is set, and the request assigned again, on every pass, so
                    // each ProcessTrans call asks for the next record.
                    m_reportRequest.RecordNum = m_iRecordNo.ToString();

                    m_posl.ReportRequest = m_reportRequest;
                    // The display counts from 1, so record index 0 is shown as "Processing Record
                    // 1".
                    SendMessage(eInstructionType.DisplayMessage, "PAX Report", false, "Processing Record " + (m_iRecordNo + 1).ToString(), "", "", "", true, "0", m_szTerminalIP, m_iEftNo, 300, eSagePayGetValueType.Numeric);

                    ProcessTransResult objTr = m_posl.ProcessTrans();

                    switch (objTr.Code)
                    {
                        case ProcessTransResultCode.PTRANSRESULT_OK:
                            {
                                ReportResponse objResponse = m_posl.ReportResponse;

                                if (Utilities.StringToInt(objResponse.ResultCode) != 0)
                                {
                                    objResult.m_bReturn = false;
                                }
                                else
                                {
                                    objResult.m_bReturn = true;
                                }

                                objResult.m_szMessage = objResponse.ResultTxt;

                                if (objResult.m_bReturn == true)
                                {

                                    // Records are joined with "|". Each record is its ExtData
                                    // followed by the tagged response fields. With two records
                                    // this gives "record0…|record1…", and a record with empty
                                    // ExtData is skipped entirely.
                                    if (objResponse.ExtData.Length > 0)
                                    {
                                        if (objResult.m_szReport.Length > 0)
                                        {
                                            objResult.m_szReport = objResult.m_szReport + "|";
                                        }

                                        objResult.m_szReport += objResponse.ExtData;

                                        objResult.m_szReport += AddXMLField("TotalRecord", objResponse.TotalRecord);
                                        objResult.m_szReport += AddXMLField("Timestamp", objResponse.Timestamp);
                                        objResult.m_szReport += AddXMLField("RefNum", objResponse.RefNum);
                                        objResult.m_szReport += AddXMLField("PaymentType", objResponse.PaymentType);
                                        objResult.m_szReport += AddXMLField("EDCType", objResponse.EDCType);
                                        objResult.m_szReport += AddXMLField("ECRRefNum", objResponse.ECRRefNum);
                                        objResult.m_szReport += AddXMLField("ApprovedAmount", objResponse.ApprovedAmount);
                                        objResult.m_szReport += AddXMLField("AuthCode", objResponse.AuthCode);
                                        objResult.m_szReport += AddXMLField("CardType", objResponse.CardType);
                                        objResult.m_szReport += AddXMLField("HostCode", objResponse.HostCode);
                                    }

                                    // The index only moves on after a record that succeeded. A
                                    // non-zero result code is taken as the end of the records.
                                    m_iRecordNo += 1;
                                }
                                else
                                {
                                    // Running past the last record is treated as normal: if any
                                    // records were gathered, the report counts as a success with
                                    // an empty message. With no records, the terminal's ResultTxt
                                    // and a false result are returned.
                                    m_iRecordNo = -1;

                                    if (objResult.m_szReport.Length > 0)
                                    {
                                        objResult.m_bReturn = true;
                                        objResult.m_szMessage = string.Empty;
                                    }
                                }
                                break;
                            }

                        default:
                            {
                                // A transport failure ends paging and marks the report as failed,
                                // but m_szReport still holds the records gathered before the
                                // failure.
                                objResult.m_bReturn = false;
                                objResult.m_szMessage = objTr.Msg;
                                m_iRecordNo = -1;
                                break;
                            }
                    }
                }

                m_bProcessing = false;
            }
            else
            {
                SendMessage(eInstructionType.DisplayMessage, "PAX Report", false, "Report Request Sent", "", "", "", true, "0", m_szTerminalIP, m_iEftNo, 300, eSagePayGetValueType.Numeric);

                ProcessTransResult objTr = m_posl.ProcessTrans();

                m_bProcessing = false;

                switch (objTr.Code)
                {
                    case ProcessTransResultCode.PTRANSRESULT_OK:
                        {
                            ReportResponse objResponse = m_posl.ReportResponse;

                            if (Utilities.StringToInt(objResponse.ResultCode) != 0)
                            {
                                objResult.m_bReturn = false;
                            }
                            else
                            {
                                objResult.m_bReturn = true;
                            }

                            objResult.m_szMessage = objResponse.ResultTxt;



                            // For a single request, the report data is the response's TransTotal
                            // rather than ExtData.
                            objResult.m_szReport = objResponse.TransTotal;

                            break;
                        }

                    default:
                        {
                            objResult.m_bReturn = false;
                            objResult.m_szMessage = objTr.Msg;

                            break;
                        }
                }
            }

            // The terminal is released before the result is sent. This is the same order
            // SendPAXProc uses.
            m_posl.Dispose();
            m_posl = null;

            string szResult = string.Empty;

            szResult += "{";

            szResult += Utilities.AddJSONField("Message", ((int)eInstructionType.ReportResult).ToString(), false);
            szResult += Utilities.AddJSONField("ResponseMessage", objResult.m_szMessage);
            // Echoes the requested report type as its integer value, so the receiver can tell
            // which report the data belongs to.
            szResult += Utilities.AddJSONField("ReportType", ((int)m_eftReportType).ToString());
            szResult += Utilities.AddJSONField("ReportData", objResult.m_szReport);
            szResult += Utilities.AddJSONField("returnValue", Conversions.ToString(objResult.m_bReturn), false, false);
            szResult += "}";

            SendMessage(szResult);

            CloseClient();
        }
    }
}
