/*
 * Drives the running program as a till would, through Till connections, and also calls a few of
 * cVerifonePsdkTransaction's private helpers directly. Most transaction tests build a request from
 * the Head and Sale prefixes plus their own fields. They send it with Start and get back the 9999
 * result. Then they search the messages the till received, and the Base64-decoded receipt lines,
 * for prompts, ordering and receipt headings. The last tests reach private methods through
 * NonPublic.Call to fix the rules that results and receipts rest on.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

namespace EFTConnectV3.Tests
{
    /// <summary>
    /// The Verifone PSDK terminal (EftType 23) at the counter (EftMode 1), used as a till uses it,
    /// with the stand-in terminal at 127.0.0.1; then the rules its results rest on.
    /// </summary>
    [Collection("Program")]
    public class VerifoneCounterTests
    {
        /// <summary>
        /// Ends with a comma and no closing brace; callers append their fields and the brace.
        /// </summary>
        private const string Head = "{\"EftType\":23,\"TerminalIP\":\"127.0.0.1\",\"eftno\":1,\"ListenPortNo\":29001,\"EftMode\":1,\"ClientID\":\"clerk1\",\"MerchantId\":\"M123\",\"Password\":\"pw\",\"EFTPrinting\":1,";

        /// <summary>
        /// Also ends with a comma, so it sits between Head and the test's own fields.
        /// </summary>
        private const string Sale = "\"messagetype\":\"starttransaction\",\"transactionType\":0,\"ReferenceText\":\"INV1\",\"CurrencyCode\":\"GBP\",";

        /// <summary>
        /// A till that answers the terminal's prompts: the button prompt with iButton, the value
        /// prompt with szValue, each echoing the prompt's item data as a till does.
        /// </summary>
        private static Till NewTill(int iButton = 1, string szValue = "123")
        {
            Till objTill = new Till();
            objTill.Answer = szMessage =>
            {
                // A failed match yields an empty group value, so the echoed ItemData is then empty
                // rather than an exception.
                string szItem = Regex.Match(szMessage, "\"itemdata\":\"([^\"]*)\"").Groups[1].Value;
                string szTail = ",\"ItemData\":\"" + szItem + "\",\"eftno\":1,\"TerminalIP\":\"127.0.0.1\"}";
                // Button prompts (9994) get iButton and value prompts (2) get szValue, so
                // NewTill(2) declines a YES/NO prompt and NewTill(1, "737") keys 737; any other
                // message is answered with "{}".
                if (szMessage.StartsWith("{\"Message\":9994,"))
                {
                    return "{\"Message\":9994,\"ButtonResponse\":" + iButton + szTail;
                }
                if (szMessage.StartsWith("{\"Message\":2,"))
                {
                    return "{\"Message\":2,\"EnterdValue\":\"" + szValue + "\"" + szTail;
                }
                return "{}";
            };
            return objTill;
        }

        /// <summary>
        /// Sends starttransaction, checks the ProcessStarted reply and returns the 9999 result.
        /// </summary>
        private static string Start(Till objTill, string szFields, string szHead = Head)
        {
            // The reply on this connection is only the acknowledgement; the result is awaited
            // among the messages the till itself receives, for up to 20 seconds.
            using (Till.Connection objConnection = objTill.Connect())
            {
                Assert.Equal("{\"status\":\"ProcessStarted\"}", objConnection.Request(szHead + szFields + "}"));
                string szResult = objTill.WaitFor(20000, "{\"Message\":9999,");
                // On a timeout the failure text lists every message the till received, to show
                // where the flow stopped.
                Assert.True(szResult != null, string.Join("\n", objTill.Messages));
                return szResult;
            }
        }

        /// <summary>
        /// The lines of the till's PrintData messages, each decoded from Base64.
        /// </summary>
        private static List<string> PrintLines(Till objTill)
        {
            List<string> arrLines = new List<string>();
            foreach (string szMessage in objTill.Messages)
            {
                // Only message 3 with v2 True and PrintData as the last field matches; Singleline
                // lets .* span newlines, since the PrintData pieces are joined by CRLF.
                Match objMatch = Regex.Match(szMessage, "^\\{\"Message\":3,.*\"v2\":True,\"PrintData\":\"([^\"]*)\"\\}$", RegexOptions.Singleline);
                if (objMatch.Success)
                {
                    // Each CRLF-separated piece is Base64 of one UTF-8 receipt line.
                    foreach (string szLine in objMatch.Groups[1].Value.Split(new[] { "\r\n" }, StringSplitOptions.None))
                    {
                        arrLines.Add(Encoding.UTF8.GetString(Convert.FromBase64String(szLine)));
                    }
                }
            }
            return arrLines;
        }

        /// <summary>
        /// Returns the first message starting with szStart, or -1 when none does.
        /// </summary>
        private static int IndexOf(List<string> arrMessages, string szStart)
        {
            return arrMessages.FindIndex(szMessage => szMessage.StartsWith(szStart));
        }

        [Fact]
        public void Status_TellsWhetherTheTillCanBeReachedBack()
        {
            // A connection made without a Till gives connected False; once a Till is running, the
            // same request gives True.
            using (Till.Connection objConnection = new Till.Connection())
            {
                Assert.Equal("{\"connected\":\"False\"}", objConnection.Request(Head + "\"messagetype\":\"status\"}"));
            }
            using (Till objTill = NewTill())
            {
                Assert.Equal("{\"connected\":\"True\"}", objTill.Request(Head + "\"messagetype\":\"status\"}"));
            }
        }

        [Fact]
        public void Sale_SendsProgressReceiptsAndTheResult()
        {
            using (Till objTill = NewTill())
            {
                string szResult = Start(objTill, Sale + "\"MainMode\":0,\"TransactionAmount\":12.34");
                // The amount goes in as 12.34 and comes back as 1234, a hundred times the sent
                // value; 20 and 30 later become 2000 and 3000 the same way.
                Assert.Matches("\"returnValue\":True,.*\"MerchantId\":\"M123\",\"TerminalId\":\"\\d{8}\",\"PanFirst6Digits\":\"411111.*\"PanLast4Digits\":\"1111\",\"AuthorisationCode\":\"\\w{6}\",.*\"TransactionRefNo\":\"\\d{12}\",\"SchemeName\":\"VISA\",\"CurrencyCode\":\"GBP\",.*\"TransactionAmount\":1234,\"CashbackAmount\":0,\"GratuityAmount\":0}", szResult);

                List<string> arrMessages = objTill.Messages;
                int iConnected = IndexOf(arrMessages, "{\"Message\":0,\"Message1\":\"Connected\"");
                int iSent = IndexOf(arrMessages, "{\"Message\":9991,");
                int iCard = IndexOf(arrMessages, "{\"Message\":9995,\"Message1\":\"CARD PRESENTED\"");
                int iProcessing = IndexOf(arrMessages, "{\"Message\":0,\"Message1\":\"CARD PROCESSING\"");
                int iPrint = IndexOf(arrMessages, "{\"Message\":3,");
                // Checks the order Connected, 9991, card presented, processing, first print,
                // result; a missing Connected gives -1 and fails the 0 <= test.
                Assert.True(0 <= iConnected && iConnected < iSent && iSent < iCard && iCard < iProcessing && iProcessing < iPrint && iPrint < arrMessages.IndexOf(szResult), string.Join("\n", arrMessages));

                // Customer and merchant copies: the heading bold and centred without its tags,
                // then the body on the left without the heading.
                List<string> arrLines = PrintLines(objTill);
                // One merchant heading per copy gives two; the four bold centred lines in all mean
                // each copy has one more bold centred line besides it.
                Assert.Equal(2, arrLines.FindAll(szLine => szLine.Contains("\"justification\":3,\"IsBold\":True,") && szLine.EndsWith("\"lineText\":\"Merchant M123\"}")).Count);
                Assert.Equal(4, arrLines.FindAll(szLine => szLine.Contains("\"justification\":3,\"IsBold\":True,")).Count);
                Assert.DoesNotContain(arrLines, szLine => szLine.Contains("Merchant M123") && !szLine.Contains("\"IsBold\":True"));
                Assert.Contains(arrLines, szLine => szLine.StartsWith("{\"lineType\":0,\"justification\":1,\"IsBold\":False,") && szLine.Contains("TOTAL       GBP 12.34"));
                // No '<' may remain, so every formatting tag is stripped from the printed text.
                Assert.DoesNotContain(arrLines, szLine => szLine.Contains("<"));
            }
        }

        [Fact]
        public void Refund_GoesOnOnlyWhenTheTillConfirms()
        {
            // Button 1 confirms the refund prompt, so the refund completes and prints REFUND.
            using (Till objTill = NewTill(1))
            {
                Assert.Contains("\"returnValue\":True,", Start(objTill, "\"messagetype\":\"starttransaction\",\"transactionType\":1,\"MainMode\":0,\"TransactionAmount\":5,\"CurrencyCode\":\"GBP\""));
                // A zero wait checks only messages already received: the prompt must carry YES/NO
                // buttons and show the amount 5 as GBP 5.00.
                Assert.NotNull(objTill.WaitFor(0, "{\"Message\":9994,", "\"Message1\":\"YES\",\"Message2\":\"NO\"", "\"itemdata\":\"1\",\"ResponseMessage\":\"Refund GBP 5.00?\""));
                Assert.Contains("\"lineText\":\"REFUND\"}", string.Join("\n", PrintLines(objTill)));
            }
            // Button 2 declines the same prompt, so the refund ends cancelled with a zero amount.
            using (Till objTill = NewTill(2))
            {
                string szResult = Start(objTill, "\"messagetype\":\"starttransaction\",\"transactionType\":1,\"MainMode\":0,\"TransactionAmount\":5");
                Assert.StartsWith("{\"Message\":9999,\"ResponseMessage1\":\"USER CANCELLED\",\"returnValue\":False,", szResult);
                Assert.Contains("\"TransactionAmount\":0,", szResult);
            }
        }

        [Fact]
        public void CardVerification_RunsAsACardCheck()
        {
            using (Till objTill = NewTill())
            {
                // MainMode 7 with a zero amount runs the card check, and the receipt is headed
                // CARD VERIFICATION.
                Assert.Contains("\"returnValue\":True,", Start(objTill, Sale + "\"MainMode\":7,\"TransactionAmount\":0"));
                Assert.Contains("\"lineText\":\"CARD VERIFICATION\"}", string.Join("\n", PrintLines(objTill)));
            }
        }

        [Fact]
        public void PreAuthCompletion_CompletesWithTheTillsToken()
        {
            using (Till objTill = NewTill())
            {
                // A Token with MainMode 0 turns the sale into a completion; the same token is
                // returned in the result.
                string szResult = Start(objTill, Sale + "\"MainMode\":0,\"TransactionAmount\":20,\"Token\":\"VE9LRU4x\"");
                Assert.Matches("\"returnValue\":True,.*\"Token\":\"VE9LRU4x\",.*\"TransactionAmount\":2000,", szResult);
                Assert.Contains("\"lineText\":\"PRE-AUTH COMPLETION\"}", string.Join("\n", PrintLines(objTill)));
            }
        }

        [Fact]
        public void PreAuthIncrement_NeedsATokenAndStaysWithinThePreAuth()
        {
            using (Till objTill = NewTill())
            {
                // An increment equal to PreAuthVal (30 of 30) is allowed; 30.01 is refused, and so
                // is a request without a Token.
                string szResult = Start(objTill, Sale + "\"MainMode\":12,\"TransactionAmount\":30,\"PreAuthVal\":30,\"Token\":\"VE9LRU4x\"");
                Assert.Matches("\"returnValue\":True,.*\"Token\":\"VE9LRU4x\",.*\"TransactionAmount\":3000,", szResult);
                Assert.Contains("\"lineText\":\"PRE-AUTH INCREMENT\"}", string.Join("\n", PrintLines(objTill)));
            }
            using (Till objTill = NewTill())
            {
                // These error results use lower-case false and TerminalIp, unlike the True of
                // successful results.
                Assert.Equal("{\"Message\":9999,\"ResponseMessage1\":\"Exceeds Pre Auth Value\",\"TerminalIp\":\"127.0.0.1\",\"EftNo\":1,\"returnValue\":false}",
                    Start(objTill, Sale + "\"MainMode\":12,\"TransactionAmount\":30.01,\"PreAuthVal\":30,\"Token\":\"VE9LRU4x\""));
            }
            using (Till objTill = NewTill())
            {
                Assert.Equal("{\"Message\":9999,\"ResponseMessage1\":\"No Token\",\"TerminalIp\":\"127.0.0.1\",\"EftNo\":1,\"returnValue\":false}",
                    Start(objTill, Sale + "\"MainMode\":12,\"TransactionAmount\":10,\"PreAuthVal\":30"));
            }
        }

        [Fact]
        public void CardNotPresentSale_TakesTheSecurityCodeFromTheTill()
        {
            using (Till objTill = NewTill(1, "737"))
            {
                // CustomerNotPresent makes the program prompt the till for the security code
                // (message 2, ValueType 1), which this till answers with 737.
                Assert.Contains("\"returnValue\":True,", Start(objTill, Sale + "\"MainMode\":0,\"TransactionAmount\":9.99,\"CustomerNotPresent\":true"));
                Assert.NotNull(objTill.WaitFor(0, "{\"Message\":2,", "\"itemdata\":\"0\",\"ResponseMessage\":\"Enter the card's security code\"", "\"ValueType\":1,"));
                Assert.Contains("\"lineText\":\"KEYED, CARD NOT PRESENT\"}", string.Join("\n", PrintLines(objTill)));
            }
        }

        [Fact]
        public void TillHangingUpDuringASale_LeavesTheProgramRunning()
        {
            // Only log text written after this length is checked, so earlier tests' output cannot
            // fail this one; a missing log counts as length 0.
            int iLogLength = File.Exists(ProgramFixture.LogFile) ? File.ReadAllText(ProgramFixture.LogFile).Length : 0;
            using (Till objTill = NewTill())
            {
                // The connection closes right after the acknowledgement while the sale keeps
                // running; after six seconds a status request must still be answered.
                using (Till.Connection objConnection = objTill.Connect())
                {
                    Assert.Equal("{\"status\":\"ProcessStarted\"}", objConnection.Request(Head + Sale + "\"MainMode\":0,\"TransactionAmount\":7.10}"));
                }
                Thread.Sleep(6000);
                Assert.Equal("{\"connected\":\"True\"}", objTill.Request(Head + "\"messagetype\":\"status\"}"));
            }
            Assert.DoesNotContain("Unhandled Exception", File.ReadAllText(ProgramFixture.LogFile).Substring(iLogLength));
        }

        [Fact]
        public void CancelTransaction_EndsTheRunningSaleCancelled()
        {
            using (Till objTill = NewTill())
            {
                using (Till.Connection objConnection = objTill.Connect())
                {
                    Assert.Equal("{\"status\":\"ProcessStarted\"}", objConnection.Request(Head + Sale + "\"MainMode\":0,\"TransactionAmount\":12.34}"));
                    // Waiting for 9991 makes sure the sale is underway before the cancel is sent
                    // on a second request.
                    Assert.NotNull(objTill.WaitFor(10000, "{\"Message\":9991,"));
                    Assert.Equal("{\"result\":True}", objTill.Request(Head + "\"messagetype\":\"canceltransaction\"}"));
                    string szResult = objTill.WaitFor(10000, "{\"Message\":9999,");
                    Assert.StartsWith("{\"Message\":9999,\"ResponseMessage1\":\"USER CANCELLED\",\"returnValue\":False,", szResult);
                    // No card-presented message may have arrived once the sale ended cancelled.
                    Assert.Null(objTill.WaitFor(0, "{\"Message\":9995,"));
                }
            }
        }

        [Fact]
        public void EndOfDay_ReconcilesOnTheTerminal()
        {
            // Only text added to printed.txt after its current length is read, so earlier reports
            // are ignored.
            string szPrinted = Path.Combine(ProgramFixture.AppPath, "printed.txt");
            long lBefore = File.Exists(szPrinted) ? new FileInfo(szPrinted).Length : 0;
            using (Till objTill = NewTill())
            {
                // The end-of-day request is given 30 seconds to answer.
                Assert.Equal("{\"result\":\"done\"}", objTill.Request(Head + "\"messagetype\":\"endofday\"}", 30000));
            }
            string szReport = File.ReadAllText(szPrinted).Substring((int)lBefore);
            Assert.Matches("Reconciliation ===\\s+Period \\d+ closed on terminal \\d{8}:", szReport);
        }

        [Fact]
        public void StartTask_AnswersBothWaysAndDropsTheTill()
        {
            using (Till objTill = NewTill())
            {
                using (Till.Connection objConnection = objTill.Connect())
                {
                    // The server acknowledges starttask, then closes the connection. The till
                    // receives that same acknowledgement as its only message.
                    Assert.Equal("{\"status\":\"ProcessStarted\"}", objConnection.Request(Head + "\"messagetype\":\"starttask\"}"));
                    Assert.True(objConnection.WaitClosed());
                    Assert.Equal(new List<string> { "{\"status\":\"ProcessStarted\"}" }, objTill.Messages);
                }
            }
        }

        [Fact]
        public void Disconnect_SaysNotConnectedAndDropsTheTill()
        {
            using (Till objTill = NewTill())
            {
                using (Till.Connection objConnection = objTill.Connect())
                {
                    // Disconnect answers connected False, and the server then closes the
                    // connection.
                    Assert.Equal("{\"connected\":\"False\"}", objConnection.Request(Head + "\"messagetype\":\"disconnect\"}"));
                    Assert.True(objConnection.WaitClosed());
                }
            }
        }

        [Fact]
        public void StartTransaction_WithoutTerminalIpIsInstanceNotFound()
        {
            using (Till objTill = NewTill())
            {
                // Dropping TerminalIP from Head makes the start fail with Instance Not Found.
                Assert.Equal("{\"Message\":9999,\"ResponseMessage1\":\"Instance Not Found\",\"returnValue\":false}",
                    Start(objTill, Sale + "\"MainMode\":0,\"TransactionAmount\":1", Head.Replace("\"TerminalIP\":\"127.0.0.1\",", "")));
            }
        }

        /// <summary>
        /// Each call runs the named non-public method on a new cVerifonePsdkTransaction built with
        /// null and an empty string.
        /// </summary>
        private static object Call(string szMethod, params object[] arrArgs)
        {
            return NonPublic.Call(new cVerifonePsdkTransaction(null, ""), szMethod, arrArgs);
        }

        [Fact]
        public void AuthResultString_SpellsEachOutcomeWithSpaces()
        {
            foreach (VerifoneSdk.AuthorizationResult eResult in Enum.GetValues(typeof(VerifoneSdk.AuthorizationResult)))
            {
                // Every outcome is its enum name with underscores turned into spaces, except
                // Approved, which gives "Unknown".
                string szExpected = eResult == VerifoneSdk.AuthorizationResult.Approved ? "Unknown" : eResult.ToString().Replace('_', ' ');
                Assert.Equal(szExpected, Call("AuthResultString", eResult));
            }
        }

        [Fact]
        public void StartsWithHeader_MatchesAHeadingAnywhereButNeverAnEmptyOne()
        {
            // The empty heading in the list must never match anything; "Merchant M123" still
            // matches with leading spaces and trailing text.
            ArrayList arrHeaders = new ArrayList { "", "Merchant M123" };
            Assert.True((bool)Call("StartsWithHeader", arrHeaders, "  Merchant M123 Ltd"));
            Assert.False((bool)Call("StartsWithHeader", arrHeaders, "TOTAL       GBP 12.34"));
            Assert.False((bool)Call("StartsWithHeader", arrHeaders, ""));
        }

        [Fact]
        public void GetDecimalValue_DividesByTenToTheScale()
        {
            // The result is the value divided by ten to the scale: 1999 at scale 2 gives 19.99,
            // 1500000000 at scale 9 gives 1.5, and scale 0 leaves 5.
            Assert.Equal(19.99, (double)Call("GetDecimalValue", new VerifoneSdk.Decimal(2, 1999)), 9);
            Assert.Equal(1.5, (double)Call("GetDecimalValue", new VerifoneSdk.Decimal(9, 1500000000)), 9);
            Assert.Equal(5.0, (double)Call("GetDecimalValue", new VerifoneSdk.Decimal(0, 5)));
            // Wrapping null in an array passes it as the one argument rather than as a null params
            // array; a null Decimal gives 0.
            Assert.Equal(0.0, (double)Call("GetDecimalValue", new object[] { null }));
        }
    }
}
