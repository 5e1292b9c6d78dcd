/*
 * Tests of pay at table on the PSDK terminal. PayAtTableTests drives the table loop inside the
 * running program: the Till answers its enquiries through an Answer delegate, and keypad input is
 * queued in ProgramFixture.KeypadFile before or while the loop reads it. Every test ends the loop
 * in a finally block, because the tests in the shared "Program" collection use the same program
 * and terminal one after another. PayAtTableRuleTests runs one stage at a time on a PsdkInstance
 * in the test process: it sets the private PatStage, calls DoPatStageProc, and reads the stage
 * that follows. That makes it possible to check gratuity, table list and part payment rules in
 * isolation.
 */
using System;
using System.IO;
using System.Text;
using System.Threading;
using Xunit;
using Stage = EFTConnectV3.PsdkInstance.PayAtTableStages;

namespace EFTConnectV3.Tests
{
    /// <summary>
    /// Pay at table on the Verifone PSDK terminal (EftType 23, EftMode 2), used as a till uses it:
    /// the till starts and ends the table loop, answers its PATEnquiry (9993) messages, and the
    /// terminal's keypad answers come from ProgramFixture.KeypadFile.
    /// </summary>
    [Collection("Program")]
    public class PayAtTableTests
    {
        /// <summary>
        /// The answer to every startpayattable request, including a second one while a loop is
        /// already running.
        /// </summary>
        private const string RUNNING = "{\"isRunning\":True,\"status\":\"\"}";

        /// <summary>
        /// Builds a pay-at-table request of the given type with fixed terminal, clerk, merchant and
        /// cash media settings; tests vary only the message type.
        /// </summary>
        private static string Request(string szMessageType)
        {
            return "{\"EftType\":23,\"EftMode\":2,\"messagetype\":\"" + szMessageType + "\",\"TerminalIP\":\"127.0.0.1\",\"eftno\":1,\"ListenPortNo\":29001," +
                "\"ClientID\":\"clerk\",\"MerchantId\":\"M100\",\"Password\":\"pw\",\"PromptForGratuityOnPED\":true,\"CashMediaNo\":3}";
        }

        /// <summary>
        /// Matches an enquiry message for one stage by its itemdata, which is the stage's numeric
        /// value; when szQuery is given, the ResponseMessage must equal it too.
        /// </summary>
        private static bool IsEnquiry(string szMessage, Stage eStage, string szQuery = null)
        {
            return szMessage.StartsWith("{\"Message\":9993,") && szMessage.Contains("\"itemdata\":\"" + (int)eStage + "\"") &&
                (szQuery == null || szMessage.Contains("\"ResponseMessage\":\"" + szQuery + "\""));
        }

        /// <summary>
        /// The reply body the Till gives to an enquiry; ResponseData carries the answer in the
        /// pipe- and comma-separated forms the loop parses.
        /// </summary>
        private static string Reply(string szResponseData)
        {
            return "{\"IsErrror\":false,\"ResponseData\":\"" + szResponseData + "\"}";
        }

        /// <summary>
        /// The till's side of a table: clerk 7, table 12 ("Window", 50.00 GBP) and a bar tab.
        /// </summary>
        private static string TableTill(string szMessage)
        {
            // Any clerk PIN is answered with clerk 7 here; tests that want a different clerk
            // answer a chosen PIN first and fall back to this method.
            if (IsEnquiry(szMessage, Stage.RequestClerkId))
            {
                return Reply("7");
            }
            if (IsEnquiry(szMessage, Stage.RequestTableList))
            {
                // Records are separated by '|' and fields by ',': type, position, number,
                // description, subtotal, so keypad choice 0 is table 12 and choice 1 is tab 5.
                return Reply("2,1,12,Window,50.00|3,2,5,Bar,20.00");
            }
            if (IsEnquiry(szMessage, Stage.GetTable))
            {
                // The table's amount, currency code and a third flag, in the same form the
                // ContinueTransaction answer uses.
                return Reply("50.00|GBP|false");
            }
            // Messages this method does not recognise get an empty JSON object.
            return "{}";
        }

