/*
 * Bridges a POS client and Verifone payment devices: POS requests arrive as JSON through
 * ProcessPosRequest, which looks up the device instance for the terminal IP and EFT number, opens
 * a client connection back to the POS, and dispatches on the message type. Starting a transaction
 * or pay-at-table session subscribes the Instance_* handlers to the device instance. Those
 * handlers forward device events to the POS through SendMessage and feed the POS replies back to
 * the device. The listen port, printing mode, device mode and last request arguments are kept in
 * fields by each request and read later by those handlers. Sessions end by closing the client,
 * closing the instance and unsubscribing the handlers.
 */
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Collections;
using Microsoft.VisualBasic.CompilerServices;
using static EFTConnectV3.cTransactionBase;
using static EFTConnectV3.TCPClientEx;
using static EFTConnectV3.TcpServerEx;


namespace EFTConnectV3
{

    /// <summary>
    /// Runs as the transaction handler for one POS session, taking device events and POS requests
    /// in turn through the shared fields below.
    /// </summary>
    public class cVerifonePsdkTransaction : cTransactionBase
    {
        /// <summary>
        /// Owning form, used only to look up device instances by terminal IP, comms mode and EFT
        /// number.
        /// </summary>
        Form1 m_objForm;
        /// <summary>
        /// Port from the latest request's ListenPortNo, reused by the pay-at-table handler to open
        /// its own connection back to the POS.
        /// </summary>
        int m_iListenPort;

        /// <summary>
        /// Arguments of the latest POS request, kept so the pay-at-table handler can reconnect
        /// outside a request.
        /// </summary>
        TCPServerEventArgs m_objTCPServerEventArgs;

        private string m_szSessionId = "";

        /// <summary>
        /// Defaults to ePDQ until a request supplies EFTPrinting; only ePDQ makes the result
        /// handler build and send receipts.
        /// </summary>
        private eEFTPrinting m_eftPrinting = eEFTPrinting.ePDQ;

        /// <summary>
        /// Overwritten from EftMode on every request and compared against an instance's current
        /// mode to detect a clash between counter and pay-at-table use.
        /// </summary>
        private PsdkInstance.DeviceModes m_eDeviceMode = PsdkInstance.DeviceModes.PayAtCounter;

        /// <summary>
        /// Only stores the form and session id; no connection is made until a request arrives.
        /// </summary>
        public cVerifonePsdkTransaction(Form1 objForm, string szSessionId)
        {
            m_objForm = objForm;
            m_szSessionId = szSessionId;
        }

        /// <summary>
        /// Passes the PAT stage as its integer in string form, plus the query data, to the POS as a
        /// PATEnquiry. The outcome goes back to the device by setting m_bIsError and ResponseData
        /// on e. A failed send marks e as an error and carries the send error text.
        /// </summary>
        private void Instance_OnPayAtTableEvent(object sender, PsdkInstance.PatEventArgs e)
        {
            //we need to create a new connection and send this event to the pos. This is because we are using a socket connection and don't want to interupt the main pos session
            Connect(ref m_objTCPServerEventArgs, m_iListenPort);

            // The trailing true asks for a reply, which is what the JSON read below depends on.
            cGetPacketResult objResult = SendMessage(eInstructionType.PATEnquiry, e.m_szQueryData, true, "", "", "", "", false,
                ((int)e.m_ePatStage).ToString(), e.m_szTerminalIP, e.m_iEftNo, e.m_iResponseTimeout, e.m_eValueType);

            if (!objResult.m_bError)
            {
                SimpleJSONRead objJsonRead = new SimpleJSONRead(objResult.Data);
                // The key is read exactly as spelled here, so it has to match the POS reply field
                // name character for character.
                e.m_bIsError = objJsonRead.GetBool("IsErrror");
                e.ResponseData = objJsonRead.GetString("ResponseData");
            } else
            {
                e.m_bIsError = true;
                e.ResponseData = objResult.m_szError;
            }
            
        }

