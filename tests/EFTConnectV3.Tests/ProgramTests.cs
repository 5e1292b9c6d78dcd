/*
 * Uses the one program process that ProgramFixture starts for the Program collection, driving it
 * as a till would. The tests check the startup log lines, that a second instance exits while the
 * first keeps listening, and the fallback handler's answers to unknown or absent EftType values.
 * They also check the log rows written over a session's life. Because every test shares that
 * process, its port and the day's log file, results and log rows from earlier tests are still
 * present, so checks pick theirs out by distinct values such as eftno.
 */
using System.Threading;
using Xunit;

namespace EFTConnectV3.Tests
{
    /// <summary>
    /// The program's start, its log and the fallback handler, used as a till uses them.
    /// </summary>
    [Collection("Program")]
    public class ProgramTests
    {
        [Fact]
        public void Start_ListensLogsAndKeepsASecondStartOut()
        {
            // These lines were written when the fixture's process started; LogHas polls the file
            // for up to 10 s.
            Assert.True(ProgramFixture.LogHas("Welcome To EFTConnect 3.0.0"));
            Assert.True(ProgramFixture.LogHas("Server Started On Port: 29000"));
            // A second instance on the same port must end by itself within 20 s.
            using (System.Diagnostics.Process objSecond = ProgramFixture.Start())
            {
                Assert.True(objSecond.WaitForExit(20000));
            }
            // The first instance must still accept connections after the second one has gone.
            Assert.True(Till.CanConnect());
        }

        [Fact]
        public void Fallback_StatusSaysNotConnected()
        {
            using (Till objTill = new Till())
            {
                // EftType 0 reaches the fallback handler, so status gets the not-connected answer.
                Assert.Equal("{\"connected\":\"False\"}", objTill.Request("{\"EftType\":0,\"messagetype\":\"status\",\"ListenPortNo\":29001}"));
                // A till that writes a space after each colon is read the same.
                Assert.Equal("{\"connected\":\"False\"}", objTill.Request("{\"EftType\": 0, \"messagetype\": \"status\", \"ListenPortNo\": 29001}"));
            }
        }

        [Fact]
        public void Fallback_StartTransactionAndOtherTypesGetUnknownDeviceType()
        {
            using (Till objTill = new Till())
            {
                using (Till.Connection objConnection = objTill.Connect())
                {
                    // The acknowledgement comes at once on this connection. The result is then
                    // sent to the till's own listener, on ListenPortNo 29001, and this connection
                    // is closed.
                    Assert.Equal("{\"status\":\"ProcessStarted\"}", objConnection.Request("{\"EftType\":99,\"messagetype\":\"starttransaction\",\"eftno\":3,\"ListenPortNo\":29001}"));
                    // The eftno of 3 in the request must come back as EftNo 3 in the result that
                    // reaches the till.
                    Assert.NotNull(objTill.WaitFor(10000, "\"Message\":9999", "\"ResponseMessage1\":\"Unknown Device Type\"", "\"EftNo\":3", "\"returnValue\":false"));
                    Assert.True(objConnection.WaitClosed());
                }
                using (Till.Connection objConnection = objTill.Connect())
                {
                    // A request with no EftType at all also goes to the fallback. It is sent
                    // without reading the acknowledgement, since the test only waits for the
                    // close.
                    objConnection.Send("{\"messagetype\":\"endofday\",\"eftno\":4,\"ListenPortNo\":29001}");
                    Assert.True(objConnection.WaitClosed());
                    // The EftNo 4 text tells this result apart from the first test's result, which
                    // is still in the list.
                    Assert.NotNull(objTill.WaitFor(10000, "Unknown Device Type", "\"EftNo\":4"));
                }
            }
        }

        [Fact]
        public void Log_EveryRowOfTheListLandsInTheDaysFile()
        {
            using (Till objTill = new Till())
            {
                using (Till.Connection objConnection = objTill.Connect())
                {
                    // This is the session's first packet, and its data row must appear in the log.
                    objConnection.Request("{\"EftType\":0,\"messagetype\":\"status\",\"eftno\":77}");
                    // A later packet of the session goes straight to the handler; this one is cut
                    // short, so the handler throws.
                    objConnection.Send("{\"messagetype\":\"st");
                    Assert.True(ProgramFixture.LogHas("Exception From ProcessPosRequest: "));
                }
                // These rows are checked after the using block has closed the connection, so the
                // disconnect row has had its chance to be written.
                Assert.True(ProgramFixture.LogHas("Client Connected: 127.0.0.1"));
                Assert.True(ProgramFixture.LogHas("Client Data: {\"EftType\":0,\"messagetype\":\"status\",\"eftno\":77}"));
                Assert.True(ProgramFixture.LogHas("Client Disconnected: 127.0.0.1"));
            }
        }
    }
}