        private static void Keys(params string[] arrKeys)
        {
            // Keys are appended, so the ones queued earlier and not yet read still come first.
            File.AppendAllLines(ProgramFixture.KeypadFile, arrKeys);
        }

        private static void EndLoop(Till objTill)
        {
            // Sent from the finally blocks so a failed assertion does not leave a loop running
            // into the next test.
            objTill.Request(Request("endpayattable"));
        }

        [Fact]
        public void StartPayAtTable_RunsAndASecondStartAttachesNothingTwice()
        {
            using (Till objTill = new Till())
            {
                // Set before the first request so no enquiry reaches the Till before it can
                // answer.
                objTill.Answer = TableTill;
                try
                {
                    Assert.Equal(RUNNING, objTill.Request(Request("startpayattable")));
                    Assert.Equal(RUNNING, objTill.Request(Request("startpayattable")));
                    Keys("1234");
                    // The wait succeeds once the loop has turned PIN 1234 into clerk 7 and sends
                    // an enquiry carrying that clerk.
                    Assert.NotNull(objTill.WaitFor(15000, "\"Message\":9993", "\"itemdata\":\"2\"", "\"ResponseMessage\":\"7\""));
                    // If the second start had attached a second loop or handler, PIN 1234 would
                    // have reached the Till more than once.
                    Assert.Single(objTill.Messages.FindAll(szMessage => IsEnquiry(szMessage, Stage.RequestClerkId, "1234")));
                }
                finally
                {
                    EndLoop(objTill);
                }
            }
        }

        [Fact]
        public void TableLoop_PartByCardWithEnteredGratuityThenRestInCashWithPercentAndReceipt()
        {
            // The file where the receipt printed by the loop is expected to appear.
            string szPrinted = Path.Combine(ProgramFixture.AppPath, "printed.txt");
            using (Till objTill = new Till())
            {
                // The till sends the receipt text Base64-encoded in UTF-8 inside its JSON answer.
                string szReceipt = Convert.ToBase64String(Encoding.UTF8.GetBytes("TABLE 12\nPAID IN FULL 33.00"));
                // Wraps TableTill: 30.00 is left after the part payment, and a 9999 result is
                // answered as complete only for the cash payment.
                objTill.Answer = szMessage =>
                {
                    if (IsEnquiry(szMessage, Stage.ContinueTransaction))
                    {
                        return Reply("30.00|GBP|false");
                    }
                    if (szMessage.StartsWith("{\"Message\":9999,"))
                    {
                        // The card payment is answered as not complete, so the loop goes on to ask
                        // what is left; the cash one completes the table and carries the receipt
                        // to print.
                        return szMessage.Contains("\"IsCash\":True") ? "{\"TransactionComplete\":true,\"ReceiptText\":\"" + szReceipt + "\"}" : "{\"TransactionComplete\":false}";
                    }
                    return TableTill(szMessage);
                };
                try
                {
                    // Clerk PIN, table 12, confirm; part payment of 20.00 with 2.50 entered as
                    // gratuity, by card. Then continue; pay the 30.00 left with 10 % in cash, and
                    // print the receipt.
                    Keys("1234", "0", "yes", "1", "20.00", "5", "2.50", "0", "yes",
                        "yes", "0", "2", "1", "yes", "yes", "yes");
                    Assert.Equal(RUNNING, objTill.Request(Request("startpayattable")));
                    // The ResponseMessage "2|12|1" is the table's type, number and position, so
                    // this enquiry refers to table 12.
                    Assert.NotNull(objTill.WaitFor(15000, "\"Message\":9993", "\"itemdata\":\"4\"", "\"ResponseMessage\":\"2|12|1\""));
                    // Amounts are in minor units: the entered 2.50 gratuity comes back as 250.
                    Assert.NotNull(objTill.WaitFor(15000, "\"Message\":9999", "\"returnValue\":True", "\"IsCash\":False", "\"TransactionAmount\":2250", "\"GratuityAmount\":250"));
                    // The cash payment of the 30.00 left, with 10% of it (3.00) as a gratuity of
                    // 300.
                    Assert.NotNull(objTill.WaitFor(15000, "\"Message\":9999", "\"returnValue\":True", "\"IsCash\":True", "\"TransactionAmount\":3000", "\"GratuityAmount\":300"));
                    Assert.NotNull(objTill.WaitFor(15000, "\"Message\":9993", "\"itemdata\":\"14\"", "\"ResponseMessage\":\"2|12|1\""));
                    // Shows the Base64 receipt from the till's answer was decoded and printed.
                    Assert.Contains("PAID IN FULL 33.00", File.ReadAllText(szPrinted));
                    // Only one continue enquiry is expected, the one after the card payment; the
                    // cash payment completes the table without another.
                    Assert.Single(objTill.Messages.FindAll(szMessage => IsEnquiry(szMessage, Stage.ContinueTransaction, "2|12|1")));
                }
                finally
                {
                    EndLoop(objTill);
                }
            }
        }

