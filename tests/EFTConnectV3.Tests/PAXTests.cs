/*
 * Tests that drive the PAX terminal path (EftType 18) end to end through a Till, plus rule tests
 * that call private members of cPAXTransaction directly. Each integration test sends a status
 * request to give its connection comms settings, then sends transaction, cancel, report or
 * disconnect requests as JSON built by the static helpers. The program replies in two ways: a
 * short answer to each request, and later messages that the Till records in order. Tests note how
 * many messages the Till already holds before a request, then search only the messages after that
 * point. Results therefore come from one request even when earlier ones produced similar messages.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using POSLink;
using Xunit;

namespace EFTConnectV3.Tests
{
    /// <summary>
    /// The PAX terminal (EftType 18) as a till uses it, through the running program and the
    /// POSLink stand-in. Each test names its own TerminalPort, so it has a batch of its own.
    /// </summary>
    [Collection("Program")]
    public class PAXTests
    {
        /// <summary>
        /// Builds the status request that gives a connection its TCP settings (CommsType 2 with IP
        /// and port), its eftno, and whether the terminal prompts for a gratuity; tests pass
        /// distinct ports so their batches stay apart.
        /// </summary>
        public static string Status(int iTerminalPort, int iEftNo, bool bGratuity = false)
        {
            return "{\"EftType\":18,\"messagetype\":\"status\",\"TerminalIP\":\"127.0.0.1\",\"TerminalPort\":" + iTerminalPort + ",\"CommsType\":2,\"eftno\":" + iEftNo +
                ",\"CustomerReceipt\":true,\"MerchantReceipt\":true,\"PromptForGratuityOnPED\":" + (bGratuity ? "true" : "false") + "}";
        }

        /// <summary>
        /// The amount goes into the JSON unquoted as a decimal in major units, so "12.50" is later
        /// reported back in minor units as 1250.
        /// </summary>
        public static string Transaction(int iType, string szAmount, string szReference)
        {
            return "{\"EftType\":18,\"messagetype\":\"starttransaction\",\"transactionType\":" + iType + ",\"TransactionAmount\":" + szAmount + ",\"ReferenceText\":\"" + szReference + "\"}";
        }

        public static string Report(int iReportType)
        {
            return "{\"EftType\":18,\"messagetype\":\"startreport\",\"reporttype\":" + iReportType + "}";
        }

        /// <summary>
        /// Waits for a message back, at or after position iFrom, that holds every text.
        /// </summary>
        public static string WaitFrom(Till objTill, int iFrom, params string[] arrTexts)
        {
            // Waits up to 10 seconds; on a timeout the exception lists every message since iFrom,
            // so a failing test shows what did arrive instead.
            return objTill.WaitFor(10000, iFrom, arrTexts) ?? throw new TimeoutException("No message with: " + string.Join(" ", arrTexts) + "\n" + string.Join("\n", objTill.Messages.Skip(iFrom)));
        }

        /// <summary>
        /// Starts a transaction and returns its 9999 result. The program closes its connection back
        /// just after the result is answered, so the next request waits a moment for that.
        /// </summary>
        public static string Run(Till objTill, Till.Connection objConnection, string szRequest)
        {
            // Taken before the request, so the search for the 9999 result cannot match a result
            // from an earlier transaction on the same Till.
            int iFrom = objTill.Messages.Count;
            Assert.Equal("{\"result\":True}", objConnection.Request(szRequest));
            string szResult = WaitFrom(objTill, iFrom, "\"Message\":9999");
            Thread.Sleep(300);
            return szResult;
        }

        /// <summary>
        /// Message number and first line of each message back from position iFrom.
        /// </summary>
        public static string[] Lines(Till objTill, int iFrom)
        {
            // A message without a Message1 value still yields its number and a trailing space,
            // which is why the expected lists end in entries such as "9999 ".
            return objTill.Messages.Skip(iFrom).Select(szMessage => new SimpleJSONRead(szMessage)).Select(objRead => objRead.GetString("Message") + " " + objRead.GetString("Message1")).ToArray();
        }

        [Fact]
        public void Status_SettingsAreKeptForTheConnection()
        {
            using (Till objTill = new Till())
            {
                using (Till.Connection objConnection = objTill.Connect())
                {
                    // A status request is answered at once with connected True; the settings it
                    // carries are used by later requests on the same connection.
                    Assert.Equal("{\"connected\":\"True\"}", objConnection.Request(Status(10101, 7)));
                    Assert.Equal("{\"result\":True}", objConnection.Request(Report(5001)));
                    // The log message for the report request must carry the IP and eftno from the
                    // earlier status request, which shows the settings are kept.
                    Assert.NotNull(WaitFrom(objTill, 0, "Report Request Sent", "\"terminalip\":\"127.0.0.1\"", "\"eftno\":7"));
                    Assert.EndsWith("\"returnValue\":True}", WaitFrom(objTill, 0, "\"Message\":9998"));
                }

                // A serial terminal: no BaudRate given, so the program's 9600 is used.
                int iFrom = objTill.Messages.Count;
                using (Till.Connection objConnection = objTill.Connect())
                {
                    // Comms type 1 with a ComPort and no BaudRate; the report still succeeds, so
                    // the default rate is enough to reach the terminal.
                    objConnection.Request("{\"EftType\":18,\"messagetype\":\"status\",\"CommsType\":1,\"ComPort\":3,\"eftno\":8}");
                    objConnection.Request(Report(5001));
                    Assert.EndsWith("\"returnValue\":True}", WaitFrom(objTill, iFrom, "\"Message\":9998"));
                }

                // Without status the connection has no comms settings, so the terminal is not reached.
                iFrom = objTill.Messages.Count;
                using (Till.Connection objConnection = objTill.Connect())
                {
                    objConnection.Request(Report(5001));
                    // A connection that never sent status fails the report with a "No CommSetting"
                    // text instead of reaching a terminal.
                    Assert.EndsWith("\"returnValue\":False}", WaitFrom(objTill, iFrom, "\"Message\":9998", "No CommSetting"));
                }
            }
        }

        [Fact]
        public void StartTransaction_SaleWithTipAndRefund()
        {
            using (Till objTill = new Till())
            {
                using (Till.Connection objConnection = objTill.Connect())
                {
                    // The third argument turns on the gratuity prompt; without it, the tip seen
                    // below would not be asked for.
                    objConnection.Request(Status(10102, 5, true));

                    // The customer adds a 10% tip on the terminal: approved 1375 = sale 1250 + tip 125.
                    string szSale = Run(objTill, objConnection, Transaction(0, "12.50", "SALE1"));
                    // A sale asks for a PIN, while the refund below goes straight from the card
                    // prompt to online processing; only the first message carries 9991 and the
                    // rest carry 0.
                    Assert.Equal(new[] { "9991 Present / Swipe Card", "0 Enter Pin", "0 OnLine Processing", "9999 " }, Lines(objTill, 0));
                    // The authorisation code varies from run to run, so only its six-digit form is
                    // matched; the amounts are in minor units.
                    Assert.Matches("\"AuthorisationCode\":\"\\d{6}\",\"CardClass\":\"VISA\",\"CardHolderName\":\"CARDHOLDER/VISA\",\"CashbackAmount\":0,\"GratuityAmount\":125,\"SaleAmount\":1250,", szSale);
                    Assert.Contains("\"PanFirst6Digits\":\"411111\",\"PanLast4Digits\":\"1111\"", szSale);
                    Assert.Contains("\"TransactionAmount\":1375,", szSale);
                    Assert.EndsWith("\"ResponseMessage1\":\"APPROVED\",\"ResponseMessage2\":\"\",\"ResponseMessage3\":\"\",\"ResponseMessage4\":\"\",\"ExpDate\":\"1229\",\"returnValue\":True}", szSale);

                    // Messages from the sale are already recorded, so the refund's lines are read
                    // only from this point on.
                    int iFrom = objTill.Messages.Count;
                    string szRefund = Run(objTill, objConnection, Transaction(1, "3.25", "REFUND1"));
                    Assert.Equal(new[] { "9991 Present / Swipe Card", "0 OnLine Processing", "9999 " }, Lines(objTill, iFrom));
                    // The refund carries no gratuity even though the gratuity prompt is on, and
                    // its 3.25 comes back as 325.
                    Assert.Matches("\"AuthorisationCode\":\"\\d{6}\",\"CardClass\":\"MASTERCARD\",.*\"CashbackAmount\":0,\"GratuityAmount\":0,\"SaleAmount\":325,", szRefund);
                    Assert.Contains("\"PanFirst6Digits\":\"545454\",\"PanLast4Digits\":\"5454\"", szRefund);
                    Assert.Contains("\"TransactionAmount\":325,", szRefund);
                    Assert.EndsWith("\"returnValue\":True}", szRefund);
                }
            }
        }

        [Fact]
        public void CancelTransaction_EndsTheRunningOneAndIsFalseWithNone()
        {
            using (Till objTill = new Till())
            {
                using (Till.Connection objConnection = objTill.Connect())
                {
                    objConnection.Request(Status(10103, 5));
                    // Only the acceptance is awaited here, not the result, so the transaction is
                    // still running when the cancel arrives.
                    Assert.Equal("{\"result\":True}", objConnection.Request(Transaction(0, "5.00", "SALE1")));
                    // Waiting for the card prompt makes sure the terminal is mid-transaction
                    // before the cancel is sent.
                    WaitFrom(objTill, 0, "Present / Swipe Card");
                    Assert.Equal("{\"result\":True}", objConnection.Request("{\"EftType\":18,\"messagetype\":\"canceltransaction\"}"));
                    string szResult = WaitFrom(objTill, 0, "\"Message\":9999");
                    // A cancelled transaction still ends with a 9999 result, with response code
                    // 100002 and returnValue False.
                    Assert.Contains("\"ResponseCode\":\"100002\",\"ResponseMessage1\":\"TRANSACTION CANCELLED\"", szResult);
                    Assert.EndsWith("\"returnValue\":False}", szResult);

                    // Once nothing is running, a cancel is refused straight away in the request's
                    // own answer rather than through a later message.
                    Assert.Equal("{\"result\":False}", objConnection.Request("{\"EftType\":18,\"messagetype\":\"canceltransaction\"}"));
                }
            }
        }

        [Fact]
        public void StartReport_TotalsDetailAndFailedFromTheBatch()
        {
            using (Till objTill = new Till())
            {
                using (Till.Connection objConnection = objTill.Connect())
                {
                    objConnection.Request(Status(10104, 5));
                    // The sale and refund fill the batch that this port's terminal reports on
                    // below.
                    Run(objTill, objConnection, Transaction(0, "12.50", "SALE1"));
                    Run(objTill, objConnection, Transaction(1, "3.25", "REFUND1"));
                    // The terminal refuses a zero amount; the result carries its text.
                    string szRefused = Run(objTill, objConnection, Transaction(0, "0", "ZERO1"));
                    // A refused transaction still yields a 9999 result, with the terminal's text
                    // and returnValue False.
                    Assert.Contains("\"ResponseMessage1\":\"INVALID AMOUNT\"", szRefused);
                    Assert.EndsWith("\"returnValue\":False}", szRefused);

                    int iFrom = objTill.Messages.Count;
                    // Report 5001 gives totals: NetAmount 925 is the sale 1250 minus the return
                    // 325, and the refused zero sale counts in neither.
                    Assert.Equal("{\"result\":True}", objConnection.Request(Report(5001)));
                    Assert.Equal("{\"Message\":9998,\"ResponseMessage\":\"OK\",\"ReportType\":\"5001\",\"ReportData\":\"<SaleCount>1</SaleCount><SaleAmount>1250</SaleAmount>" +
                        "<ReturnCount>1</ReturnCount><ReturnAmount>325</ReturnAmount><NetAmount>925</NetAmount>\",\"returnValue\":True}", WaitFrom(objTill, iFrom, "\"Message\":9998"));
                    // The same pause Run gives, so the closed connection back is reopened before
                    // the next report.
                    Thread.Sleep(300);

                    iFrom = objTill.Messages.Count;
                    objConnection.Request(Report(5002));
                    string szDetail = WaitFrom(objTill, iFrom, "\"Message\":9998");
                    // The detail report walks three records (one progress message each), yet only
                    // two records appear in ReportData below.
                    Assert.Equal(new[] { "0 Processing Record 1", "0 Processing Record 2", "0 Processing Record 3", "9998 " }, Lines(objTill, iFrom));
                    // Records in ReportData are separated by '|'; two pieces mean the refused
                    // third record is left out of the detail.
                    string[] arrRecords = new SimpleJSONRead(szDetail).GetString("ReportData").Split('|');
                    Assert.Equal(2, arrRecords.Length);
                    Assert.Contains("<PaymentType>SALE</PaymentType><EDCType>CREDIT</EDCType><ECRRefNum>SALE1</ECRRefNum><ApprovedAmount>1250</ApprovedAmount>", arrRecords[0]);
                    Assert.Contains("<PaymentType>RETURN</PaymentType><EDCType>CREDIT</EDCType><ECRRefNum>REFUND1</ECRRefNum><ApprovedAmount>325</ApprovedAmount>", arrRecords[1]);
                    Assert.EndsWith("\"ReportType\":\"5002\",\"ReportData\":\"" + string.Join("|", arrRecords) + "\",\"returnValue\":True}", szDetail);
                    Thread.Sleep(300);

                    iFrom = objTill.Messages.Count;
                    objConnection.Request(Report(5003));
                    string szFailed = WaitFrom(objTill, iFrom, "\"Message\":9998");
                    // Report 5003 lists the failed record: RefNum 3 is the third transaction in
                    // the batch, here the refused zero sale with result code 100001.
                    Assert.Contains("\"ReportType\":\"5003\",\"ReportData\":\"<RefNum>3</RefNum><PaymentType>SALE</PaymentType><ECRRefNum>ZERO1</ECRRefNum><Amount>0</Amount><ResultCode>100001</ResultCode><ResultTxt>INVALID AMOUNT</ResultTxt>", szFailed);
                    Assert.EndsWith("\",\"returnValue\":True}", szFailed);
                }
            }
        }

        [Fact]
        public void Disconnect_AnswersNotConnectedAndDropsTheConnection()
        {
            using (Till objTill = new Till())
            {
                using (Till.Connection objConnection = objTill.Connect())
                {
                    Assert.Equal("{\"connected\":\"True\"}", objConnection.Request(Status(10105, 5)));
                    // A disconnect is answered with connected False, and the program then closes
                    // the socket from its side.
                    Assert.Equal("{\"connected\":\"False\"}", objConnection.Request("{\"EftType\":18,\"messagetype\":\"disconnect\"}"));
                    Assert.True(objConnection.WaitClosed());
                }
            }
        }
    }

    /// <summary>
    /// The rules the PAX jobs rest on, reached in cPAXTransaction by reflection.
    /// </summary>
    public class PAXRuleTests
    {
        [Fact]
        public void MakeXMLValues_ReadsFlatTagsByLowercaseName()
        {
            // Built with a null argument, because these rules are reached through private members
            // without a running program.
            cPAXTransaction objPax = new cPAXTransaction(null);
            Func<string, string> Parse = szXML =>
            {
                // The private method returns a Hashtable keyed by tag name, which the lambda
                // flattens into sorted "key=value" pairs so the order of the table does not
                // matter.
                Hashtable hTable = (Hashtable)NonPublic.Call(objPax, "MakeXMLValues", szXML);
                return string.Join(";", hTable.Keys.Cast<string>().OrderBy(szKey => szKey).Select(szKey => szKey + "=" + hTable[szKey]));
            };

            // Tag names become lowercase keys, and each value is the text between the open and
            // close tags.
            Assert.Equal("expdate=1229;plnameoncard=CARDHOLDER/VISA;tipamount=125", Parse("<TipAmount>125</TipAmount><PLNameOnCard>CARDHOLDER/VISA</PLNameOnCard><ExpDate>1229</ExpDate>"));
            // Tags that differ only in case share one key and the first value is kept (1, not 2);
            // an empty tag still adds its key with an empty value.
            Assert.Equal("cashbackamout=;tipamount=1", Parse("<TipAmount>1</TipAmount><tipamount>2</tipamount><CashBackAmout></CashBackAmout>"));
            // Text without tags, empty text and null all give an empty table rather than an error.
            Assert.Equal("", Parse("no tags"));
            Assert.Equal("", Parse(""));
            Assert.Equal("", Parse(null));
        }

        [Fact]
        public void GetStatus_SendsAMessageForEachChangeOfStatus()
        {
            using (Till objTill = new Till())
            {
                cPAXTransaction objPax = new cPAXTransaction(null);
                // An empty event argument that lets Connect open a client to the Till's listen
                // port, so the messages GetStatus sends reach objTill.
                TcpServerEx.TCPServerEventArgs e = new TcpServerEx.TCPServerEventArgs(0, "127.0.0.1", "", false, null, true, 0);
                objPax.Connect(ref e, objTill.ListenPort);
                PosLink objPosLink = new PosLink();
                // The PosLink object whose m_status the loop below changes is put in place of the
                // instance's own, so the test controls what status GetStatus sees.
                NonPublic.Set(objPax, "m_posl", objPosLink);
                // GetStatus keeps polling while this flag is true, so it must be set before the
                // thread starts or the loop would end at once.
                NonPublic.Set(objPax, "m_bProcessing", true);
                Thread objPoll = new Thread(() => NonPublic.Call(objPax, "GetStatus"));
                objPoll.Start();

                // 7 is no status the program knows and -1 is none: neither sends anything, but the
                // status after them is sent again.
                foreach (int iStatus in new[] { 0, 1, 2, 3, 4, 5, 6, 9020002, 7, -1, 1 })
                {
                    int iFrom = objTill.Messages.Count;
                    // Each new status value is set on the shared PosLink, and the polling thread
                    // picks it up on its next read.
                    NonPublic.Set(objPosLink, "m_status", iStatus);
                    // These two send nothing, so there is no message to wait for; a short pause
                    // gives the poll time to see them.
                    if (iStatus == 7 || iStatus == -1)
                    {
                        Thread.Sleep(200);
                    }
                    else
                    {
                        // Every other status must produce a message whose itemdata is the status
                        // number itself.
                        PAXTests.WaitFrom(objTill, iFrom, "\"itemdata\":\"" + iStatus + "\"");
                    }
                }
                // Clearing the flag ends the polling loop; the join then proves GetStatus returns
                // within five seconds.
                NonPublic.Set(objPax, "m_bProcessing", false);
                Assert.True(objPoll.Join(5000));

                // Eleven statuses yield nine messages: 7 and -1 send none, and the last 1 is sent
                // again because the value changed in between.
                Assert.Equal(new[] { "9991 Present / Swipe Card", "0 Enter Pin", "0 Signature Required", "0 OnLine Processing", "0 Enter Second Card",
                    "0 Ready For Signature", "0 Enter PIN", "0 Cashback Required", "0 Enter Pin" }, PAXTests.Lines(objTill, 0));
                // Only the first message leaves the buttons as they are; each one after it sets
                // clearbuttons True.
                Assert.Contains("\"clearbuttons\":False", objTill.Messages[0]);
                Assert.All(objTill.Messages.Skip(1), szMessage => Assert.Contains("\"clearbuttons\":True", szMessage));
                objPax.CloseClient();
            }
        }
    }
}