        /// <summary>
        /// Forwards a device status event to the POS with all of its prompt fields, then acts on
        /// the POS reply. Only ShowButtonPrompt and GetValue replies are passed back to a device;
        /// any other message type in the reply is ignored, as is a failed send.
        /// </summary>
        private void Instance_OnStatusMessage(object sender, PsdkInstance.StatusEventArgs e)
        {
            cGetPacketResult objResult = SendMessage(e.m_eMsgType, e.m_szResponseMessage, e.m_bReturnValue, e.m_szMessage1, e.m_szMessage2, e.m_szMessage3, e.m_szMessage4,
                e.m_bclearbuttons, e.m_szItemData, e.m_szTerminalIp, e.m_iEftNo, e.m_iResponseTimeout, e.m_eValueType);

            if (!objResult.m_bError)
            {
                SimpleJSONRead objJsonRead = new SimpleJSONRead(objResult.Data);

                string szResponseMessage = objJsonRead.GetString("Status");
                // The reply's Message field is cast to the instruction type, and that cast decides
                // which case below runs.
                eInstructionType eInstructionType = (eInstructionType)objJsonRead.GetInteger("Message");
                string szItemData = objJsonRead.GetString("ItemData");
                int iValueType = objJsonRead.GetInteger("ValueType");
                int iButtonResponse = objJsonRead.GetInteger("ButtonResponse");
                string szEnterdValue = objJsonRead.GetString("EnterdValue");
                int iEftNo = objJsonRead.GetInteger("eftno");
                string szTerminalIp = objJsonRead.GetString("TerminalIP");

                // The instance is found again from the terminal IP and EFT number in the reply,
                // not from the sender, so a reply naming no open instance does nothing.
                switch (eInstructionType)
                {
                    case eInstructionType.ShowButtonPrompt:
                        // ItemData carries the prompt's input type as a number in text form; for
                        // example "3" becomes input type 3 before being handed to the device with
                        // the button pressed.
                        VerifoneSdk.InputType eButton = (VerifoneSdk.InputType)Utilities.StringToInt(szItemData);
                        PsdkInstance objInstance = m_objForm.GetPsdkInstance(szTerminalIp, PsdkInstance.CommsMode.Tcpip, iEftNo);
                        if (objInstance != null)
                        {
                            objInstance.HandleShowButtonPrompt(eButton, iButtonResponse);
                        }
                        break;

                    case eInstructionType.GetValue:
                        // Same lookup as the button case, but the typed value from EnterdValue is
                        // what goes to the device.
                        VerifoneSdk.InputType eItem = (VerifoneSdk.InputType)Utilities.StringToInt(szItemData);
                        PsdkInstance objInstance2 = m_objForm.GetPsdkInstance(szTerminalIp, PsdkInstance.CommsMode.Tcpip, iEftNo);
                        if (objInstance2 != null)
                        {
                            objInstance2.HandleGetValuePrompt(eItem, szEnterdValue);
                        }
                        break;
                }
            }
        }
        /// <summary>
        /// Always reports CardPresented to the POS whatever message type the event carries; the POS
        /// reply is not used.
        /// </summary>
        private void Instance_OnTransactionStart(object sender, PsdkInstance.StatusEventArgs e)
        {
            cGetPacketResult objResult = SendMessage(eInstructionType.CardPresented, e.m_szResponseMessage, e.m_bReturnValue, e.m_szMessage1, e.m_szMessage2, e.m_szMessage3, e.m_szMessage4,
                e.m_bclearbuttons, e.m_szItemData, e.m_szTerminalIp, e.m_iEftNo, e.m_iResponseTimeout, e.m_eValueType);
        }

        /// <summary>
        /// Ends a pay-at-table session in full: the device instance and the POS client are closed
        /// and this object stops listening to the instance.
        /// </summary>
        private void Instance_OnPatSessionEnd(object sender)
        {
            PsdkInstance objInstance = (PsdkInstance)sender;

            objInstance.CloseInstance();
            CloseClient();
            RemoveHandlers(objInstance);
        }

        /// <summary>
        /// Mirrors AddHandlers event for event. C# removes one subscription per -=, so each
        /// AddHandlers call needs one RemoveHandlers call or later events reach this object more
        /// than once.
        /// </summary>
        private void RemoveHandlers(PsdkInstance objInstance)
        {
            objInstance.OnTransactionResult -= Instance_OnTransactionResult;
            objInstance.OnStatusMessage -= Instance_OnStatusMessage;
            objInstance.OnTransactionSent -= Instance_OnTransactionSent;
            objInstance.OnSessionEnded -= Instance_OnSessionEnded;
            objInstance.OnTransactionStart -= Instance_OnTransactionStart;
            objInstance.OnPayAtTableEvent -= Instance_OnPayAtTableEvent;
            objInstance.OnPatSessionEnd -= Instance_OnPatSessionEnd;
        }

        /// <summary>
        /// EndSession runs in every mode; the instance, client and handlers are torn down only
        /// outside PayAtTable, because a pay-at-table session outlives a single payment and is
        /// ended through OnPatSessionEnd or endpayattable.
        /// </summary>
        private void Instance_OnSessionEnded(object sender, PsdkInstance.SessionEventArgs e)
        {
            //we do not disconnect when we are using pay at table mode as this is still being used
            PsdkInstance objInstance = (PsdkInstance)sender;

            objInstance.EndSession();

            if (e.m_eDeviceMode != PsdkInstance.DeviceModes.PayAtTable)
            {
                CloseClient();
                objInstance.CloseInstance();
                RemoveHandlers(objInstance);
            }
        }

        /// <summary>
        /// Tells the POS the transaction has gone to the host, giving the sender's terminal IP and
        /// EFT number so the POS can match the device; the 300 timeout and numeric value type are
        /// fixed.
        /// </summary>
        private void Instance_OnTransactionSent(object sender)
        {
            PsdkInstance objInstance = (PsdkInstance)sender;

            cGetPacketResult objResult = SendMessage(eInstructionType.TransactionSent, "", true, "", "", "", "", true,
                "", objInstance.TerminalIp, objInstance.EftNo, 300, eSagePayGetValueType.Numeric);
        }