        [Fact]
        public void EndPayAtTable_RepliesDropsTheConnectionAndEndsTheLoop()
        {
            using (Till objTill = new Till())
            {
                // PIN 2222 gives clerk 9 and any other PIN gives clerk 7 from TableTill, so the
                // clerk in later enquiries shows which loop sent them.
                objTill.Answer = szMessage => IsEnquiry(szMessage, Stage.RequestClerkId, "2222") ? Reply("9") : TableTill(szMessage);
                try
                {
                    Assert.Equal(RUNNING, objTill.Request(Request("startpayattable")));
                    Keys("1111");
                    // The loop waits at the table list when the till ends it.
                    Assert.NotNull(objTill.WaitFor(15000, "\"Message\":9993", "\"itemdata\":\"2\""));
                    // A fresh connection sends the end request so that its answer and the dropped
                    // socket can be checked.
                    using (Till.Connection objConnection = objTill.Connect())
                    {
                        // endpayattable is answered with connected True, and the program then
                        // closes this connection.
                        Assert.Equal("{\"connected\":\"True\"}", objConnection.Request(Request("endpayattable")));
                        Assert.True(objConnection.WaitClosed());
                    }
                    // The ended loop lets go of the terminal (given a moment to finish): a new start
                    // runs one loop, whose clerk PIN reaches the till once.
                    Thread.Sleep(500);
                    // Accepted as running again, which shows the ended loop has released the
                    // terminal.
                    Assert.Equal(RUNNING, objTill.Request(Request("startpayattable")));
                    Keys("2222");
                    Assert.NotNull(objTill.WaitFor(15000, "\"Message\":9993", "\"itemdata\":\"2\"", "\"ResponseMessage\":\"9\""));
                    // Exactly one clerk enquiry with PIN 2222 shows a single loop took the new
                    // key.
                    Assert.Single(objTill.Messages.FindAll(szMessage => IsEnquiry(szMessage, Stage.RequestClerkId, "2222")));
                }
                finally
                {
                    EndLoop(objTill);
                }
            }
        }
        [Fact]
        public void EndPayAtTable_WhileATableIsToBeConfirmed_TheNextStartAsksForTheClerkAgain()
        {
            using (Till objTill = new Till())
            {
                objTill.Answer = szMessage => IsEnquiry(szMessage, Stage.RequestClerkId, "2222") ? Reply("9") : TableTill(szMessage);
                try
                {
                    // Clerk PIN 1111 and table choice 0 are queued up front, so the loop reaches
                    // the table confirmation without waiting for input.
                    Keys("1111", "0");
                    Assert.Equal(RUNNING, objTill.Request(Request("startpayattable")));
                    // The terminal asks to confirm table 12 when the till ends the loop.
                    Assert.NotNull(objTill.WaitFor(15000, "\"Message\":9993", "\"itemdata\":\"2\"", "\"ResponseMessage\":\"7\""));
                    // Gives the loop time to reach the confirmation stage and wait there for a key
                    // before the end request arrives.
                    Thread.Sleep(1000);
                    EndLoop(objTill);
                    // Lets the ended loop finish before the new start.
                    Thread.Sleep(500);
                    // Only messages after the restart count, so the old loop's clerk-7 enquiry
                    // cannot satisfy the checks below.
                    int iFrom = objTill.Messages.Count;
                    Assert.Equal(RUNNING, objTill.Request(Request("startpayattable")));
                    Keys("2222");
                    Assert.NotNull(objTill.WaitFor(15000, iFrom, "\"Message\":9993", "\"itemdata\":\"2\""));
                    // A timeout of 0 only checks messages already recorded: since the restart, no
                    // enquiry with clerk 7 may appear, so the new loop asked for a clerk rather
                    // than resuming.
                    Assert.Null(objTill.WaitFor(0, iFrom, "\"Message\":9993", "\"itemdata\":\"2\"", "\"ResponseMessage\":\"7\""));
                }
                finally
                {
                    EndLoop(objTill);
                }
            }
        }

