/*
 * Connects a point-of-sale client, talking JSON over TCP, to card-terminal libraries so it can run
 * card transactions, terminal reports and terminal tasks and send their results back.
 * ProcessPosRequest decodes a request and connects back to the client's listen port. For
 * long-running work it sends a "ProcessStarted" acknowledgement, calls ProcessTransaction,
 * ProcessDirectTransaction, ProcessReport or ProcessTaskCommand, then sends one result message and
 * closes the client. While a hook runs, ProcessInstruction, HandleClientInstruction and the
 * receipt event handler push prompts, status text and receipt data to the client, and read answers
 * back from its reply. The m_szLastMessage fields are shared between calls: status text recorded
 * during a transaction becomes the reported message when the transaction is not sent. Methods that
 * can be entered off the UI thread re-dispatch themselves onto the form's thread through delegates
 * stored at construction.
 */
using System;
using System.Data;
using System.Net.Sockets;
using System.Text;
using System.Timers;
using System.Threading;
using System.Runtime.CompilerServices;

using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;
using Integral.Library.GuardianClient;
using Integral.Library.PrClient;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace EFTConnectV3
{
    /// <summary>
    /// Uses inherited members (Connect, SendMessage, CloseClient, ClientConnected and the static
    /// SendClientResponse) for every exchange with the client, and keeps per-transaction state in
    /// instance fields. Overlapping requests on one instance would therefore share those fields.
    /// </summary>
    public class cSagePayTransaction : cTransactionBase
    {
        /// <summary>
        /// Result of the hook-based transaction path: a success flag, up to four display lines sent
        /// back as ResponseMessage1 to ResponseMessage4, and the transaction details the hook fills
        /// in through a ref parameter.
        /// </summary>
        public class ProcessTransactionResult
        {
            /// <summary>
            /// Stays false unless a hook reports success. When it is true, HandleTransactionResult
            /// resets the message lines before applying the response-code text.
            /// </summary>
            public bool m_bReturn = false;
            public string m_szMessage1 = string.Empty;
            public string m_szMessage2 = string.Empty;
            public string m_szMessage3 = string.Empty;
            public string m_szMessage4 = string.Empty;
            /// <summary>
            /// Created up front so it can be passed by ref straight into the hook Process calls.
            /// ProcessPosRequest reads its fields without a null check.
            /// </summary>
            public TransactionInfo m_objtransactionInfo = new TransactionInfo();
        }

        /// <summary>
        /// Backing field for m_objReceipt. Assign through the property so the receipt-data event is
        /// rewired on each change.
        /// </summary>
        private cSagePayReceipt _m_objReceipt;
        /// <summary>
        /// Set to false on the purchase/refund path and to true on the receipt-window path of
        /// ProcessTransaction, and reported to the client as "guishown". The direct-terminal branch
        /// reports whatever value the last ProcessTransaction call left, which is false if none has
        /// run.
        /// </summary>
        private bool m_bGUIShown = false;
        /// <summary>
        /// Swapping the receipt also moves the onReceiptData subscription, so only the current
        /// receipt forwards data to the client through m_objReceipt_onReceiptData.
        /// </summary>
        private cSagePayReceipt m_objReceipt
        {
            // Synchronized locks on this instance, so a read cannot interleave with a swap from
            // another thread.
            [MethodImpl(MethodImplOptions.Synchronized)]
            get => _m_objReceipt;
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // Unsubscribes the outgoing receipt first. Otherwise it could still raise data
                // into the handler, and its receipts would be sent to the client alongside the new
                // one's.
                if (_m_objReceipt != null)
                {
                    _m_objReceipt.onReceiptData -= m_objReceipt_onReceiptData;
                }

                // Storing null only detaches the old receipt; nothing is subscribed afterwards.
                _m_objReceipt = value;

                if (_m_objReceipt != null)
                {
                    // A non-null receipt is subscribed as soon as it is stored, before Start is
                    // called on it, so no early receipt data is missed.
                    _m_objReceipt.onReceiptData += m_objReceipt_onReceiptData;
                }
            }
        }

        /// <summary>
        /// Mirrors the ProcessTransaction signature so Control.Invoke can marshal the call onto the
        /// form's thread with the same arguments boxed in an object array.
        /// </summary>
        private delegate ProcessTransactionResult ProcessTransactionCallback(TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE transactionType, int iTransactionAmount, bool bCustomerNotPresent, string szReferenceText, TillInformation objTillInformation, string szToken, string szExpireDate);
        /// <summary>
        /// Built once in the constructor and passed to Invoke whenever ProcessTransaction has to
        /// move onto the form's thread.
        /// </summary>
        private ProcessTransactionCallback objProcessTransaction;

        /// <summary>
        /// Matches ProcessTaskCommand so it can be invoked on the form's thread in the same way.
        /// </summary>
        private delegate ProcessReportResult ProcessTaskCommandCallback(RunTaskHook.GUARDIAN_TASKTYPE TaskCommand);
        private ProcessTaskCommandCallback objProcessTaskCommand;

        /// <summary>
        /// Matches ProcessReport so a report request arriving on another thread can be marshalled
        /// onto the form's thread.
        /// </summary>
        private delegate ProcessReportResult ProcessReportCallback(ReportHook.REPORTHOOK_REPORTTYPE objReportType, TillInformation objTillInformation);
        private ProcessReportCallback objProcessReport;

        /// <summary>
        /// Replaced by each ProcessNonGuiTransaction call. PollStatus reads it from a timer thread,
        /// so it holds the most recently started step-by-step transaction.
        /// </summary>
        private NonGuiTransactionHook nonGuiTransaction;
        /// <summary>
        /// The last status text PollStatus forwarded, used to suppress repeats. It is not reset
        /// between transactions, so a new transaction's first status is skipped if it matches the
        /// previous one's last.
        /// </summary>
        private string lastStatusMessage { get; set; } = "";

        /// <summary>
        /// Used only for thread marshalling. When it is null, no method re-dispatches and all work
        /// runs on the calling thread.
        /// </summary>
        private Form1 m_objForm;
        /// <summary>
        /// The four status lines most recently recorded by ProcessInstruction, or an exception
        /// message caught during a hook call. HandleTransactionResult copies them when the response
        /// code says the transaction was not sent. They are cleared on a "starttask" request, on
        /// any non-status instruction, and on a disconnect status message.
        /// </summary>
        private string m_szLastMessage1 = string.Empty;
        private string m_szLastMessage2 = string.Empty;
        private string m_szLastMessage3 = string.Empty;
        private string m_szLastMessage4 = string.Empty;

        /// <summary>
        /// Wires each stored delegate to its own method once, so later Invoke calls reuse the same
        /// delegate instances.
        /// </summary>
        public cSagePayTransaction(Form1 objForm)
        {
            // Goes through the property setter. With both old and new values null, no subscription
            // changes.
            m_objReceipt = null;
            objProcessTransaction = new ProcessTransactionCallback(ProcessTransaction);
            objProcessTaskCommand = new ProcessTaskCommandCallback(ProcessTaskCommand);
            objProcessReport = new ProcessReportCallback(ProcessReport);
            m_objForm = objForm;
        }

        /// <summary>
        /// Converts terminal string fields to ints and never throws. Null or empty input returns 0
        /// without parsing; "250" gives 250; text such as "abc", or a value beyond int range, makes
        /// Conversions.ToInteger throw, and the catch turns that into 0.
        /// </summary>
        private int StringToInt(string s)
        {
            if (s != null && s.Length > 0)
            {
                try
                {
                    return Conversions.ToInteger(s);
                }
                catch (Exception)
                {
                    return 0;
                }
            }
            else
            {
                return 0;
            }
        }

        private void HandleTransactionResult(ref ProcessTransactionResult objRet)
        {
            if (objRet.m_bReturn)
            {
                objRet.m_szMessage1 = "Transaction OK";
                objRet.m_szMessage2 = string.Empty;
                objRet.m_szMessage3 = string.Empty;
                objRet.m_szMessage4 = string.Empty;
            }

            // A null info object means the hook produced no details at all, reported as "No
            // Response".
            if (objRet.m_objtransactionInfo != null)
            {
                switch (objRet.m_objtransactionInfo.ResponseCode)
                {
                    case TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED:
                        {
                            objRet.m_szMessage1 = "TRANSINFO_RC_AUTHORISED";
                            break;
                        }
                    case TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_CANCELLED:
                        {
                            objRet.m_szMessage1 = "Cancelled";
                            break;
                        }
                    case TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_DECLINED:
                        {
                            objRet.m_szMessage1 = "Declined";
                            break;
                        }
                    case TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_NOTSENT:
                        {
                            if (m_szLastMessage1.Length > 0)
                            {
                                objRet.m_szMessage1 = m_szLastMessage1;
                                objRet.m_szMessage2 = m_szLastMessage2;
                                objRet.m_szMessage3 = m_szLastMessage3;
                                objRet.m_szMessage4 = m_szLastMessage4;
                            }
                            else
                            {
                                objRet.m_szMessage1 = "Failed To Send Transaction";
                            }
                            break;
                        }
                    case TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_REFERRED:
                        {
                            objRet.m_szMessage1 = "Refered";
                            break;
                        }
                    // Any other code is shown by its enum name, or by its number if the value is
                    // not a defined member, so unexpected outcomes stay distinguishable.
                    default:
                        {
                            objRet.m_szMessage1 = "Failed To Send Transaction (Code " + objRet.m_objtransactionInfo.ResponseCode.ToString() + ")";
                            break;
                        }
                }
            }
            else
            {
                objRet.m_szMessage1 = "No Response";
            }
        }

        /// <summary>
        /// Runs one sale or refund against a terminal reached by IP, without the hook layer. The
        /// steps are: start a client session from the optional config file plus overrides, log in
        /// as a merchant, authorise, then log out and stop the session. m_iResponseCode becomes 0
        /// only once AuthTransaction returns, so 0 means the terminal answered, whether it approved
        /// or declined; m_bReturn says whether it was approved.
        /// </summary>
        private ProcessDirectTransactionResult ProcessDirectTransaction(
            TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE transactionType,
            bool bCustomerNotPresent,
            string merchantId,
            string clientId,
            string password,
            int iTransactionAmount,
            string configurationFileFolder,
            string terminalIp,
            int terminalPort,
            string szCurrencyCode)
        {
            var directTransactionResult = new ProcessDirectTransactionResult();
            // Starts at 1 so that a connection, login or authorisation-call failure reaches the
            // client as code 1 without any further assignment.
            directTransactionResult.m_iResponseCode = 1; // Failed

            var session = new PRClientSession();
            var parms = new PRClientParms();
            var login = new PRClientLogin();
            var transactionInfo = new PRClientTransInfo();
            var transaction = new PRClientTransaction();

            // Remove trialing backslash
            if (configurationFileFolder.EndsWith("\\"))
            {
                // Strips one trailing backslash so the join below yields a single separator; for
                // example "C:\cfg\" becomes "C:\cfg" and the path becomes
                // "C:\cfg\prclientconfig.xml".
                configurationFileFolder = configurationFileFolder.Substring(0, configurationFileFolder.Length - 1);
            }

            var configurationFilePath = configurationFileFolder + "\\" + "prclientconfig.xml";

            // The config file is optional. Without it, parms keeps the defaults of its
            // constructor, and only the IP and port overrides below apply.
            if (Utilities.FileExists(configurationFilePath))
            {
                parms.SetSettingsFromConfigFile(configurationFileFolder, "prclientconfig.xml");
            }

            // A non-empty address other than the local one overrides the configured terminal
            // address. terminalIp must not be null, because Length is read directly.
            if (terminalIp.Length > 0 && terminalIp != "127.0.0.1")
            {
                parms.strIPAddress1 = terminalIp;
            }

            // A port of zero or below keeps the configured port, for example when the request has
            // no TerminalPort.
            if (terminalPort > 0)
            {
                parms.lPort1 = terminalPort;
            }

            // A non-zero return means the session did not start. The message shows the address and
            // port actually tried after the overrides, and no login, logout or StopClient follows.
            if (session.StartClient(ref parms, bContinuous: false, bPinpadKeypad: false, "en-IE") != 0)
            {
                directTransactionResult.m_bReturn = false;
                directTransactionResult.m_szMessage1 = $"Failed To Connect To {parms.strIPAddress1}:{parms.lPort1.ToString()}";
            }
            else
            {
                // The login object needs the started session before Login can reach the terminal.
                login.Session = session;

                // Any login response other than logged-on counts as failure. The session is still
                // stopped below, but no logout is sent.
                if (login.Login(merchantId, clientId, password, PRClientLogin.PRLOGIN_CLIENTTYPE.PRLOGIN_CLIENTTYPE_MERCHANT) != PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LOGINRESPONSE_LOGGEDON)
                {
                    directTransactionResult.m_bReturn = false;
                    directTransactionResult.m_szMessage1 = "Failed logging into terminal";
                }
                else
                {

                    // The currency code is upper-cased for the terminal. szCurrencyCode must not
                    // be null.
                    transactionInfo.strISOCode = szCurrencyCode.ToUpper();
                    // Entry method starts as chip. On success the value is read back from
                    // transactionInfo, so the terminal may report a different method.
                    transactionInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_EMV;

                    // A customer who is not present is sent as a mail-order transaction; otherwise
                    // the transaction is customer-present.
                    if (bCustomerNotPresent)
                    {
                        transactionInfo.lTransactionMode = PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TRANSMODE_MAILORDER;
                    }
                    else
                    {
                        transactionInfo.lTransactionMode = PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TRANSMODE_CUSTOMERPRESENT;
                    }

                    // The amount goes over as a string of minor units: 1250 is sent as "1250",
                    // which ProcessPosRequest derives from 12.50.
                    transactionInfo.strSaleAmount = iTransactionAmount.ToString();

                    // Only purchase maps to sale; every other transaction type is sent as a
                    // refund.
                    if (transactionType == TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_TRANSACTIONTYPE_PURCHASE)
                    {
                        transactionInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_SALE;
                    }
                    else
                    {
                        transactionInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_REFUND;
                    }

                    transaction.Session = session;

                    // A non-zero return means the authorisation call itself failed, so
                    // m_iResponseCode stays 1.
                    if (transaction.AuthTransaction(ref transactionInfo) != 0)
                    {
                        directTransactionResult.m_bReturn = false;
                        directTransactionResult.m_szMessage1 = "Failed processing transaction";
                    }
                    else
                    {
                        // Only an OK response copies the card, amount, receipt and reference
                        // details. A decline leaves them at their defaults.
                        if (transactionInfo.lResponseCode == PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RESPONSECODE_OK)
                        {
                            directTransactionResult.m_bReturn = true;

                            directTransactionResult.m_transactionOutcome = ProcessDirectTransactionResult.TransactionOutcome.Authorised;
                            directTransactionResult.m_authCode = transactionInfo.strAuthCode;
                            
                            // Amounts come back as strings and are parsed by StringToInt, so a
                            // missing gratuity or cashback becomes 0 rather than an error.
                            directTransactionResult.m_iGratuityAmount = this.StringToInt(transactionInfo.strGratuity);
                            directTransactionResult.m_iSaleAmount = this.StringToInt(transactionInfo.strSaleAmount);
                            directTransactionResult.m_szToken = transactionInfo.strToken;
                            directTransactionResult.m_transactionReference = transactionInfo.lTransRefNo;
                            directTransactionResult.m_iCashBackAmount = this.StringToInt(transactionInfo.strCashAmount);
                            directTransactionResult.m_iPanLength = transactionInfo.iCCPANChars;
                            // Enum values are sent as their numeric codes in string form.
                            directTransactionResult.m_szCardClass = ((int)transactionInfo.lCardClass).ToString();
                            directTransactionResult.m_szCardHolderName = transactionInfo.strCardHolderName;
                            directTransactionResult.m_szCurrencyCode = transactionInfo.strDccCurrCode;
                            directTransactionResult.m_szCustomerReceipt = transactionInfo.strReceiptData;
                            directTransactionResult.m_szCvvResult = transactionInfo.strCVV;
                            directTransactionResult.m_szDataEntryMethod = ((int)transactionInfo.lDataEntry).ToString();
                            directTransactionResult.m_szMerchantNo = transactionInfo.strMerchantNo;
                            directTransactionResult.m_szMessage1 = transactionInfo.strMessage;
                            directTransactionResult.m_szPanFirst6Digits = transactionInfo.strPan;
                            directTransactionResult.m_szPanLast4Digits = transactionInfo.strPanHash;
                            directTransactionResult.m_szSchemeName = transactionInfo.strEmvApplicationLabel;
                            directTransactionResult.m_szTerminalID = transactionInfo.strTerminalID;
                            directTransactionResult.m_szToken = transactionInfo.strToken;
                            directTransactionResult.m_iTransactionRefNo = transactionInfo.lTransRefNo;

                        }
                        else
                        {
                            // Declined 
                            directTransactionResult.m_transactionOutcome = ProcessDirectTransactionResult.TransactionOutcome.Declined;
                            // A decline is a terminal answer, not a failure: the response code
                            // still becomes 0 below, while m_bReturn is false.
                            directTransactionResult.m_bReturn = false;
                            directTransactionResult.m_szMessage1 = "Transaction Declined";
                        }
                        
                        // Reached for both authorised and declined outcomes, marking that the
                        // terminal returned a response.
                        directTransactionResult.m_iResponseCode = 0; // Success
                    }

                    // Close the connection
                    login.Logout();
                }

                // Stops the session after both successful and failed logins; only a failed
                // StartClient skips this.
                session.StopClient();
            }

            return directTransactionResult;
        }

        /// <summary>
        /// Entry point for hook transactions. Purchase and refund run on the calling thread,
        /// passing ProcessInstruction so terminal prompts reach the client while the hook blocks; a
        /// non-empty token selects the token hook. Any other type is moved onto the form's thread
        /// if needed, then run with a receipt window whose data is forwarded through the receipt
        /// event. Every path that is not re-dispatched ends in HandleTransactionResult.
        /// </summary>
        public ProcessTransactionResult ProcessTransaction(TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE transactionType, int iTransactionAmount, bool bCustomerNotPresent, string szReferenceText, TillInformation objTillInformation, string szToken, string szExpireDate)
        {
            bool bReEntered = false;
            bool bQueueMessage = false;
            if (transactionType == TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_TRANSACTIONTYPE_PURCHASE)
            {
                bQueueMessage = true;
            }

            if (transactionType == TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_TRANSACTIONTYPE_REFUND)
            {
                bQueueMessage = true;
            }

            // Only types other than purchase and refund move to the form's thread. Purchase and
            // refund stay on the caller's thread, so their blocking hook calls do not tie up the
            // UI thread.
            if (!bQueueMessage)
            {
                if (m_objForm != null && m_objForm.InvokeRequired)
                {
                    bReEntered = true;
                }
            }

            ProcessTransactionResult objRet = new ProcessTransactionResult();

            if (bReEntered)
            {
                try
                {
                    // Invoke blocks until the call completes on the form's thread, and the inner
                    // call runs with InvokeRequired false. If it throws, the catch returns a fresh
                    // result with m_bReturn false and empty messages, bypassing
                    // HandleTransactionResult.
                    objRet = (ProcessTransactionResult)m_objForm.Invoke(objProcessTransaction, new object[]
                    {
                        transactionType,
                        iTransactionAmount,
                        bCustomerNotPresent,
                        szReferenceText,
                        objTillInformation,
                        szToken,
                        szExpireDate
                    });
                }
                catch (Exception)
                {
                }
                return objRet;
            }

            if (transactionType == TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_TRANSACTIONTYPE_PURCHASE)
            {
                bQueueMessage = true;
            }

            if (transactionType == TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.TRANSACTIONHOOK_TRANSACTIONTYPE_REFUND)
            {
                bQueueMessage = true;
            }

            // With no till data supplied, InitTillInfo(null) fills in only the merchant name,
            // address and phone from the stored config, if it loads.
            if (objTillInformation == null)
            {
                objTillInformation = InitTillInfo(null);
            }

            if (bQueueMessage)
            {
                // Reported to the client as "guishown" false for purchase and refund.
                m_bGUIShown = false;

                // szToken must not be null. Any non-empty token sends the transaction through the
                // token hook with its expiry date.
                if (szToken.Length > 0)
                {
                    TokenTransactionHook objTransaction = new TokenTransactionHook();

                    TokenTransactionHook.TOKENTRANSACTIONHOOK_TRANSACTIONMODE transMode;

                    // Maps the not-present flag onto the token hook's own mode enum: mail order or
                    // presented.
                    if (bCustomerNotPresent)
                    {
                        transMode = TokenTransactionHook.TOKENTRANSACTIONHOOK_TRANSACTIONMODE.TOKENTRANSACTIONHOOK_TRANSACTIONMODE_MAILORDER;
                    }
                    else
                    {
                        transMode = TokenTransactionHook.TOKENTRANSACTIONHOOK_TRANSACTIONMODE.TOKENTRANSACTIONHOOK_TRANSACTIONMODE_PRESENTED;
                    }

                    try
                    {
                        // An exception's message is kept in m_szLastMessage1.
                        // HandleTransactionResult shows it only if the hook left the response code
                        // at not-sent.
                        objRet.m_bReturn = objTransaction.Process(transactionType, transMode, iTransactionAmount, szToken, szExpireDate, szReferenceText, ref objTillInformation, ref objRet.m_objtransactionInfo, ProcessInstruction);
                    }
                    catch (Exception e)
                    {
                        m_szLastMessage1 = e.Message;
                        objRet.m_bReturn = false;
                    }
                }
                else
                {
                    TransactionHook objTransaction = new TransactionHook();

                    try
                    {
                        // This hook takes a customer-present flag, hence the negation of
                        // bCustomerNotPresent.
                        objRet.m_bReturn = objTransaction.Process(transactionType, iTransactionAmount, !bCustomerNotPresent, szReferenceText, ref objTillInformation, ref objRet.m_objtransactionInfo, ProcessInstruction);
                    }
                    catch (Exception e)
                    {
                        m_szLastMessage1 = e.Message;
                        objRet.m_bReturn = false;
                    }
                }
            }
            else
            {
                // Assigning through the property subscribes the new receipt's data event and
                // unsubscribes any previous one before the window starts.
                m_objReceipt = new cSagePayReceipt();

                TransactionHook objTransaction = new TransactionHook();

                m_bGUIShown = true;

                ReceiptProvider objReceiptProvider = new ReceiptProvider();

                // This ensures that the receipts are initialised 
                objReceiptProvider.InitialiseReceipts();

                // Started before Process so the receipt window and its event are live for the
                // whole hook call.
                m_objReceipt.Start(objReceiptProvider); // GUI shows here

                // Transaction should yield until the GUI closes 
                try
                {
                    // Always passes customer-present as true and gives no instruction callback, so
                    // this path sends no prompts to the client.
                    objRet.m_bReturn = objTransaction.Process(transactionType, iTransactionAmount, true, szReferenceText, ref objTillInformation, ref objRet.m_objtransactionInfo);
                }
                catch (Exception e)
                {
                    m_szLastMessage1 = e.Message;
                    objRet.m_bReturn = false;
                }

                // Runs on both success and exception, because the catch above absorbs any error
                // from Process.
                m_objReceipt.Close();
            }

            // Runs on the result of either branch, turning the response code into the text sent to
            // the client.
            HandleTransactionResult(ref objRet);

            return objRet;
        }

        /// <summary>
        /// Timer callback on a thread-pool thread. It sends the step-by-step transaction's status
        /// text to the client only when the text changes. For example, the same text seen on two
        /// consecutive ticks is sent once.
        /// </summary>
        private void PollStatus(object state)
        {
            if (state == null) return;

            if (nonGuiTransaction != null)
            {
                // Reads the shared instance field, so it tracks whichever transaction
                // ProcessNonGuiTransaction started last.
                string? statusMessage = nonGuiTransaction.StatusMessage;
                if (statusMessage != null)
                {
                    // Identical text is skipped, so each 5-second tick sends nothing unless the
                    // status changed.
                    if (lastStatusMessage != statusMessage)
                    {
                        lastStatusMessage = statusMessage;
                        // Goes straight to HandleClientInstruction rather than ProcessInstruction,
                        // so polled status does not change the m_szLastMessage fields.
                        ClientInstruction clientInstruction = new ClientInstruction();
                        clientInstruction.Instruction = ClientInstruction.InstructionType.INSTRUCTIONTYPE_STATUSMESSAGE;
                        clientInstruction.Message1 = statusMessage;
                        HandleClientInstruction(ref clientInstruction);
                    }
                }
            }
        }

        /// <summary>
        /// Drives a step-by-step transaction in this order: StartTransaction, CardEnquiry (blocks
        /// while the card is handled), AuthoriseTransaction, ConfirmTransaction, EndTransaction. A
        /// status poller runs between the start and end steps. Each failure after a successful
        /// start still sends a cancel or confirm and ends the transaction.
        /// </summary>
        public ProcessTransactionResult ProcessNonGuiTransaction(TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE transactionType, int iTransactionAmount, bool bCustomerNotPresent, string szReferenceText, TillInformation objTillInformation, string szToken, string szExpireDate)
        {
            ProcessTransactionResult objRet = new ProcessTransactionResult();

            if (objTillInformation == null)
            {
                objTillInformation = InitTillInfo(null);
            }

            // Each call replaces the shared instance that PollStatus reads.
            nonGuiTransaction = new NonGuiTransactionHook();

            try
            {
                // If the start fails or throws, no poller is created and no later step, including
                // EndTransaction, is called.
                objRet.m_bReturn = nonGuiTransaction.StartTransaction(ref objTillInformation);
                if (objRet.m_bReturn == false)
                {
                    objRet.m_szMessage1 = "Failed To StartTransaction";
                    objRet.m_bReturn = false;
                }
            }
            catch (Exception e)
            {
                objRet.m_szMessage1 = e.Message;
                objRet.m_bReturn = false;
            }

            if (objRet.m_bReturn)
            {
                // The timer is held only in this local, so both branches below must dispose it
                // before EndTransaction. The state true is what lets PollStatus pass its null
                // check.
                var statusPoller = new System.Threading.Timer(this.PollStatus, true, 1000, 5000); // Poll for changes of LastStatusmessage every 5 secs, after a 1 sec delay

                // Cashback stays 0 and is passed unchanged to AuthoriseTransaction, including
                // after a cashback prompt.
                int iCheckOutCashback = 0;
                // Card enquiry always asks for contactless entry.
                NonGuiTransactionHook.NONGUITRANSACTION_DATAENTRY dataEntry = NonGuiTransactionHook.NONGUITRANSACTION_DATAENTRY.NONGUITRANSATION_CONTACTLESS;

                NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE returnCode;

                returnCode = nonGuiTransaction.CardEnquiry(transactionType, iTransactionAmount, dataEntry); // Prompt for card // This won't return until the bank transaction has gone off...

                switch (returnCode)
                {
                    case NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.NONGUITRANSATION_PROCEED:
                        {
                            // Swallow cashback
                            objRet.m_bReturn = true;
                            break;
                        }
                    // Asks the client a question through HandleClientInstruction. m_bReturn keeps
                    // the true set by StartTransaction, so authorisation still follows with zero
                    // cashback.
                    case NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.NONGUITRANSATION_CASHBACKREQUIRED: // Prompt for cashback
                        {
                            ClientInstruction clientInstruction = new ClientInstruction();

                            clientInstruction.Instruction = ClientInstruction.InstructionType.INSTRUCTIONTYPE_QUESTION;
                            clientInstruction.Message1 = "Cashback";
                            clientInstruction.Message2 = "CashBack Required";
                            HandleClientInstruction(ref clientInstruction);

                            break;
                        }
                    // Any other code is reported by its enum name and leads to the cancel branch
                    // below.
                    default:
                        {
                            objRet.m_bReturn = false;
                            objRet.m_szMessage1 = returnCode.ToString();
                            break;
                        }
                }

                if (objRet.m_bReturn) // If cashback was swallowed or is required
                {
                    // Fills m_objtransactionInfo by ref, including the authorisation code used in
                    // the confirm call that follows.
                    returnCode = nonGuiTransaction.AuthoriseTransaction(iCheckOutCashback, ref objRet.m_objtransactionInfo);

                    switch (returnCode)
                    {
                        case NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.NONGUITRANSATION_PROCEED:
                            {
                                // The confirm result becomes the overall success flag, using this
                                // transaction's reference and authorisation code.
                                objRet.m_bReturn = nonGuiTransaction.ConfirmTransaction(NonGuiTransactionHook.NONGUITRANSACTION_CONFIRMTYPE.NONGUITRANSATION_CONFIRM, nonGuiTransaction.TransactionReference, objRet.m_objtransactionInfo.AuthorisationCode, ref objRet.m_objtransactionInfo);
                                break;
                            }
                        case NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.NONGUITRANSATION_AUTHORISECANCEL:
                            {
                                // The cancel confirmation's own result is discarded; the outcome
                                // is false either way.
                                nonGuiTransaction.ConfirmTransaction(NonGuiTransactionHook.NONGUITRANSACTION_CONFIRMTYPE.NONGUITRANSATION_CANCEL, nonGuiTransaction.TransactionReference, objRet.m_objtransactionInfo.AuthorisationCode, ref objRet.m_objtransactionInfo);
                                objRet.m_bReturn = false;
                                break;
                            }
                        // Referred and timed-out outcomes send no confirm or cancel before
                        // EndTransaction.
                        case NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.NONGUITRANSATION_AUTHORISEREFERRED:
                            {
                                objRet.m_bReturn = false;
                                break;
                            }
                        case NonGuiTransactionHook.NONGUITRANSACTION_RETURNCODE.NONGUITRANSATION_TIMEDOUT:
                            {
                                objRet.m_bReturn = false;
                                break;
                            }
                        default:
                            {
                                objRet.m_bReturn = false;
                                objRet.m_szMessage1 = "Unknown Response";
                                break;
                            }
                    }

                    if (statusPoller != null)
                    {
                        statusPoller.Dispose();
                        statusPoller = null;
                    }

                    // Called only after the poller is disposed, so later ticks do not read status
                    // from an ended transaction.
                    nonGuiTransaction.EndTransaction();

                    // Only this branch maps the response code to text. The cancel branch below
                    // keeps the message set by the card-enquiry switch.
                    HandleTransactionResult(ref objRet);
                }
                else
                {
                    if (statusPoller != null)
                    {
                        statusPoller.Dispose();
                        statusPoller = null;
                    }

                    // Cancels with the reference and whatever authorisation code the info object
                    // holds; authorisation has not run on this path.
                    nonGuiTransaction.ConfirmTransaction(NonGuiTransactionHook.NONGUITRANSACTION_CONFIRMTYPE.NONGUITRANSATION_CANCEL, nonGuiTransaction.TransactionReference, objRet.m_objtransactionInfo.AuthorisationCode, ref objRet.m_objtransactionInfo);
                    nonGuiTransaction.EndTransaction();
                } // If we've got the answer for the transaction
            } // If we managed to start the transaction ok

            return objRet;
        }

        /// <summary>
        /// Runs a terminal report, moving onto the form's thread first if needed. Receipt data
        /// produced during the report goes to the client through the receipt event, and the report
        /// text is returned only on success. An exception during re-dispatch returns a default
        /// result.
        /// </summary>
        public ProcessReportResult ProcessReport(ReportHook.REPORTHOOK_REPORTTYPE objReportType, TillInformation objTillInformation)
        {
            ProcessReportResult objRet = new ProcessReportResult();

            bool bReEntered = false;

            if (m_objForm != null && m_objForm.InvokeRequired)
            {
                bReEntered = true;
            }

            if (bReEntered)
            {
                try
                {
                    objRet = (ProcessReportResult)m_objForm.Invoke(objProcessReport, new object[]
                    {
                        objReportType,
                        objTillInformation
                    });
                }
                catch (Exception)
                {
                }
                return objRet;
            }

            ReportHook objReportHook = new ReportHook();

            ReceiptProvider objReceiptProvider = new ReceiptProvider();

            // This ensures that the receipts are initialised 
            objReceiptProvider.InitialiseReceipts();

            // Assigning the new receipt wires its data event before Start, so report output
            // printed as receipts reaches the client.
            m_objReceipt = new cSagePayReceipt();

            m_objReceipt.Start(objReceiptProvider);

            try
            {
                // The hook may update the till information it receives by ref.
                objRet.m_bReturn = objReportHook.Process(ref objTillInformation, objReportType);
            }
            catch (Exception e)
            {
                m_szLastMessage1 = e.Message;
                objRet.m_bReturn = false;
            }

            // Closed whether the report succeeded or threw, because the catch absorbs exceptions.
            m_objReceipt.Close();

            if (objRet.m_bReturn)
            {
                objRet.m_szMessage = "OK";
                // Report text is copied only on success; on failure m_szReport keeps its default.
                objRet.m_szReport = objReportHook.Report;
            }
            else
            {
                objRet.m_szMessage = "Failed To Send Report";
            }

            return objRet;
        }

        /// <summary>
        /// Builds till details in two steps. Fields are read from the request JSON when a decoder
        /// is given, then merchant name, addresses and phone are overwritten from the stored config
        /// when it loads. Operator, receipt, site and till numbers come only from the request, and
        /// stay default when the decoder is null.
        /// </summary>
        private TillInformation InitTillInfo(SimpleJSONRead objDecoder)
        {
            TillInformation objTillInformation = new TillInformation();

            if (objDecoder != null)
            {
                objTillInformation.MerchantName = objDecoder.GetString("MerchantName");
                objTillInformation.Address1 = objDecoder.GetString("Address1");
                objTillInformation.Address2 = objDecoder.GetString("Address2");
                objTillInformation.Address3 = objDecoder.GetString("Address3");
                objTillInformation.Address4 = objDecoder.GetString("Address4");
                objTillInformation.OperatorId = objDecoder.GetString("OperatorId");
                objTillInformation.PhoneNumber = objDecoder.GetString("PhoneNumber");
                objTillInformation.ReceiptNumber = objDecoder.GetString("ReceiptNumber");
                objTillInformation.SiteNumber = objDecoder.GetString("SiteNumber");
                objTillInformation.TillNumber = objDecoder.GetString("TillNumber");
            }

            GuardianConfig objGuardianConfig = new GuardianConfig();

            try
            {
                // A false LoadConfig and an exception are treated alike: no config, so the
                // request's values are kept.
                objGuardianConfig = objGuardianConfig.LoadConfig() ? objGuardianConfig : null;
            }
            catch (Exception)
            {
                objGuardianConfig = null;
            }

            if (objGuardianConfig != null)
            {
                objTillInformation.MerchantName = objGuardianConfig.MerchantName;
                objTillInformation.Address1 = objGuardianConfig.Address1;
                objTillInformation.Address2 = objGuardianConfig.Address2;
                objTillInformation.Address3 = objGuardianConfig.Address3;
                objTillInformation.Address4 = objGuardianConfig.Address4;
                objTillInformation.PhoneNumber = objGuardianConfig.PhoneNumber;
            }

            return objTillInformation;
        }

        /// <summary>
        /// Handles one framed request. It decodes the JSON, connects back to the client's listen
        /// port, then switches on "messagetype". Status and disconnect answer directly in
        /// e.ReplyData. Task, report and transaction requests acknowledge first, do the work, send
        /// the result over the back connection, then set e.Disconnect and close the client.
        /// </summary>
        public override void ProcessPosRequest(ref TcpServerEx.TCPServerEventArgs e, TcpServerEx objServer)
        {
            // Every field below is read from this one decoder; the till data for reports and
            // transactions also comes from it.
            SimpleJSONRead jsonDecode = new SimpleJSONRead(e.Message);
            string response = string.Empty;
            string szMessageType = jsonDecode.GetString("messagetype");

            // A missing or zero EftType falls back to the hook-based system.
            var eftType = (eEFTSystem)jsonDecode.GetInteger("EftType");

            // The back connection to this port carries prompts, receipts and final results while
            // the request itself is still open.
            int clientPort = jsonDecode.GetInteger("ListenPortNo");

            // Direct connection config

            string terminalIp = jsonDecode.GetString("TerminalIP");
            // Terminal address, port, merchant credentials and currency are used only by the
            // direct-terminal branch.
            int terminalPort = jsonDecode.GetInteger("TerminalPort");

            string merchantId = jsonDecode.GetString("MerchantID");
            string clientId = jsonDecode.GetString("ClientID");
            string password = jsonDecode.GetString("Password");
            string currencyCode = jsonDecode.GetString("CurrencyCode");
            // Fallback
            if (eftType == 0)
            {
                eftType = eEFTSystem.eSagePay;
            }
            // Direct the connection
            this.Connect(ref e, clientPort);

            // Matching is case-insensitive; "messagetype" must be present, since ToLower is called
            // on it directly. An unknown type leaves e unchanged and sends no reply.
            switch (szMessageType.ToLower())
            {
                case "status":
                    {
                        response += "{";
                        // Reports the back connection's state as a quoted string, after the
                        // Connect call above.
                        response += Utilities.AddJSONField("connected", Conversions.ToString(ClientConnected), bQuote: true, bAddComma: false);
                        response += "}";
                        // The direct reply is wrapped in start-of-text and end-of-transmission
                        // control characters.
                        e.ReplyData = "\u0002" + response + "\u0004";
                        break;
                    }
                case "starttask":
                    {
                        // Clears any status text left from a previous transaction before the task
                        // runs.
                        m_szLastMessage1 = string.Empty;
                        m_szLastMessage2 = string.Empty;
                        m_szLastMessage3 = string.Empty;
                        m_szLastMessage4 = string.Empty;
                        response = string.Empty;
                        response += "{";
                        response += Utilities.AddJSONField("status", "ProcessStarted", bQuote: true, bAddComma: false);
                        response += "}";
                        // The acknowledgement goes out before the task, which may take a long
                        // time, starts.
                        cTransactionBase.SendClientResponse(ref e, response);
                        // The task type is read from the "reporttype" key, the same key report
                        // requests use.
                        RunTaskHook.GUARDIAN_TASKTYPE taskType = (RunTaskHook.GUARDIAN_TASKTYPE)jsonDecode.GetInteger("reporttype");
                        ProcessReportResult objResult = ProcessTaskCommand(taskType);
                        response = string.Empty;
                        response += "{";
                        response += Utilities.AddJSONField("Message", ((int)eInstructionType.ReportResult).ToString(), bQuote: false, bAddComma: true);
                        response += Utilities.AddJSONField("ResponseMessage", objResult.m_szMessage, bQuote: true, bAddComma: true);
                        response += Utilities.AddJSONField("ReportData", objResult.m_szReport, bQuote: true, bAddComma: true);
                        response += Utilities.AddJSONField("returnValue", Conversions.ToString(objResult.m_bReturn), bQuote: false, bAddComma: false);
                        response += "}";
                        // The final result goes over the back connection. ReplyData is emptied so
                        // no second reply is sent on the request socket, and both connections are
                        // then closed.
                        this.SendMessage(response);
                        e.ReplyData = string.Empty;
                        e.Disconnect = true;
                        CloseClient();
                        break;
                    }
                case "startreport":
                    {
                        response = string.Empty;
                        response += "{";
                        response += Utilities.AddJSONField("status", "ProcessStarted", bQuote: true, bAddComma: false);
                        response += "}";
                        cTransactionBase.SendClientResponse(ref e, response);
                        ReportHook.REPORTHOOK_REPORTTYPE reportType = (ReportHook.REPORTHOOK_REPORTTYPE)jsonDecode.GetInteger("reporttype");
                        // Request till data goes through InitTillInfo, where stored config
                        // overrides the merchant name, addresses and phone.
                        TillInformation objTillInformation = InitTillInfo(jsonDecode);
                        ProcessReportResult objResult = ProcessReport(reportType, objTillInformation);
                        response = string.Empty;
                        response += "{";
                        response += Utilities.AddJSONField("Message", ((int)eInstructionType.ReportResult).ToString(), bQuote: false, bAddComma: true);
                        response += Utilities.AddJSONField("ResponseMessage", objResult.m_szMessage, bQuote: true, bAddComma: true);
                        response += Utilities.AddJSONField("returnValue", Conversions.ToString(objResult.m_bReturn), bQuote: false, bAddComma: false);
                        response += "}";
                        this.SendMessage(response);
                        e.ReplyData = string.Empty;
                        e.Disconnect = true;
                        CloseClient();
                        break;
                    }
                case "starttransaction":
                    {
                        var objTillInformation = InitTillInfo(jsonDecode);

                        TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE transactionType = (TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE)jsonDecode.GetInteger("transactionType");
                        // Converts to minor units with rounding rather than truncation. A value
                        // such as 19.99 can come out just under 1999 after the multiplication, and
                        // a plain cast would give 1998.
                        int iTransactionAmount = (int)Math.Round(jsonDecode.GetDouble("TransactionAmount") * 100.0);
                        bool bCustomerNotPresent = jsonDecode.GetBool("CustomerNotPresent");
                        string referenceText = jsonDecode.GetString("ReferenceText");
                        string token = jsonDecode.GetString("Token");
                        string expireDate = jsonDecode.GetString("ExpireDate");

                        // Only the two known EFT types build a result. Any other type leaves
                        // response empty, and that empty string is still sent below.
                        switch (eftType)
                        {
                            case (eEFTSystem.eSagePay):
                                {


                                    response = string.Empty;
                                    response += "{";
                                    response += Utilities.AddJSONField("status", "ProcessStarted", bQuote: true, bAddComma: false);
                                    response += "}";
                                    cTransactionBase.SendClientResponse(ref e, response);
                                    // Purchase and refund prompts are pushed to the client through
                                    // ProcessInstruction while this call blocks.
                                    ProcessTransactionResult objResult = ProcessTransaction(transactionType, iTransactionAmount, bCustomerNotPresent, referenceText, objTillInformation, token, expireDate);
                                    // The reported TransactionAmount includes cashback: for
                                    // example, 2000 transaction plus 500 cashback is sent as 2500.
                                    var totalAmountOnCard = objResult.m_objtransactionInfo.CashbackAmount + objResult.m_objtransactionInfo.TransactionAmount;

                                    response = string.Empty;
                                    response += "{";
                                    response += Utilities.AddJSONField("Message", ((int)eInstructionType.TransactionResult).ToString(), bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("AuthorisationCode", objResult.m_objtransactionInfo.AuthorisationCode, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("CardClass", ((int)objResult.m_objtransactionInfo.CardClass).ToString(), bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("CardHolderName", objResult.m_objtransactionInfo.CardHolderName, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("CashbackAmount", objResult.m_objtransactionInfo.CashbackAmount.ToString(), bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("CurrencyCode", objResult.m_objtransactionInfo.CurrencyCode, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("CvvResult", ((int)objResult.m_objtransactionInfo.CvvResult).ToString(), bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("DataEntryMethod", ((int)objResult.m_objtransactionInfo.DataEntryMethod).ToString(), bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("MerchantNo", objResult.m_objtransactionInfo.MerchantNo, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("PanFirst6Digits", objResult.m_objtransactionInfo.PanFirst6Digits, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("PanLast4Digits", objResult.m_objtransactionInfo.PanLast4Digits, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("PanLength", objResult.m_objtransactionInfo.PanLength.ToString(), bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("SchemeName", objResult.m_objtransactionInfo.SchemeName, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("TerminalId", objResult.m_objtransactionInfo.TerminalId, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("Token", objResult.m_objtransactionInfo.Token, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("TransactionAmount", totalAmountOnCard.ToString(), bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("TransactionRefNo", objResult.m_objtransactionInfo.TransactionRefNo.ToString(), bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("CustomerReceipt", objResult.m_objtransactionInfo.CustomerReceipt, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("ResponseCode", ((int)objResult.m_objtransactionInfo.ResponseCode).ToString(), bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("ResponseMessage1", objResult.m_szMessage1, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("ResponseMessage2", objResult.m_szMessage2, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("ResponseMessage3", objResult.m_szMessage3, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("ResponseMessage4", objResult.m_szMessage4, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("returnValue", Conversions.ToString(objResult.m_bReturn), bQuote: false, bAddComma: true);
                                    // Reports whether this transaction took the receipt-window
                                    // path.
                                    response += Utilities.AddJSONField("guishown", Conversions.ToString(m_bGUIShown), bQuote: false, bAddComma: false);
                                    response += "}";
                                    break;
                                }
                            case(eEFTSystem.eSagePayDirect):                             
                                {
                                    response = string.Empty;
                                    response += "{";
                                    response += Utilities.AddJSONField("status", "ProcessStarted", bQuote: true, bAddComma: false);
                                    response += "}";
                                    cTransactionBase.SendClientResponse(ref e, response);

                                    // Connects straight to the terminal, reading its client config
                                    // from a fixed folder. The currency code comes from the
                                    // request.
                                    var directTransactionResult = this.ProcessDirectTransaction(
                                    transactionType,
                                    bCustomerNotPresent,
                                    merchantId,
                                    clientId,
                                    password,
                                    iTransactionAmount,
                                    "C:\\SagePay\\guardian\\config",
                                    terminalIp,
                                    terminalPort,
                                    szCurrencyCode: currencyCode);

                                    // The card total here adds gratuity too: sale 2000, cashback
                                    // 500 and gratuity 200 give 2700.
                                    var totalAmountOnCard = directTransactionResult.m_iCashBackAmount + directTransactionResult.m_iSaleAmount + directTransactionResult.m_iGratuityAmount;

                                    response = string.Empty;
                                    response += "{";
                                    response += Utilities.AddJSONField("Message", ((int)eInstructionType.TransactionResult).ToString(), bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("AuthorisationCode", directTransactionResult.m_authCode, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("CardClass", directTransactionResult.m_szCardClass, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("CardHolderName", directTransactionResult.m_szCardHolderName, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("CashbackAmount", directTransactionResult.m_iCashBackAmount.ToString(), bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("GratuityAmount", directTransactionResult.m_iGratuityAmount.ToString(), bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("SaleAmount", directTransactionResult.m_iSaleAmount.ToString(), bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("CurrencyCode", directTransactionResult.m_szCurrencyCode, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("CvvResult", directTransactionResult.m_szCvvResult, bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("DataEntryMethod", directTransactionResult.m_szDataEntryMethod, bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("MerchantNo", directTransactionResult.m_szMerchantNo, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("PanFirst6Digits", directTransactionResult.m_szPanFirst6Digits, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("PanLast4Digits", directTransactionResult.m_szPanLast4Digits, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("PanLength", directTransactionResult.m_iPanLength.ToString(), bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("SchemeName", directTransactionResult.m_szSchemeName, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("TerminalId", directTransactionResult.m_szTerminalID, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("Token", directTransactionResult.m_szToken, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("TransactionAmount", totalAmountOnCard.ToString(), bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("TransactionRefNo", directTransactionResult.m_iTransactionRefNo.ToString(), bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("CustomerReceipt", directTransactionResult.m_szCustomerReceipt, bQuote: true, bAddComma: true);
                                    // 0 means the terminal answered, whether approved or declined;
                                    // 1 means connection, login or the authorisation call failed.
                                    response += Utilities.AddJSONField("ResponseCode", directTransactionResult.m_iResponseCode.ToString(), bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("ResponseMessage1", directTransactionResult.m_szMessage1, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("ResponseMessage2", directTransactionResult.m_szMessage2, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("ResponseMessage3", directTransactionResult.m_szMessage3, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("ResponseMessage4", directTransactionResult.m_szMessage4, bQuote: true, bAddComma: true);
                                    response += Utilities.AddJSONField("returnValue", Conversions.ToString(directTransactionResult.m_bReturn), bQuote: false, bAddComma: true);
                                    response += Utilities.AddJSONField("guishown", Conversions.ToString(m_bGUIShown), bQuote: false, bAddComma: false);
                                    response += "}";

                                    break;
                                }
                                
                        }
                        
                        // Shared by both EFT branches: send the result on the back connection,
                        // suppress the direct reply, then disconnect.
                        this.SendMessage(response);
                        e.ReplyData = string.Empty;
                        e.Disconnect = true;
                        CloseClient();
                        break;
                    }
                // CloseClient runs first, so the "connected" value reported is the state after
                // closing.
                case "disconnect":
                    {
                        CloseClient();
                        response += "{";
                        response += Utilities.AddJSONField("connected", Conversions.ToString(ClientConnected), bQuote: true, bAddComma: false);
                        response += "}";
                        e.ReplyData = "\u0002" + response + "\u0004";
                        e.Disconnect = true;
                        break;
                    }
            }
        }

        /// <summary>
        /// Runs a terminal task on the form's thread, re-dispatching if needed. Success means only
        /// that Run did not throw. An exception's message becomes m_szMessage, m_szReport is never
        /// filled, and an exception during re-dispatch returns a default result.
        /// </summary>
        private ProcessReportResult ProcessTaskCommand(RunTaskHook.GUARDIAN_TASKTYPE TaskCommand)
        {
            ProcessReportResult objRet = new ProcessReportResult();

            bool bReEntered = false;

            if (m_objForm != null && m_objForm.InvokeRequired)
            {
                bReEntered = true;
            }

            if (bReEntered)
            {
                try
                {
                    objRet = (ProcessReportResult)m_objForm.Invoke(objProcessTaskCommand, new object[]
                    {
                        TaskCommand
                    });
                }
                catch (Exception)
                {
                }
                return objRet;
            }

            RunTaskHook objTaskHook = new RunTaskHook();

            try
            {
                objTaskHook.Run(TaskCommand);
                objRet.m_bReturn = true;
            }
            catch (Exception e)
            {
                objRet.m_bReturn = false;
                objRet.m_szMessage = e.Message;
            }

            return objRet;
        }

        /// <summary>
        /// Callback passed to the purchase and refund hooks. It records status lines for later use
        /// by HandleTransactionResult, then forwards every instruction to the client. A status
        /// containing "DISCONNECTING FROM SERVER" clears the stored lines instead, so that text is
        /// never reported as the result.
        /// </summary>
        public void ProcessInstruction(ref ClientInstruction clientInstruction)
        {
            if (clientInstruction.Instruction == ClientInstruction.InstructionType.INSTRUCTIONTYPE_STATUSMESSAGE)
            {
                // The search is case-sensitive and culture-sensitive. Message1 must not be null on
                // status instructions.
                if (clientInstruction.Message1.IndexOf("DISCONNECTING FROM SERVER") > -1)
                {
                    m_szLastMessage1 = string.Empty;
                    m_szLastMessage2 = string.Empty;
                    m_szLastMessage3 = string.Empty;
                    m_szLastMessage4 = string.Empty;
                }
                else
                {
                    m_szLastMessage1 = clientInstruction.Message1;
                    m_szLastMessage2 = clientInstruction.Message2;
                    m_szLastMessage3 = clientInstruction.Message3;
                    m_szLastMessage4 = clientInstruction.Message4;
                }
            }
            else
            {
                // Any non-status instruction, such as a question, clears the stored lines. A later
                // not-sent result then shows the default text unless another status arrives first.
                m_szLastMessage1 = string.Empty;
                m_szLastMessage2 = string.Empty;
                m_szLastMessage3 = string.Empty;
                m_szLastMessage4 = string.Empty;
            }

            // Runs for every instruction type, after the stored lines are updated.
            HandleClientInstruction(ref clientInstruction);
        }

        /// <summary>
        /// Serialises every instruction field to JSON and sends it on the back connection, waiting
        /// for the client's reply. For questions and operator input, the answer is written back
        /// into the ref parameter so the calling hook can read it.
        /// </summary>
        private void HandleClientInstruction(ref ClientInstruction clientInstruction)
        {
            string response = "{";
            response += Utilities.AddJSONField("Message", ((int)clientInstruction.Instruction).ToString(), bQuote: false, bAddComma: true);
            response += Utilities.AddJSONField("Message1", clientInstruction.Message1, bQuote: true, bAddComma: true);
            response += Utilities.AddJSONField("Message2", clientInstruction.Message2, bQuote: true, bAddComma: true);
            response += Utilities.AddJSONField("Message3", clientInstruction.Message3, bQuote: true, bAddComma: true);
            response += Utilities.AddJSONField("Message4", clientInstruction.Message4, bQuote: true, bAddComma: true);
            response += Utilities.AddJSONField("ValueType", ((int)clientInstruction.ValueType).ToString(), bQuote: false, bAddComma: true);
            // The receipt flag is sent unquoted, as its VB string form.
            response += Utilities.AddJSONField("CustomerReceiptData", Conversions.ToString(clientInstruction.CustomerReceiptData), bQuote: false, bAddComma: true);
            response += Utilities.AddJSONField("MaxValueLength", clientInstruction.MaxValueLength.ToString(), bQuote: false, bAddComma: true);
            response += Utilities.AddJSONField("MinValueLength", clientInstruction.MinValueLength.ToString(), bQuote: false, bAddComma: true);
            response += Utilities.AddJSONField("PrintData", clientInstruction.PrintData, bQuote: true, bAddComma: false);
            response += "}";

            // A null result leaves the instruction unchanged, so the hook sees its default answer.
            TCPClientEx.cGetPacketResult packetResult = this.SendMessage(response);
            if (packetResult != null)
            {
                SimpleJSONRead jsonDecode = new SimpleJSONRead(packetResult.Data);

                switch (clientInstruction.Instruction)
                {
                    case (ClientInstruction.InstructionType.INSTRUCTIONTYPE_QUESTION):
                        {
                            // The client's yes/no answer goes back to the hook through the ref
                            // parameter.
                            clientInstruction.QuestionResponse = jsonDecode.GetBool("QuestionResponse");
                            break;
                        }
                    case (ClientInstruction.InstructionType.INSTRUCTIONTYPE_OPERATORINPUT):
                        {
                            // The reply key matches the instruction's property name; the value is
                            // copied back unchanged.
                            clientInstruction.EnterdValue = jsonDecode.GetString("EnterdValue");
                            break;
                        }

                }
            }
        }

        /// <summary>
        /// Handles receipt data from the current receipt object. It sends the text, its type and
        /// the signature flag to the client as one message and ignores any reply.
        /// </summary>
        private void m_objReceipt_onReceiptData(object sender, string szData, bool bSignature, string szType)
        {
            string response = string.Empty;

            response += "{";
            response += Utilities.AddJSONField("message", ((int)eInstructionType.ReceiptData).ToString(), bQuote: false, bAddComma: true);
            response += Utilities.AddJSONField("reportdata", szData, bQuote: true, bAddComma: true);
            response += Utilities.AddJSONField("type", szType, bQuote: true, bAddComma: true);
            response += Utilities.AddJSONField("signature", Conversions.ToString(bSignature), bQuote: false, bAddComma: false);
            response += "}";

            this.SendMessage(response);
        }
    }
}