        /// <summary>
        /// Turns a non-approved result into the display text sent as ResponseMessage1; for example
        /// VOID_DECLINED gives "VOID DECLINED", and any value not listed gives "Unknown".
        /// </summary>
        private string AuthResultString(VerifoneSdk.AuthorizationResult eResult)
        {
            switch (eResult)
            {
                case VerifoneSdk.AuthorizationResult.AUTHORIZED:
                    return "AUTHORIZED";
                case VerifoneSdk.AuthorizationResult.DECLINED:
                    return "DECLINED";
                case VerifoneSdk.AuthorizationResult.USER_CANCELLED:
                    return "USER CANCELLED";
                case VerifoneSdk.AuthorizationResult.CANCELLED_EXTERNALLY:
                    return "CANCELLED EXTERNALLY";
                case VerifoneSdk.AuthorizationResult.AUTHORIZED_EXTERNALLY:
                    return "AUTHORIZED EXTERNALLY";
                case VerifoneSdk.AuthorizationResult.CASH_VERIFIED:
                    return "CASH VERIFIED";
                case VerifoneSdk.AuthorizationResult.VOIDED:
                    return "VOIDED";
                case VerifoneSdk.AuthorizationResult.VOID_DECLINED:
                    return "VOID DECLINED";
                case VerifoneSdk.AuthorizationResult.REFUNDED:
                    return "REFUNDED";
                case VerifoneSdk.AuthorizationResult.REFUND_DECLINED:
                    return "REFUND DECLINED";
                case VerifoneSdk.AuthorizationResult.IN_PROGRESS:
                    return "IN PROGRESS";
                case VerifoneSdk.AuthorizationResult.MERCHANT_ACTION_REQUIRED:
                    return "MERCHANT ACTION REQUIRED";
                case VerifoneSdk.AuthorizationResult.DEVICE_CANCELLED:
                    return "DEVICE CANCELLED";
                case VerifoneSdk.AuthorizationResult.HOST_RESPONSE_TIMEOUT:
                    return "HOST RESPONSE TIMEOUT";
                case VerifoneSdk.AuthorizationResult.REVERSED:
                    return "REVERSED";
                default:
                    return "Unknown";
            }
        }

