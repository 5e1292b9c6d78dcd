/*
 * Checks two rules on their own: the log purge keeps the newest 40 files that follow one log's
 * name pattern and leaves other logs alone. It also checks that two STX/EOT-framed packets sent in
 * one write are each answered, in order, by the shared running program.
 */
using System;
using System.IO;
using Xunit;

namespace EFTConnectV3.Tests
{
    /// <summary>
    /// The rules under the program's start and its framing: the log purge and the session's packets.
    /// </summary>
    public class ProgramRuleTests
    {
        [Fact]
        public void ClearOldLogFiles_KeepsTheNewest40OfEachLog()
        {
            // Each run gets a fresh folder, so files left by an earlier run cannot change the
            // count.
            string szAppPath = Path.Combine(Path.GetTempPath(), "eft-logs-" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
            string szFolder = Path.Combine(szAppPath, "LogFiles");
            Directory.CreateDirectory(szFolder);
            DateTime dtFirst = new DateTime(2026, 1, 1);
            // There are 45 daily files, oldest first, so the purge must delete the five oldest (45
            // - 40 = 5) and keep the rest.
            for (int i = 0; i < 45; i++)
            {
                string szFile = Path.Combine(szFolder, dtFirst.AddDays(i).ToString("yyyyMMdd") + "EFTConnectV3.Log");
                File.WriteAllText(szFile, "x");
                // The last-write times follow the names, so the newest 40 are the same whether the
                // purge orders files by name or by time.
                File.SetLastWriteTime(szFile, dtFirst.AddDays(i));
            }
            // This file belongs to another log and carries the oldest day. It must survive, which
            // shows that each log is counted apart.
            File.WriteAllText(Path.Combine(szFolder, "20260101Psdk.Log"), "x");

            LogType.ClearOldLogFiles(szAppPath);

            string[] arrLeft = Directory.GetFiles(szFolder, "*EFTConnectV3.Log");
            Assert.Equal(40, arrLeft.Length);
            // The fifth-oldest file is the last one deleted and the sixth-oldest is the first one
            // kept.
            Assert.False(File.Exists(Path.Combine(szFolder, "20260105EFTConnectV3.Log")));
            Assert.True(File.Exists(Path.Combine(szFolder, "20260106EFTConnectV3.Log")));
            Assert.True(File.Exists(Path.Combine(szFolder, "20260101Psdk.Log")));
            Directory.Delete(szAppPath, true);
        }
    }

    [Collection("Program")]
    public class SessionTests
    {
        [Fact]
        public void Session_AnswersTwoPacketsSentTogetherInOrder()
        {
            using (Till objTill = new Till())
            using (Till.Connection objConnection = objTill.Connect())
            {
                // Both frames go in one write, so the program must split them at EOT and STX and
                // answer each in turn.
                objConnection.Send("{\"EftType\":0,\"messagetype\":\"status\"}\u0004\u0002{\"messagetype\":\"status\"}");
                Assert.Equal("{\"connected\":\"False\"}", objConnection.Read());
                // The second frame has no EftType and still gets the status answer, so the session
                // routes it without one.
                Assert.Equal("{\"connected\":\"False\"}", objConnection.Read());
            }
        }
    }
}
