/*
 * Drives cSagePayTransaction through the running program with EftType 14 and EftType 16 requests,
 * then calls its private rules directly in this process. Json builds each request from a fixed
 * block of till fields. Start sends the request on one connection, expects the immediate
 * ProcessStarted reply, waits for the matching message that the program sends back to the till's
 * listener, and checks that the request connection closes. Tests set Till.Answer to script the
 * till's replies to the program's questions, and WaitFor calls with a timeout of 0 check only the
 * messages that have already arrived. The rule tests reach private members by name through
 * NonPublic.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using Integral.Library.GuardianClient;
using Xunit;

namespace EFTConnectV3.Tests
{
    /// <summary>
    /// cSagePayTransaction: SagePay Guardian (EftType 14) and SagePay direct (EftType 16), used as a
    /// till uses them, then the rules they rest on.
    /// </summary>
    [Collection("Program")]
    public class SagePayTests
    {
        /// <summary>
        /// These till fields go with every request, and their values show up in the results, as in
        /// the receipt header and the till info checks.
        /// </summary>
        private const string TILL = "\"ListenPortNo\":29001,\"MerchantID\":\"M100\",\"ClientID\":\"C200\",\"CurrencyCode\":\"gbp\",\"MerchantName\":\"Corner Shop\",\"Address1\":\"1 High St\",\"Address2\":\"\",\"Address3\":\"\",\"Address4\":\"\",\"OperatorId\":\"7\",\"PhoneNumber\":\"0123\",\"ReceiptNumber\":\"55\",\"SiteNumber\":\"3\",\"TillNumber\":\"2\"";

        /// <summary>
        /// A request of the given kind; the direct gateway's address is this machine by name.
        /// </summary>
        private static string Json(int iEftType, string szMessageType, string szFields)
        {
            // EftType 16 gets a host name and port 29100 as its gateway; every other type gets
            // only a terminal IP.
            string szTerminal = iEftType == 16 ? "\"TerminalIP\":\"localhost\",\"TerminalPort\":29100," : "\"TerminalIP\":\"127.0.0.1\",";
            // TILL is appended last with no separator, so szFields must end with a comma whenever
            // it is not empty.
            return "{\"EftType\":" + iEftType + ",\"messagetype\":\"" + szMessageType + "\"," + szTerminal + szFields + TILL + "}";
        }

        /// <summary>
        /// Sends one request that starts a process, checks ProcessStarted and the dropped connection,
        /// and returns the message back that holds every one of arrTexts.
        /// </summary>
        private static string Start(Till objTill, string szJson, params string[] arrTexts)
        {
            using (Till.Connection objConnection = objTill.Connect())
            {
                // The process starts only after this reply. Its result arrives later on the till's
                // own listener, not on this connection.
                Assert.Equal("{\"status\":\"ProcessStarted\"}", objConnection.Request(szJson));
                string szMessage = objTill.WaitFor(15000, arrTexts);
                // On failure the assertion text lists every message received so far, to show what
                // arrived instead.
                Assert.True(szMessage != null, "no message with " + string.Join(" ", arrTexts) + " in " + string.Join("\n", objTill.Messages));
                // The program drops the request connection once the process has finished.
                Assert.True(objConnection.WaitClosed());
                return szMessage;
            }
        }

        /// <summary>
        /// A sale is transactionType 0; the amount and any other fields come in through szFields.
        /// </summary>
        private static string Sale(int iEftType, string szFields) => Json(iEftType, "starttransaction", "\"transactionType\":0," + szFields);

        [Fact]
        public void Status_SaysConnectedBackToTheTill()
        {
            using (Till objTill = new Till())
            {
                // An EftType 14 status request answers connected, unlike the fallback's answer.
                Assert.Equal("{\"connected\":\"True\"}", objTill.Request(Json(14, "status", "")));
            }
        }

        [Fact]
        public void Disconnect_SaysNotConnectedAndDropsTheConnection()
        {
            using (Till objTill = new Till())
            using (Till.Connection objConnection = objTill.Connect())
            {
                Assert.Equal("{\"connected\":\"False\"}", objConnection.Request(Json(14, "disconnect", "")));
                Assert.True(objConnection.WaitClosed());
            }
        }

        [Fact]
        public void Guardian_PurchaseIsAuthorisedWithTheTillsDetailsAndAmountInPence()
        {
            using (Till objTill = new Till())
            {
                // 19.99 * 100 is 1998.9999...: rounded, not cut, to 1999.
                string szResult = Start(objTill, Sale(14, "\"TransactionAmount\":19.99,"), "\"Message\":9999");
                // The amount comes back in pence.
                Assert.Contains("\"TransactionAmount\":1999,", szResult);
                Assert.Contains("\"ResponseCode\":\"1\",\"ResponseMessage1\":\"TRANSINFO_RC_AUTHORISED\"", szResult);
                Assert.Contains("\"returnValue\":True,\"guishown\":False}", szResult);
                // The receipt header is built from MerchantName, Address1 and a TEL line of the
                // phone number, with no blank lines for the empty Address2 to Address4.
                Assert.Contains("\"CustomerReceipt\":\"Corner Shop\n1 High St\nTEL 0123\n", szResult);
                // A timeout of 0 still makes one pass, so these PIN pad messages must already have
                // arrived before the result did.
                Assert.NotNull(objTill.WaitFor(0, "\"Message\":0,", "\"Message1\":\"INSERT OR PRESENT CARD\"", "GBP 19.99"));
                Assert.NotNull(objTill.WaitFor(0, "\"Message1\":\"AUTHORISED\""));
            }
        }

        [Fact]
        public void Guardian_RefundGoesOnOnlyWhenTheTillConfirmsIt()
        {
            using (Till objTill = new Till())
            {
                // The till answers yes to the question message (Message 1) and sends an empty
                // object for every other message.
                objTill.Answer = szMessage => szMessage.Contains("\"Message\":1,") ? "{\"QuestionResponse\":true}" : "{}";
                string szRefund = "\"transactionType\":1,\"TransactionAmount\":5,";
                // A refund is transactionType 1; once it is confirmed, the result carries
                // returnValue True.
                Start(objTill, Json(14, "starttransaction", szRefund), "\"Message\":9999", "\"returnValue\":True");
                Assert.NotNull(objTill.WaitFor(0, "\"Message\":1,", "\"Message3\":\"CONFIRM REFUND?\""));

                // The same refund is now refused, and the result must say Cancelled with code 4.
                objTill.Answer = szMessage => szMessage.Contains("\"Message\":1,") ? "{\"QuestionResponse\":false}" : "{}";
                // The earlier refund's result holds returnValue True, so this search from the
                // first message can only match the new result.
                string szResult = Start(objTill, Json(14, "starttransaction", szRefund), "\"Message\":9999", "\"returnValue\":False");
                Assert.Contains("\"ResponseCode\":\"4\",\"ResponseMessage1\":\"Cancelled\"", szResult);
            }
        }

        [Fact]
        public void Guardian_CustomerNotPresentSaleTakesTheCardNumberTheTillKeys()
        {
            using (Till objTill = new Till())
            {
                // The Message 2 prompt asks for data, and the till keys the card number as
                // EnterdValue.
                objTill.Answer = szMessage => szMessage.Contains("\"Message\":2,") ? "{\"EnterdValue\":\"5500005555555559\"}" : "{}";
                string szResult = Start(objTill, Sale(14, "\"CustomerNotPresent\":true,\"TransactionAmount\":7.5,"), "\"Message\":9999");
                Assert.Contains("\"DataEntryMethod\":2,\"MerchantNo\"", szResult);
                // These are the first six and the last four digits of the keyed number.
                Assert.Contains("\"PanFirst6Digits\":\"550000\",\"PanLast4Digits\":\"5559\"", szResult);
                Assert.Contains("\"SchemeName\":\"MASTERCARD\"", szResult);
                Assert.Contains("\"returnValue\":True", szResult);
                // The prompt allows between 12 and 19 characters.
                Assert.NotNull(objTill.WaitFor(0, "\"Message\":2,", "\"Message1\":\"ENTER CARD NUMBER\"", "\"MaxValueLength\":19,\"MinValueLength\":12"));
            }
        }

        [Fact]
        public void Guardian_TokenSaleUsesTheTokenOfAnEarlierSale()
        {
            using (Till objTill = new Till())
            {
                // The first sale of 2 (200 pence) supplies the token, and asking for
                // TransactionAmount 200 picks its result.
                string szSale = Start(objTill, Sale(14, "\"TransactionAmount\":2,"), "\"Message\":9999", "\"TransactionAmount\":200,");
                // The token is TK followed by hex digits; an empty group means no token was found.
                string szToken = Regex.Match(szSale, "\"Token\":\"(TK[0-9A-F]+)\"").Groups[1].Value;
                Assert.NotEqual("", szToken);
                // The expiry is set two years ahead in MMyy form, so the card has not expired.
                string szExpiry = DateTime.Now.AddYears(2).ToString("MMyy");
                // Asking for 300 tells the second sale's result apart from the first, since both
                // carry Message 9999.
                string szResult = Start(objTill, Sale(14, "\"TransactionAmount\":3,\"Token\":\"" + szToken + "\",\"ExpireDate\":\"" + szExpiry + "\","), "\"Message\":9999", "\"TransactionAmount\":300,");
                Assert.Contains("\"DataEntryMethod\":3,", szResult);
                Assert.Contains("\"Token\":\"" + szToken + "\"", szResult);
                Assert.Contains("\"returnValue\":True", szResult);
                Assert.NotNull(objTill.WaitFor(0, "\"Message1\":\"PROCESSING TOKEN\""));
            }
        }

        [Fact]
        public void Guardian_OtherTypeTakesTheGuiPathAndItsReceiptsReachTheTill()
        {
            using (Till objTill = new Till())
            {
                // transactionType 2 is neither a sale nor a refund.
                string szResult = Start(objTill, Json(14, "starttransaction", "\"transactionType\":2,\"TransactionAmount\":4,"), "\"Message\":9999");
                Assert.Contains("\"returnValue\":True,\"guishown\":True}", szResult);
                // Receipts reach the till as message 9997 with a type field: type 1 for the
                // merchant copy and type 0 for the customer copy.
                Assert.NotNull(objTill.WaitFor(0, "\"message\":9997,", "PRE-AUTH", "MERCHANT COPY", "\"type\":\"1\""));
                Assert.NotNull(objTill.WaitFor(0, "\"message\":9997,", "PRE-AUTH", "CUSTOMER COPY", "\"type\":\"0\""));
            }
        }

        [Fact]
        public void Direct_SaleAndRefundGoThroughTheGateway()
        {
            using (Till objTill = new Till())
            {
                // An amount of 12.5 goes out as SaleAmount 1250 and is printed as GBP 12.50, with
                // the currency code upper-cased from gbp.
                string szSale = Start(objTill, Sale(16, "\"Password\":\"pw\",\"TransactionAmount\":12.5,"), "\"Message\":9999");
                Assert.Contains("\"SaleAmount\":1250,", szSale);
                Assert.Contains("\"MerchantNo\":\"M100\"", szSale);
                Assert.Contains("\nSALE\nAMOUNT GBP 12.50\n", szSale);
                // A customer-present sale is not mail order.
                Assert.Contains("\nEMV\n", szSale);
                Assert.Contains("\"ResponseCode\":\"0\",\"ResponseMessage1\":\"AUTHORISED\"", szSale);
                Assert.Contains("\"returnValue\":True", szSale);

                // Asking for the REFUND line keeps this search from matching the sale's result.
                string szRefund = Start(objTill, Json(16, "starttransaction", "\"transactionType\":1,\"Password\":\"pw\",\"TransactionAmount\":3,"), "\"Message\":9999", "\nREFUND\n");
                Assert.Contains("\"SaleAmount\":300,", szRefund);
                Assert.Contains("\"returnValue\":True", szRefund);
            }
        }

        [Fact]
        public void Direct_CustomerNotPresentSaleIsMailOrder()
        {
            using (Till objTill = new Till())
            {
                // With CustomerNotPresent set, the EMV line carries MAIL ORDER.
                Assert.Contains("\nEMV  MAIL ORDER\n", Start(objTill, Sale(16, "\"CustomerNotPresent\":true,\"Password\":\"pw\",\"TransactionAmount\":2,"), "\"Message\":9999", "\"SaleAmount\":200,"));
            }
        }

        [Fact]
        public void Direct_WrongCredentialsFailWithTheReason()
        {
            using (Till objTill = new Till())
            {
                // With an empty password the login fails, and the result gives the reason with
                // code 1.
                string szResult = Start(objTill, Sale(16, "\"Password\":\"\",\"TransactionAmount\":1,"), "\"Message\":9999");
                Assert.Contains("\"ResponseCode\":\"1\",\"ResponseMessage1\":\"Failed logging into terminal\"", szResult);
                Assert.Contains("\"returnValue\":False", szResult);
            }
        }

        [Fact]
        public void Report_ReceiptsReachTheTillThenOk()
        {
            using (Till objTill = new Till())
            {
                // A report ends with Message 9998, not 9999.
                string szResult = Start(objTill, Json(14, "startreport", "\"reporttype\":2,"), "\"Message\":9998");
                Assert.Equal("{\"Message\":9998,\"ResponseMessage\":\"OK\",\"returnValue\":True}", szResult);
                // The X report receipt is type 2 and must come before the final message.
                int iReceipt = objTill.Messages.FindIndex(szMessage => szMessage.Contains("\"message\":9997,") && szMessage.Contains("X REPORT") && szMessage.Contains("\"type\":\"2\""));
                // The upper bound is the result's index minus 1, so a missing receipt (index -1)
                // or one that arrives after the result fails the test.
                Assert.InRange(iReceipt, 0, objTill.Messages.IndexOf(szResult) - 1);
            }
        }

        [Fact]
        public void Task_RunsThenReports9998()
        {
            using (Till objTill = new Till())
            {
                // A task also ends with Message 9998.
                string szResult = Start(objTill, Json(14, "starttask", "\"reporttype\":1,"), "\"Message\":9998");
                Assert.Contains("\"returnValue\":True}", szResult);
            }
        }

        // The rules, on the handler in this process.

        [Fact]
        public void HandleTransactionResult_TextForEachResponseCode()
        {
            cSagePayTransaction objHandler = new cSagePayTransaction(null);
            Func<bool, TransactionInfo, string> Text = (bReturn, objInfo) =>
            {
                // m_szMessage2 starts as "old" to show which paths keep it and which clear it.
                cSagePayTransaction.ProcessTransactionResult objResult = new cSagePayTransaction.ProcessTransactionResult { m_bReturn = bReturn, m_objtransactionInfo = objInfo, m_szMessage2 = "old" };
                object[] arrArgs = { objResult };
                NonPublic.Call(objHandler, "HandleTransactionResult", arrArgs);
                // The result is read back from the array, where Invoke puts the value of a ref
                // parameter.
                objResult = (cSagePayTransaction.ProcessTransactionResult)arrArgs[0];
                return string.Join("|", objResult.m_szMessage1, objResult.m_szMessage2, objResult.m_szMessage3, objResult.m_szMessage4);
            };
            Func<TransactionInfo.TRANSINFO_RESPONSECODE, TransactionInfo> Info = eCode => new TransactionInfo { ResponseCode = eCode };

            // An authorised result puts the response code's name in Message1 and clears the other
            // lines, "old" included.
            Assert.Equal("TRANSINFO_RC_AUTHORISED|||", Text(true, Info(TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED)));
            // Each failure sets only Message1 and keeps the earlier Message2.
            Assert.Equal("Cancelled|old||", Text(false, Info(TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_CANCELLED)));
            Assert.Equal("Declined|old||", Text(false, Info(TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_DECLINED)));
            Assert.Equal("Refered|old||", Text(false, Info(TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_REFERRED)));
            // A code with no name of its own gets its number added, so code 9 gives "(Code 9)".
            Assert.Equal("Failed To Send Transaction (Code 9)|old||", Text(false, Info((TransactionInfo.TRANSINFO_RESPONSECODE)9)));
            // A null TransactionInfo is reported as no response.
            Assert.Equal("No Response|old||", Text(false, null));
            Assert.Equal("Failed To Send Transaction|old||", Text(false, Info(TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_NOTSENT)));

            // Not sent: the PIN pad's last status message, all four lines, when there is one.
            NonPublic.Set(objHandler, "m_szLastMessage1", "NO CONNECTION");
            NonPublic.Set(objHandler, "m_szLastMessage2", "CHECK LINE");
            // Once last messages are set, a not-sent result shows them in place of the fixed text,
            // and lines never set come out empty.
            Assert.Equal("NO CONNECTION|CHECK LINE||", Text(false, Info(TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_NOTSENT)));
        }

        [Fact]
        public void InitTillInfo_TillsDetailsUnlessTheGuardianConfigHoldsThem()
        {
            // This is the fixed path where InitTillInfo looks for a config file.
            const string szConfig = "C:\\SagePay\\Guardian\\config\\guardianconfig.xml";
            cSagePayTransaction objHandler = new cSagePayTransaction(null);
            Func<string> Till = () =>
            {
                TillInformation objTill = (TillInformation)NonPublic.Call(objHandler, "InitTillInfo", new SimpleJSONRead("{" + TILL + "}"));
                // The fields are joined in this order: name, Address1, Address2, phone, operator,
                // receipt number, site and till.
                return string.Join("|", objTill.MerchantName, objTill.Address1, objTill.Address2, objTill.PhoneNumber, objTill.OperatorId, objTill.ReceiptNumber, objTill.SiteNumber, objTill.TillNumber);
            };

            // With no file at that path, every field comes from the request.
            Assert.False(File.Exists(szConfig));
            Assert.Equal("Corner Shop|1 High St||0123|7|55|3|2", Till());
            // Under Mono (MONO_IOMAP=all) the file must hold the fixed path as its name (File.Exists)
            // and be opened below folders C:/SagePay/Guardian/config (the load): a move gives the name.
            string[] arrFolders = { "C:/SagePay/Guardian/config", "C:/SagePay/Guardian", "C:/SagePay" };
            Directory.CreateDirectory(arrFolders[0]);
            try
            {
                File.WriteAllText("guardianconfig.tmp", "<CommonConfig><TillInformation><MerchantName>Head Office</MerchantName><Address1>2 Low Rd</Address1><Address2>Town</Address2><PhoneNumber>0999</PhoneNumber></TillInformation></CommonConfig>");
                File.Move("guardianconfig.tmp", szConfig);
                // The config supplies the name, the addresses and the phone; operator, receipt
                // number, site and till still come from the request.
                Assert.Equal("Head Office|2 Low Rd|Town|0999|7|55|3|2", Till());
            }
            finally
            {
                File.Delete(szConfig);
                // The folders are deleted deepest first, because a non-recursive Directory.Delete
                // needs each folder to be empty.
                Array.ForEach(arrFolders, szFolder => Directory.Delete(szFolder));
            }
        }
    }
}