        [Fact]
        public void EndPayAtTable_WhileTheTillIsSlowToAnswer_TheNextStartRunsOneLoop()
        {
            using (Till objTill = new Till())
            {
                objTill.Answer = szMessage =>
                {
                    // Delays the answer to PIN 1111 by three seconds, so the old loop is still
                    // waiting on the Till when it is ended and restarted.
                    if (IsEnquiry(szMessage, Stage.RequestClerkId, "1111"))
                    {
                        Thread.Sleep(3000);
                    }
                    return IsEnquiry(szMessage, Stage.RequestClerkId, "2222") ? Reply("9") : TableTill(szMessage);
                };
                try
                {
                    Keys("1111");
                    Assert.Equal(RUNNING, objTill.Request(Request("startpayattable")));
                    // The clerk enquiry with PIN 1111 has been sent, so the Till's slow answer is
                    // now under way.
                    Assert.NotNull(objTill.WaitFor(15000, "\"Message\":9993", "\"ResponseMessage\":\"1111\""));
                    using (Till.Connection objConnection = objTill.Connect())
                    {
                        Assert.Equal("{\"connected\":\"True\"}", objConnection.Request(Request("endpayattable")));
                        Assert.True(objConnection.WaitClosed());
                    }
                    // Marks the restart, so only messages from the new loop, and any late ones
                    // from the old, are checked.
                    int iFrom = objTill.Messages.Count;
                    Assert.Equal(RUNNING, objTill.Request(Request("startpayattable")));
                    Keys("2222");
                    // Only the new loop, with clerk 9, goes on: the ended one never asks for clerk 7's tables.
                    Assert.NotNull(objTill.WaitFor(15000, iFrom, "\"Message\":9993", "\"itemdata\":\"2\"", "\"ResponseMessage\":\"9\""));
                    // Waits four seconds, longer than the three-second delay, so a late clerk-7
                    // answer to the old loop would have time to show up if that loop went on.
                    Assert.Null(objTill.WaitFor(4000, iFrom, "\"Message\":9993", "\"itemdata\":\"2\"", "\"ResponseMessage\":\"7\""));
                }
                finally
                {
                    EndLoop(objTill);
                }
            }
        }
    }

    /// <summary>
    /// The table loop's rules, one stage at a time (DoPatStageProc) on an instance in this process
    /// with its own stand-in terminal and keypad file.
    /// </summary>
    public class PayAtTableRuleTests
    {
        /// <summary>
        /// A keypad file used only by these rule tests, apart from the one the running program
        /// reads.
        /// </summary>
        private static readonly string KeypadFile = Path.Combine(ProgramFixture.AppPath, "keypad-rules.txt");

        /// <summary>
        /// Clears the file once for the class, so keys left from an earlier run are not read as
        /// answers here.
        /// </summary>
        static PayAtTableRuleTests()
        {
            File.WriteAllText(KeypadFile, "");
        }