        /// <summary>
        /// Despite the name, a line matches when it contains any header anywhere: with header "HIGH
        /// STREET", the line "  HIGH STREET  " counts. Null or empty lines never match, so they
        /// stay in the body, and empty headers are skipped so they cannot match every line.
        /// </summary>
        private bool StartsWithHeader(ArrayList arrHeaders, string szLine)
        {
            if (!String.IsNullOrEmpty(szLine))
            {
                foreach(string szHeader in arrHeaders)
                {
                    if (!String.IsNullOrEmpty(szHeader))
                    {
                        //if we find the header anywhere in the line then we consider it a match
                        if (szLine.Contains(szHeader))
                        {
                            return true;
                        }
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Turns the payment outcome into the POS transaction-result message (Message 9999),
        /// sending any receipts first. A null eventMsg still produces a result, with returnValue
        /// false and empty card fields. A present eventMsg without PayMentResult reports its
        /// ErrorMessage as the decline text. After sending, the POS reply can set
        /// TransactionComplete and ReceiptText on the session arguments.
        /// </summary>
        private void Instance_OnTransactionResult(object sender, PsdkInstance.PaymentSession eventMsg)
        {
            PsdkInstance objInstance = (PsdkInstance)sender;

            bool bAuth = false;
            long iAuthorisedAmount = 0;
            long iCashbackAmount = 0;
            long iGratuityAmount = 0;

            string szAuthResult = "";
            string szPanFirst6Digits = "";
            string szPanLast4Digits = "";
            int iPanLength = 0;
            string szAuthorisationCode = "";
            string szTokenNo = "";
            string szTransactionRefNo = "";
            string szSchemeName = "";
            string szCurrencyCode = "";

            if (eventMsg != null)
            {
                if ((eventMsg.PayMentResult != null))
                {
                    //process receipts

                    if ((m_eftPrinting == eEFTPrinting.ePDQ) && (eventMsg.PayMentResult.Receipts != null))
                    {
                        // One print message goes to the POS for each receipt type returned by the
                        // device, such as separate merchant and customer copies.
                        foreach (VerifoneSdk.ReceiptType eReceiptType in eventMsg.PayMentResult.Receipts.Keys)
                        {
                            VerifoneSdk.Receipt objReceipt = eventMsg.PayMentResult.Receipts[eReceiptType];

                            if (objReceipt != null)
                            {
                                ArrayList arrBodyData = new ArrayList();
                                ArrayList arrHeaderData = new ArrayList();

                                // Business information is split on newline only; a line becomes a
                                // header only if it ends in "<br>", so a line with any other
                                // ending is left out of the header.
                                string[] BusinessInfo = objReceipt.BusinessInfo.Split('\n');
                                string[] AsPlainText = objReceipt.AsPlainText.Split('\n');

                                foreach (string szString in BusinessInfo)
                                {
                                    if (szString.EndsWith("<br>"))
                                    {
                                        string szNewString = szString;

                                        //we need to remove the HTML tags
                                        szNewString = szNewString.Replace("<br>", "");
                                        szNewString = szNewString.Replace("<b>", "");
                                        szNewString = szNewString.Replace("</b>", "");

                                        arrHeaderData.Add(szNewString);
                                    }
                                }

                                // Plain-text lines that repeat a header are dropped, so the shop
                                // details print once in the bold header rather than again in the
                                // body.
                                foreach (string szString in AsPlainText)
                                {
                                    if (!StartsWithHeader(arrHeaderData, szString))
                                    {
                                        arrBodyData.Add(szString);
                                    }
                                }

                                List<ReceiptDataRec> aReceiptData = new List<ReceiptDataRec>();

                                //set receipt header

                                foreach (string szString in arrHeaderData)
                                {
                                    ReceiptDataRec objLine = new ReceiptDataRec();

                                    objLine.m_bBold = true;
                                    objLine.m_eJustification = ReceiptDataRec.eJustify.eCentre;
                                    objLine.m_eLineType = ReceiptDataRec.eLineType.eText;
                                    objLine.m_szText = szString;

                                    aReceiptData.Add(objLine);
                                }

                                //set receipt body

                                foreach (string szString in arrBodyData)
                                {
                                    ReceiptDataRec objLine = new ReceiptDataRec();

                                    objLine.m_bBold = false;
                                    objLine.m_eJustification = ReceiptDataRec.eJustify.eLeft;
                                    objLine.m_eLineType = ReceiptDataRec.eLineType.eText;
                                    objLine.m_szText = szString;

                                    aReceiptData.Add(objLine);
                                }

                                //we send on a new session as we end the PED session on each payment

                                SendPrintDataMessage(aReceiptData, Conversions.ToString(objReceipt.ReceiptType.Value), objInstance.TerminalIp,
                                    objInstance.EftNo, true);
                            }
                        }
                    }

                    // Only these three results set returnValue true and leave ResponseMessage1
                    // empty; every other result, including IN_PROGRESS, reports failure with its
                    // text from AuthResultString.
                    switch (eventMsg.PayMentResult.AuthResult.Value)
                    {
                        case VerifoneSdk.AuthorizationResult.AUTHORIZED:
                        case VerifoneSdk.AuthorizationResult.AUTHORIZED_EXTERNALLY:
                        case VerifoneSdk.AuthorizationResult.REFUNDED:
                            bAuth = true;
                            break;

                        default:
                            szAuthResult = AuthResultString(eventMsg.PayMentResult.AuthResult.Value);
                            break;
                    }

                    // Amounts and card details are filled in only for approved results; declines
                    // send zero amounts and empty card fields.
                    if (bAuth)
                    {
                        // Amounts go to the POS in minor units: Value 1250 at Scale 2 gives 12.50,
                        // times 100 gives 1250. Math.Round defaults to banker's rounding, which
                        // only matters if the product is not already whole.
                        iAuthorisedAmount = (long)Math.Round(GetDecimalValue(eventMsg.PayMentResult.Amounts.Total) * 100);
                        iCashbackAmount = (long)Math.Round(GetDecimalValue(eventMsg.PayMentResult.Amounts.Cashback) * 100);
                        iGratuityAmount = (long)Math.Round(GetDecimalValue(eventMsg.PayMentResult.Amounts.Gratuity) * 100);
                        szTransactionRefNo = eventMsg.PayMentResult.RetrievalReferenceNumber;
                        szAuthorisationCode = eventMsg.PayMentResult.AuthCode;
                        szCurrencyCode = eventMsg.PayMentResult.Currency;
                        // By default the token is the device's app-specific data encoded as
                        // Base64.
                        szTokenNo = Utilities.ToBase64String(eventMsg.PayMentResult.AppSpecificData);

                        if (eventMsg.PaySessionArgs != null)
                        {
                            // Only an increment on an existing pre-auth swaps in the token the POS
                            // supplied; other transaction types keep the Base64 app-specific data.
                            if ((eventMsg.PaySessionArgs.TransType == VerifoneSdk.TransactionType.PRE_AUTH_INC) && (eventMsg.PaySessionArgs.Token.Length > 0))
                            {
                                //in verifone they do not return the token in the app specific data because for PED tokens - which are the same as we
                                //have passed in we simply return the same token or if its a new token then we use that

                                szTokenNo = eventMsg.PaySessionArgs.Token;
                            }
                        }

                        if (eventMsg.PayMentResult.CardInformation != null)
                        {
                            // The card PAN field is sent under PanFirst6Digits as given by the
                            // device; no trimming to six digits is done here.
                            szPanFirst6Digits = eventMsg.PayMentResult.CardInformation.CardPan;
                            szPanLast4Digits = eventMsg.PayMentResult.CardInformation.PanLast4;
                            szSchemeName = eventMsg.PayMentResult.CardInformation.PaymentSchemeName;
                        }
                    }
                }
                else
                {
                    bAuth = false;
                    szAuthResult = eventMsg.ErrorMessage;
                }
            }

            // This payload is assembled field by field as a string; its keys and Message 9999 have
            // to match what the POS expects for a transaction result, as in RespondError.
            string szJsonData = string.Empty;
            szJsonData += "{";
            szJsonData += Utilities.AddJSONField("Message", (9999).ToString(), false, true);
            szJsonData += Utilities.AddJSONField("ResponseMessage1", szAuthResult, true, true);
            szJsonData += Utilities.AddJSONField("returnValue", Conversions.ToString(bAuth), false, true);

            // Tracking fields echo the values the POS sent in starttransaction, so the POS can
            // match this result to the request it made.
            if (eventMsg != null && eventMsg.PaySessionArgs != null)
            {
                szJsonData += Utilities.AddJSONField("TrackType", eventMsg.PaySessionArgs.TrackType.ToString(), true, true);
                szJsonData += Utilities.AddJSONField("TrackOffset", eventMsg.PaySessionArgs.TrackOFfset.ToString(), true, true);
                szJsonData += Utilities.AddJSONField("TransPos", eventMsg.PaySessionArgs.TransPos.ToString(), true, true);
                szJsonData += Utilities.AddJSONField("TrackType", eventMsg.PaySessionArgs.TrackType.ToString(), false, true);
                szJsonData += Utilities.AddJSONField("TrackOffset", eventMsg.PaySessionArgs.TrackOFfset.ToString(), false, true);
                szJsonData += Utilities.AddJSONField("TransPos", eventMsg.PaySessionArgs.TransPos.ToString(), false, true);
                szJsonData += Utilities.AddJSONField("IsCash", Conversions.ToString(eventMsg.PaySessionArgs.IsCash), false, true);
            }

            if (eventMsg != null && eventMsg.PayMentResult != null)
            {
                szJsonData += Utilities.AddJSONField("MerchantId", eventMsg.PayMentResult.MerchantId, true, true);
                szJsonData += Utilities.AddJSONField("TerminalId", eventMsg.PayMentResult.TerminalId, true, true);
            }

            szJsonData += Utilities.AddJSONField("PanFirst6Digits", szPanFirst6Digits, true, true);
            szJsonData += Utilities.AddJSONField("PanLength", iPanLength.ToString(), false, true);
            szJsonData += Utilities.AddJSONField("PanLast4Digits", szPanLast4Digits, true, true);
            szJsonData += Utilities.AddJSONField("AuthorisationCode", szAuthorisationCode, true, true);
            szJsonData += Utilities.AddJSONField("Token", szTokenNo, true, true);
            szJsonData += Utilities.AddJSONField("TransactionRefNo", szTransactionRefNo, true, true);
            szJsonData += Utilities.AddJSONField("SchemeName", szSchemeName, true, true);
            szJsonData += Utilities.AddJSONField("CurrencyCode", szCurrencyCode, true, true);
            // objInstance comes from the sender, so terminal IP and EFT number are present even
            // when eventMsg is null.
            szJsonData += Utilities.AddJSONField("TerminalIp", (objInstance.TerminalIp), true, true);
            szJsonData += Utilities.AddJSONField("EftNo", (objInstance.EftNo).ToString(), false, true);
            szJsonData += Utilities.AddJSONField("TransactionAmount", iAuthorisedAmount.ToString(), false, true);
            szJsonData += Utilities.AddJSONField("CashbackAmount", iCashbackAmount.ToString(), false, true);
            szJsonData += Utilities.AddJSONField("GratuityAmount", iGratuityAmount.ToString(), false, false);
            szJsonData += "}";

            // This overload returns the POS reply; a null result or an error leaves the session
            // arguments unchanged.
            cGetPacketResult objResult = SendMessage(szJsonData);

            if (objResult != null && !objResult.m_bError && eventMsg != null && eventMsg.PaySessionArgs != null)
            {
                SimpleJSONRead objJsonRead = new SimpleJSONRead(objResult.Data);
                eventMsg.PaySessionArgs.TransactionComplete = objJsonRead.GetBool("TransactionComplete");
                // The POS returns receipt text in Base64; it is decoded before being stored on the
                // session arguments.
                eventMsg.PaySessionArgs.ReceiptText = Utilities.FromBase64String(objJsonRead.GetString("ReceiptText"));
            }
        }

        /// <summary>
        /// Converts the device's scaled integer into a double by dividing by ten to the power
        /// Scale, with the divisor built as text: Scale 3 gives "1000", so Value 12345 becomes
        /// 12.345. Scale 0 or negative leaves the value as it is, and a null input gives 0.
        /// </summary>
        private double GetDecimalValue(VerifoneSdk.Decimal obj)
        {
            double rtn = 0;

            if ((obj != null))
            {
                long lValue = obj.Value;
                string szValue = "";

                int divider = 0;

                if (obj.Scale > 0)
                {
                    // Padding an empty string yields exactly Scale zeros, for example "00" for
                    // Scale 2, which the "1" prefix turns into "100".
                    szValue = szValue.PadLeft(obj.Scale, '0');

                    szValue = "1" + szValue;

                    divider = Utilities.StringToInt(szValue);
                }

                if (divider > 0)
                {
                    rtn = ((double)lValue / (double)divider);
                } else
                {
                    rtn = (double)lValue;
                }
                

            }

            return rtn;
        }

        /// <summary>
        /// Dispatches one JSON request from the POS by its messagetype, compared in lower case.
        /// Listen port, printing mode and device mode are stored in fields first so event handlers
        /// raised later use this request's settings. An unknown message type sends no reply.
        /// </summary>
        public override void ProcessPosRequest(ref TCPServerEventArgs e, TcpServerEx objServer)
        {
            SimpleJSONRead objRead = new SimpleJSONRead(e.Message);

            string szJsonData = string.Empty;

            int iEftNo = objRead.GetInteger("eftno");
            string szMessageType = objRead.GetString("messagetype");
            string szTerminalIP = objRead.GetString("TerminalIP");
            string szClientID = objRead.GetString("ClientID");
            string szMerchantId = objRead.GetString("MerchantId");
            string szPassword = objRead.GetString("Password");
            // MainMode selects how starttransaction maps to a device transaction type: plain
            // payment, token capture or pre-auth increment.
            enumChipPinMode eChipPinMode = (enumChipPinMode)objRead.GetInteger("MainMode");
            bool bPromptGratuity = objRead.GetBool("PromptForGratuityOnPED");
            int iCashMediaNo = objRead.GetInteger("CashMediaNo");

            m_iListenPort = objRead.GetInteger("ListenPortNo");
            m_eftPrinting = (eEFTPrinting)objRead.GetInteger("EFTPrinting");

            m_eDeviceMode = (PsdkInstance.DeviceModes)objRead.GetInteger("EftMode");

            //check to see if we already have a session open for the terminal and eftno

            PsdkInstance objInstance = m_objForm.GetPsdkInstance(szTerminalIP, PsdkInstance.CommsMode.Tcpip,
                iEftNo);

            m_objTCPServerEventArgs = e;

            //we connect the client on every message because the socket connection can be lost, especially in Pay at table mode where
            //another connection is made to show the keypad and at the end of this connection the original socket connection is lost

            Connect(ref e, m_iListenPort);

            switch (szMessageType.ToLower() ?? "")
            {
                // The instance is initialised without gratuity prompting before EndOfDay; the POS
                // gets "done" even if no instance exists or initialisation fails.
                case "endofday":

                    //sends a end of day message to the terminal

                    if ((objInstance != null))
                    {
                        PsdkInstance.InitResult objInitResult2 = objInstance.InitInstance(m_eDeviceMode, szClientID, szPassword, szMerchantId, false, iCashMediaNo);

                        if (!objInitResult2.m_bIsError)
                        {
                            objInstance.EndOfDay();
                        }
                    }

                    szJsonData += "{";
                    szJsonData += Utilities.AddJSONField("result", "done", true, false);
                    szJsonData += "}";

                    SendClientResponse(ref e, szJsonData);

                    break;

                // connected reports the client connection back to the POS, not the device link;
                // with no instance it is always false.
                case "status":

                    /// check to see if the device is connected

                    if ((objInstance != null))
                    {
                        szJsonData += "{";
                        szJsonData += Utilities.AddJSONField("connected", Conversions.ToString(ClientConnected), true, false);
                        szJsonData += "}";

                        SendClientResponse(ref e, szJsonData);
                    }
                    else
                    {
                        szJsonData += "{";
                        szJsonData += Utilities.AddJSONField("connected", Conversions.ToString(false), true, false);
                        szJsonData += "}";

                        SendClientResponse(ref e, szJsonData);
                    }

                    break;

                // Replies true only when an instance exists and accepts the cancel request.
                case "canceltransaction":

                    bool bSent = false;

                    if ((objInstance != null))
                    {
                        bSent = objInstance.CancelTransaction();
                    }

                    szJsonData += "{";
                    szJsonData += Utilities.AddJSONField("result", Conversions.ToString(bSent), false, false);
                    szJsonData += "}";

                    SendClientResponse(ref e, szJsonData);

                    break;

                // The ProcessStarted status goes twice: once as the reply to this request and once
                // as a separate message on the client connection. The request connection is then
                // closed with an empty reply and the client dropped.
                case "starttask":

                    szJsonData = string.Empty;

                    szJsonData += "{";
                    szJsonData += Utilities.AddJSONField("status", "ProcessStarted", true, false);
                    szJsonData += "}";

                    SendClientResponse(ref e, szJsonData);

                    //we need to disconnect the client as the connection has timed out during the old windows message call

                    SendMessage(szJsonData);

                    e.ReplyData = string.Empty;
                    e.Disconnect = true;

                    CloseClient();

                    break;

                // Starts or rejoins a pay-at-table session and replies with isRunning and any
                // error text.
                case "startpayattable":

                    bool bRet = false;

                    string szErrorMessage = "";

                    if ((objInstance != null))
                    {
                        // An instance already busy in a different mode is torn down and the client
                        // reconnected, so initialising below starts from a clean state.
                        if (objInstance.DeviceMode != PsdkInstance.DeviceModes.Idle)
                        {
                            if (objInstance.DeviceMode != m_eDeviceMode)
                            {
                                //we simple close the current running instance

                                objInstance.CloseInstance();
                                CloseClient();
                                RemoveHandlers(objInstance);

                                Connect(ref e, m_iListenPort);
                            }
                        }
                        //we init the instance

                        if (!objInstance.PATRunning)
                        {
                            PsdkInstance.InitResult objInitResult1 = objInstance.InitInstance(m_eDeviceMode, szClientID, szPassword, szMerchantId, bPromptGratuity, iCashMediaNo);

                            if (!objInitResult1.m_bIsError)
                            {
                                AddHandlers(objInstance);
                                bRet = true;
                            } else
                            {
                                bRet = false;
                                szErrorMessage = objInitResult1.m_szError;
                            }
                        }
                        else
                        {
                            //its already running so we simple return true

                            bRet = true;
                        }
                    } else
                    {
                        // isRunning stays false here, and the error text goes in status.
                        szErrorMessage = "Instance Not Found";
                    }
                    
                    szJsonData = string.Empty;

                    szJsonData += "{";
                    szJsonData += Utilities.AddJSONField("isRunning", Conversions.ToString(bRet), false, true);
                    szJsonData += Utilities.AddJSONField("status", szErrorMessage, true, false);
                    szJsonData += "}";

                    SendClientResponse(ref e, szJsonData);

                    break;

                // Starts a payment with the default AUTHORIZATION type. The result arrives later
                // through OnTransactionResult, so ProcessStarted is replied before any checks;
                // every later failure reaches the POS through RespondError as a declined
                // transaction result.
                case "starttransaction":

                    eSagePayTransType eTransType;

                    PsdkInstance.PaymentSessionArgs objArgs = new PsdkInstance.PaymentSessionArgs(VerifoneSdk.TransactionType.AUTHORIZATION);

                    // Amounts from the POS are in major units as doubles, cast to decimal for the
                    // device arguments.
                    objArgs.PreAuthVal = (decimal)objRead.GetDouble("PreAuthVal");
                    objArgs.TotalValue = (decimal)objRead.GetDouble("TransactionAmount");
                    objArgs.Gratuity = (decimal)objRead.GetDouble("Gratuity");
                    objArgs.Cnp = objRead.GetBool("CustomerNotPresent");
                    objArgs.InvId = objRead.GetString("ReferenceText");
                    objArgs.Token = objRead.GetString("Token");
                    objArgs.CurrencyCode = objRead.GetString("CurrencyCode");
                    objArgs.ExpireDate = objRead.GetString("ExpireDate");
                    objArgs.TrackOFfset = objRead.GetLong("TrackOFfset");
                    objArgs.TrackType = objRead.GetInteger("TrackType");
                    objArgs.TransPos = objRead.GetInteger("TransPos");
                    objArgs.PromptForGratuityOnPED = objRead.GetBool("PromptForGratuityOnPED");
                    objArgs.DeviceMode = m_eDeviceMode;
                    objArgs.CashMediaNo = objRead.GetInteger("CashMediaNo");

                    eTransType = (eSagePayTransType)objRead.GetInteger("transactionType");

                    szJsonData = string.Empty;

                    szJsonData += "{";
                    szJsonData += Utilities.AddJSONField("status", "ProcessStarted", true, false);
                    szJsonData += "}";

                    SendClientResponse(ref e, szJsonData);

                    //make sure we are not running a PAT session

                    if ((objInstance != null))
                    {
                        // An instance already busy in another mode refuses the payment instead of
                        // being reset, unlike startpayattable.
                        if (objInstance.DeviceMode != PsdkInstance.DeviceModes.Idle)
                        {
                            if (objInstance.DeviceMode != m_eDeviceMode)
                            {
                                RespondError("This Is Running PAT Mode", ref e, ref objInstance);

                                return;
                            }
                        }
                    } else
                    {
                        RespondError("Instance Not Found", ref e, ref objInstance);

                        return;
                    }

                    // With a token, an increment cannot raise the total above the original
                    // pre-auth: a PreAuthVal of 50 and TransactionAmount of 60 is refused.
                    if ((eChipPinMode == enumChipPinMode.eIncrementPreAuth) && (objArgs.Token.Length > 0) && (objArgs.TotalValue > objArgs.PreAuthVal))
                    {
                        RespondError("Exceeds Pre Auth Value", ref e, ref objInstance);

                        return;
                    }

                    // Handlers go on before initialising so device events raised during setup are
                    // caught; every error path below reaches RespondError, which removes them
                    // again.
                    AddHandlers(objInstance);

                    PsdkInstance.InitResult objInitResult = objInstance.InitInstance(m_eDeviceMode, szClientID, szPassword, szMerchantId, objArgs.PromptForGratuityOnPED, iCashMediaNo);

                    if (!objInitResult.m_bIsError)
                    {
                        // Sends "Connected" to the POS display so the operator sees that the
                        // device was initialised.
                        SendMessage(eInstructionType.DisplayMessage, "Status", false, "Connected", "", "", "", true,
                            "", objInstance.TerminalIp, objInstance.EftNo, 300, eSagePayGetValueType.Numeric);

                        if (eChipPinMode == enumChipPinMode.eGetTokenWithValue)
                        {
                            objArgs.TransType = VerifoneSdk.TransactionType.CARD_VERIFICATION;
                        }

                        // Maps MainMode to the device transaction type. eTransaction with a token
                        // becomes PRE_AUTH_COMPLETION, and without one stays AUTHORIZATION.
                        // eIncrementPreAuth needs a token and fails with "No Token" otherwise. Any
                        // other mode leaves AUTHORIZATION.
                        switch (eChipPinMode)
                        {
                            case enumChipPinMode.eGetTokenWithValue:

                                objArgs.TransType = VerifoneSdk.TransactionType.CARD_VERIFICATION;                       

                                break;
                            case enumChipPinMode.eTransaction:

                                if (objArgs.Token.Length > 0) objArgs.TransType = VerifoneSdk.TransactionType.PRE_AUTH_COMPLETION;

                                break;
                            case enumChipPinMode.eIncrementPreAuth:

                                if (objArgs.Token.Length > 0)
                                {
                                    objArgs.TransType = VerifoneSdk.TransactionType.PRE_AUTH_INC;
                                }
                                else
                                {
                                    RespondError("No Token", ref e, ref objInstance);

                                    return;
                                }

                                break;
                        }

                        // A refund keeps the transaction type chosen above and only sets the
                        // refund flag on the arguments.
                        if (eTransType == eSagePayTransType.INT_TT_REFUND)
                        {
                            //set the flag so we can refund

                            objArgs.IsRefund = true;
                        }

                        // Login and MakePayment run here only in PayAtCounter mode; in other modes
                        // the request ends after initialisation with handlers attached.
                        if (m_eDeviceMode == PsdkInstance.DeviceModes.PayAtCounter)
                        {
                            //we must login first

                            var objLoginResult = objInstance.Login(szClientID, szPassword, szMerchantId);

                            // A null login result counts as failure; any other result lets the
                            // payment proceed.
                            if (objLoginResult != null)
                            {
                                PsdkInstance.Result objPayResult = objInstance.MakePayment(objArgs);

                                if (objPayResult.m_bError == true)
                                {
                                    RespondError(objPayResult.m_szError, ref e, ref objInstance);

                                    return;
                                }
                            }
                            else
                            {
                                RespondError("Failed To Login", ref e, ref objInstance);

                                return;
                            }
                        }
                    }
                    else
                    {
                        RespondError(objInitResult.m_szError, ref e, ref objInstance);

                        return;
                    }

                    break;

                // The client is closed before connected is read, so the reply reports the state
                // after disconnecting.
                case "disconnect":

                    //sends a disconnect message
                    CloseClient();

                    szJsonData += "{";
                    szJsonData += Utilities.AddJSONField("connected", Conversions.ToString(ClientConnected), true, false);
                    szJsonData += "}";

                    SendClientResponse(ref e, szJsonData);

                    e.Disconnect = true;

                    break;

                // The reply is sent before teardown, so connected reflects the client as it was
                // before closing. Teardown runs only when an instance exists.
                case "endpayattable":

                    szJsonData += "{";
                    szJsonData += Utilities.AddJSONField("connected", Conversions.ToString(ClientConnected), true, false);
                    szJsonData += "}";

                    SendClientResponse(ref e, szJsonData);

                    e.Disconnect = true;

                    if (objInstance != null)
                    {
                        objInstance.CloseInstance();
                        CloseClient();
                        RemoveHandlers(objInstance);
                    }

                    break;
            }
        }

        /// <summary>
        /// Subscribes every device event this class handles; calls must be paired with
        /// RemoveHandlers, since a second += on the same instance delivers each event twice.
        /// </summary>
        private void AddHandlers(PsdkInstance objInstance)
        {
            objInstance.OnTransactionResult += Instance_OnTransactionResult;
            objInstance.OnStatusMessage += Instance_OnStatusMessage;
            objInstance.OnTransactionSent += Instance_OnTransactionSent;
            objInstance.OnSessionEnded += Instance_OnSessionEnded;
            objInstance.OnTransactionStart += Instance_OnTransactionStart;
            objInstance.OnPayAtTableEvent += Instance_OnPayAtTableEvent;
            objInstance.OnPatSessionEnd += Instance_OnPatSessionEnd;
        }

        /// <summary>
        /// Reports a failure as a declined transaction result (Message 9999, returnValue false) on
        /// the client connection, so the POS handles it like a device decline. It then closes the
        /// request connection with an empty reply, drops the client and, when an instance is given,
        /// closes it and unsubscribes the handlers.
        /// </summary>
        private void RespondError(string ResponseMessage1, ref TCPServerEventArgs e,
                                         ref PsdkInstance objInstance)
        {
            string szJsonData = string.Empty;

            szJsonData += "{";
            szJsonData += Utilities.AddJSONField("Message", (9999).ToString(), false, true);
            szJsonData += Utilities.AddJSONField("ResponseMessage1", ResponseMessage1, true, true);

            // Terminal IP and EFT number are included only when an instance exists, as with the
            // "Instance Not Found" failure where they are absent.
            if (objInstance != null)
            {
                szJsonData += Utilities.AddJSONField("TerminalIp", (objInstance.TerminalIp), true, true);
                szJsonData += Utilities.AddJSONField("EftNo", (objInstance.EftNo).ToString(), false, true);
            }

            szJsonData += Utilities.AddJSONField("returnValue", "false", false, false);
            szJsonData += "}";

            SendMessage(szJsonData); //we send a transaction result

            e.ReplyData = string.Empty;
            e.Disconnect = true;

            CloseClient();

            if (objInstance != null)
            {
                objInstance.CloseInstance();
                RemoveHandlers(objInstance);
            }
        }
    }
}