        private static PsdkInstance Connect()
        {
            // Set before the instance is created so it reads its keypad answers from this class's
            // file.
            Environment.SetEnvironmentVariable("PSDK_KEYPAD_FILE", KeypadFile);
            PsdkInstance objInstance = new PsdkInstance("127.0.0.9", PsdkInstance.CommsMode.Tcpip, 9, Path.Combine(ProgramFixture.AppPath, "rules"));
            // The rule tests need an initialised instance; an error here would make every stage
            // call meaningless.
            Assert.False(objInstance.InitInstance(PsdkInstance.DeviceModes.PayAtCounter, "clerk", "", "", true, 0).m_bIsError);
            return objInstance;
        }

        /// <summary>
        /// Runs one stage with these keypad answers and returns the stage it moves to.
        /// </summary>
        private static Stage Step(PsdkInstance objInstance, Stage eStage, params string[] arrKeys)
        {
            // Keys are queued before the stage runs, because the stage reads its answer during
            // DoPatStageProc.
            File.AppendAllLines(KeypadFile, arrKeys);
            // The stage is set directly, so any stage can be tested without running the stages
            // before it.
            NonPublic.Set(objInstance, "PatStage", eStage);
            NonPublic.Call(objInstance, "DoPatStageProc");
            return NonPublic.Get<Stage>(objInstance, "PatStage");
        }

        [Fact]
        public void Gratuity_PercentsOfTheOutstandingRoundUpAndEnteredOrNoneReplaceAnEarlierOne()
        {
            PsdkInstance objInstance = Connect();
            try
            {
                // 33.33 is chosen so that every percent gives a fraction of a penny and must be
                // rounded.
                PsdkInstance.TrackData objTrack = new PsdkInstance.TrackData { TrackType = 2, TrackOffset = 12, SubTotal = 33.33m, PaymentAmount = 33.33m };
                NonPublic.Set(objInstance, "m_objCurrentTrack", objTrack);
                // Keypad choices 1 to 4 pick a percent of the outstanding amount; each expected
                // value is rounded up to the penny, so choice 2 (10%) turns 3.333 into 3.34.
                string[] arrChoices = { "1", "2", "3", "4" };
                decimal[] arrExpected = { 1.67m, 3.34m, 4.17m, 5.00m };
                for (int i = 0; i < arrChoices.Length; i++)
                {
                    Assert.Equal(Stage.SelectPaymentType, Step(objInstance, Stage.PromptForGratuity, arrChoices[i]));
                    Assert.Equal(arrExpected[i], objTrack.GratuityValue);
                }
                // Choice 5 moves to entering an amount instead of applying a percent.
                Assert.Equal(Stage.EnterGratuityValue, Step(objInstance, Stage.PromptForGratuity, "5"));
                // Cancelling the entry returns to the prompt and keeps the 5.00 from choice 4.
                Assert.Equal(Stage.PromptForGratuity, Step(objInstance, Stage.EnterGratuityValue, "cancel"));
                Assert.Equal(5.00m, objTrack.GratuityValue);
                // An entered amount replaces the earlier gratuity and moves on to choosing the
                // payment type.
                Assert.Equal(Stage.SelectPaymentType, Step(objInstance, Stage.EnterGratuityValue, "2.5"));
                Assert.Equal(2.50m, objTrack.GratuityValue);
                // Choice 0 means no gratuity: the value becomes 0 and the loop goes on to payment.
                Assert.Equal(Stage.SelectPaymentType, Step(objInstance, Stage.PromptForGratuity, "0"));
                Assert.Equal(0m, objTrack.GratuityValue);
            }
            finally
            {
                objInstance.CloseInstance();
            }
        }

        [Fact]
        public void TableList_RecordsSplitIntoTracksAndTheChosenOneTaken()
        {
            PsdkInstance objInstance = Connect();
            try
            {
                // Captures what the stage asks the till for, to check that the clerk id is sent.
                string szQuery = null;
                objInstance.OnPayAtTableEvent += (objSender, e) =>
                {
                    if (e.m_ePatStage == Stage.RequestTableList)
                    {
                        szQuery = e.m_szQueryData;
                        // Two records: a full one, and one with only type, position and number,
                        // which tests how missing fields are filled in.
                        e.ResponseData = "2,1,12,Window,50.25|3,4,5";
                    }
                };
                // The stage sends the current clerk id as its query, so 7 is set here and expected
                // back as "7".
                NonPublic.Set(objInstance, "CurrentClerkId", 7L);
                // Key 0 picks the first record; every field is copied into the current track, and
                // Description becomes "Table 12" from the type and number.
                Assert.Equal(Stage.ConfirmTable, Step(objInstance, Stage.RequestTableList, "0"));
                Assert.Equal("7", szQuery);
                PsdkInstance.TrackData objTrack = NonPublic.Get<PsdkInstance.TrackData>(objInstance, "m_objCurrentTrack");
                Assert.Equal(new object[] { 2, 1, 12L, "Window", 50.25m, "Table 12" },
                    new object[] { objTrack.TrackType, objTrack.TransPos, objTrack.TrackOffset, objTrack.Desc, objTrack.SubTotal, objTrack.Description });
                // Key 1 picks the second record: missing fields become "" and 0, and type 3 is
                // described as "Tab 5".
                Assert.Equal(Stage.ConfirmTable, Step(objInstance, Stage.RequestTableList, "1"));
                objTrack = NonPublic.Get<PsdkInstance.TrackData>(objInstance, "m_objCurrentTrack");
                Assert.Equal(new object[] { 3, 4, 5L, "", 0m, "Tab 5" },
                    new object[] { objTrack.TrackType, objTrack.TransPos, objTrack.TrackOffset, objTrack.Desc, objTrack.SubTotal, objTrack.Description });
            }
            finally
            {
                objInstance.CloseInstance();
            }
        }

        [Fact]
        public void PartPayment_OutstandingIsWhatTheTillSaysIsLeftAndNothingLeftEndsTheTable()
        {
            PsdkInstance objInstance = Connect();
            try
            {
                // Changed later in the test so the same handler can report money left or none
                // left.
                string szLeft = "30.00|GBP|false";
                string szQuery = null;
                objInstance.OnPayAtTableEvent += (objSender, e) =>
                {
                    if (e.m_ePatStage == Stage.ContinueTransaction)
                    {
                        szQuery = e.m_szQueryData;
                        e.ResponseData = szLeft;
                    }
                };
                PsdkInstance.TrackData objTrack = new PsdkInstance.TrackData { TrackType = 2, TransPos = 1, TrackOffset = 12, SubTotal = 50m, PaymentAmount = 20m };
                NonPublic.Set(objInstance, "m_objCurrentTrack", objTrack);
                // Gives the current payment session sale arguments before ContinueTransaction
                // runs.
                NonPublic.Get<PsdkInstance.PaymentSession>(objInstance, "CurrentPaymentSession").PaySessionArgs = new PsdkInstance.PaymentSessionArgs(VerifoneSdk.TransactionType.Sale);
                // The till is asked about track type 2, number 12 and position 1 (as "2|12|1"),
                // and its 30.00 reply becomes the outstanding amount.
                Assert.Equal(Stage.TransactionPayPrompt, Step(objInstance, Stage.ContinueTransaction, "yes"));
                Assert.Equal("2|12|1", szQuery);
                Assert.Equal(30m, objTrack.OutStanding);
                // Key 0 pays the whole outstanding, so the payment amount becomes 30 rather than
                // the earlier 20, then the gratuity prompt follows.
                Assert.Equal(Stage.PromptForGratuity, Step(objInstance, Stage.TransactionPayPrompt, "0"));
                Assert.Equal(30m, objTrack.PaymentAmount);
                szLeft = "0|GBP|false";
                // With nothing left, the table is finished and the loop goes back to asking for a
                // clerk, without reading a key.
                Assert.Equal(Stage.RequestClerkId, Step(objInstance, Stage.ContinueTransaction));
            }
            finally
            {
                objInstance.CloseInstance();
            }
        }
    }
}
