/*
 * Runs handkeyclientcmd from its Main against a simulated hand reader and TCP front ends, then
 * checks what reaches the front ends, the reader's database and the program's output and log file.
 * ServiceTest enrols two users before each start, 1234 with time zone 0 and 4250 with time zone
 * 61, and the expected strings are built from those records. The front ends see a user as
 * id:template:authority:threshold:timezone, while the reader's GETUSER answer gives the same
 * values as space-separated fields after a ten-digit id.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

namespace HandKey.Tests
{
    /// <summary>
    /// handkeyclientcmd started from its Main, the stand-in as reader and sockets as front ends.
    /// </summary>
    public abstract class ServiceTest : IDisposable
    {
        protected readonly StandIn mReader = new StandIn();
        protected readonly int mFaPort = StandIn.FreePort();
        protected RunningProgram mService;

        /// <summary>
        /// Start enrols the two users, launches the program in the given run mode and returns a
        /// front end connected to mFaPort, which the caller disposes.
        /// </summary>
        protected FrontEnd Start(string pRunMode)
        {
            mReader.AddUser("1234", "1 2 3 4 5 6 7 8 9", 3, 50, 0);
            mReader.AddUser("4250", "1 2 3 4 5 6 7 8 9", 0, 50, 61);
            mService = new RunningProgram("handkeyclientcmd", $"-runMode {pRunMode} {mReader.Reader} -faIp 127.0.0.1 -faPort {mFaPort} -loopTemp 100");
            return new FrontEnd(mFaPort);
        }

        public void Dispose()
        {
            // mService stays null in tests that never start the program, such as
            // IsValidListsEveryBadSwitch, which uses RunningProgram.Run.
            mService?.Dispose();
            mReader.Dispose();
        }
    }

    public class HandkeyClientExecTests : ServiceTest
    {
        [Fact]
        public void HandsReachEveryFrontEndUntilOneAsksToClose()
        {
            using FrontEnd vFirst = Start("exec");
            using FrontEnd vSecond = new FrontEnd(mFaPort);
            mService.WaitFor("Connecté au lecteur");
            // This sets the reader's clock to 2015-03-04 05:06:07; the clock keeps running, so the
            // expected timestamp allows seconds 00 to 09.
            mReader.Ask("PUTTIME 15 3 4 5 6 7");

            mReader.Hand("1234");
            Assert.Matches(new Regex("#a1234:2015030405060[0-9]#"), vFirst.WaitFor("#a1234:"));
            vSecond.WaitFor("#a1234:");
            // A user enrolled while the program runs, with a full ten-digit id, still reaches the
            // front ends.
            mReader.AddUser("4000000000", "1 2 3 4 5 6 7 8 9", 3, 50, 0);
            mReader.Hand("4000000000");
            vSecond.WaitFor("#a4000000000:");
            // 77 is unknown, so it is denied and must not reach the front ends; 4250 has time zone
            // 61, so it is refused and arrives marked "#i" where a verified hand is marked "#a".
            mReader.Hand("77");
            mReader.Hand("4250");
            Assert.DoesNotContain("77", vFirst.WaitFor("#i4250:"));
            vSecond.WaitFor("#i4250:");

            // CLOSE from any front end ends the program, which closes its logger and leaves the
            // transmitted hands in its log file under ConfigHome.
            vSecond.Send("CLOSE#");
            string vOutput = mService.WaitForExit();
            Assert.Contains("Fermeture du logger", vOutput);
            string vLogFile = Directory.GetFiles(mService.ConfigHome, "HandKeyLogs - *.txt")[0];
            Assert.Contains("Transmit access #a1234:", File.ReadAllText(vLogFile));
        }

        [Fact]
        public void AFrontEndThatIsGoneDoesNotKeepTheHandsFromTheOthers()
        {
            FrontEnd vGone = Start("exec");
            mService.WaitFor("Prise en compte d'une nouvelle connexion");
            using FrontEnd vFa = new FrontEnd(mFaPort);
            mService.WaitFor("Prise en compte d'une nouvelle connexion", 2);
            mService.WaitFor("Connecté au lecteur");
            // vGone is reset without being disposed; the anchored regex then shows that vFa gets
            // exactly the refused and the verified hand, each with a 14-digit timestamp.
            vGone.Reset();

            mReader.Hand("4250");
            mReader.Hand("1234");
            Assert.Matches(new Regex("^#i4250:[0-9]{14}##a1234:[0-9]{14}#$"), vFa.WaitFor("#a1234:"));
        }

        [Fact]
        public void AuthorisationsSetTheTimeZoneInTheReader()
        {
            using FrontEnd vFa = Start("exec");
            mService.WaitFor("Connecté au lecteur");

            // 4250-true moves 4250 from time zone 61 to 0 in the reader, and the front end gets
            // the new record followed by 100%.
            vFa.Send("1234-maybe#4250-true#");
            Assert.EndsWith("#4250:1 2 3 4 5 6 7 8 9:0:50:0##100%#", vFa.WaitFor("#100%#"));
            Assert.Equal("OK 0000004250 1 2 3 4 5 6 7 8 9 0 50 0", mReader.Ask("GETUSER 0000004250"));

            // false gives both users time zone 61; progress goes 50% then 100%, and the reader
            // displays a message while the rights are being updated.
            vFa.Send("1234-false#4250-false#AUTHS#");
            Assert.EndsWith("#1234:1 2 3 4 5 6 7 8 9:3:50:61##50%##4250:1 2 3 4 5 6 7 8 9:0:50:61##100%#", vFa.WaitFor("#50%##4250:1 2 3 4 5 6 7 8 9:0:50:61##100%#"));
            mReader.Program.WaitFor("display: MAJ DROITS EN COURS");
            Assert.Equal("OK 0000001234 1 2 3 4 5 6 7 8 9 3 50 61", mReader.Ask("GETUSER 0000001234"));
            Assert.Equal("OK 0000004250 1 2 3 4 5 6 7 8 9 0 50 61", mReader.Ask("GETUSER 0000004250"));
        }

        [Fact]
        public void BackupDeleteAndRequestAnswerTheFrontEnd()
        {
            using FrontEnd vFa = Start("exec");
            mService.WaitFor("Connecté au lecteur");

            // The BACKUP request is split over two sends a second apart, so the program must
            // gather it up to the closing '#'; 1234 comes back as a record and the unknown 999 as
            // "Introuvable:999".
            vFa.Send("BACKUP\n12");
            Thread.Sleep(1000);
            vFa.Send("34\n999#");
            Assert.Equal("#50%##100%##1234:1 2 3 4 5 6 7 8 9:3:50:0##Introuvable:999##100%##FINISHED#", vFa.WaitFor("#FINISHED#"));

            vFa.Send("DELETE\n1234#");
            vFa.WaitFor("#FINISHED##100%##FINISHED#");
            Assert.StartsWith("ERR", mReader.Ask("GETUSER 0000001234"));

            using FrontEnd vAsking = new FrontEnd(mFaPort);
            // REQUEST is answered only to the asking socket: vFa's next markers carry no 4250.
            vAsking.Send("REQUEST\n4250\n5000#");
            Assert.Equal("#4250:1 2 3 4 5 6 7 8 9:0:50:61#", vAsking.WaitFor("#4250:"));
            Assert.DoesNotContain("4250", vFa.WaitFor("#FINISHED##100%##FINISHED#"));
        }

        [Fact]
        public void IsValidListsEveryBadSwitch()
        {
            // Every switch is bad, and the output lists each in the order hostIp, faIp, hostPort,
            // faPort, runMode; port 0 is rejected and "Exec" fails because only lower-case modes
            // match.
            string vOutput = RunningProgram.Run("handkeyclientcmd", "-hostIp 1.2.3.x -faIp x -hostPort 0 -faPort 0 -runMode Exec");

            // Trimming and adding one newline makes the comparison independent of how many
            // newlines end the output.
            Assert.Equal("Paramétre invalide: hostIp\nParamétre invalide: faIp\nParamétre invalide: hostPort\n" +
                "Paramétre invalide: faPort\nParamétre invalide: runMode (exec, test ou stim attendus)\n", vOutput.Trim('\n') + "\n");
        }

        [Fact]
        public void WithoutAReaderItKeepsTryingAndLogsEachFailure()
        {
            // No reader listens on the free host port, so the program must keep retrying and log
            // each failed connection instead of exiting.
            mService = new RunningProgram("handkeyclientcmd", $"-runMode exec -hostPort {StandIn.FreePort()} -faPort {mFaPort} -loopTemp 100");

            mService.WaitFor("Echec d'initialisation de la connexion à 127.0.0.1", 3);
        }
    }

    public class HandkeyClientRestoreTests : ServiceTest
    {
        [Fact]
        public void RestoreReplacesTheReaderDatabase()
        {
            using FrontEnd vFa = Start("exec");
            mService.WaitFor("Connecté au lecteur");

            // After the restore, INFO counts only the two restored users, so 1234 and 4250 are
            // gone, and the reader is put back in service.
            vFa.Send("RESTORE\n1111:1 2 3 4 5 6 7 8 9:2:40:0\n2222:9 8 7 6 5 4 3 2 1:5:60:61#");

            Assert.Equal("#50%##100%##100%##FINISHED#", vFa.WaitFor("#FINISHED#", 40));
            Assert.Equal("OK 0 2", mReader.Ask("INFO"));
            Assert.Equal("OK 0000001111 1 2 3 4 5 6 7 8 9 2 40 0", mReader.Ask("GETUSER 0000001111"));
            Assert.Equal("OK 0000002222 9 8 7 6 5 4 3 2 1 5 60 61", mReader.Ask("GETUSER 0000002222"));
            mReader.Program.WaitFor("display: EN SERVICE");
        }

        [Fact]
        public void ARecordThatDoesNotParseFailsTheRestoreOfTheOthersNot()
        {
            using FrontEnd vFa = Start("exec");
            mService.WaitFor("Connecté au lecteur");

            vFa.Send("RESTORE\n1111:1 2 3 4 5 6 7 8 9:2:40:0\n2222:9 8 x 6 5 4 3 2 1:5:60:61\n3333:1 2 3 4 5 6 7 8 9:2:40:0#");

            // With three records the progress moves by thirds; the middle one has "x" in its
            // template and fails the whole result, yet 1111 and 3333 are stored, as INFO's count
            // of 2 shows.
            Assert.Equal("#33%##66%##100%##100%##FAILED#", vFa.WaitFor("#FAILED#", 40));
            Assert.Equal("OK 0 2", mReader.Ask("INFO"));
            Assert.Equal("OK 0000003333 1 2 3 4 5 6 7 8 9 2 40 0", mReader.Ask("GETUSER 0000003333"));
            mReader.Program.WaitFor("in service");
        }
    }

    public class HandkeyClientTestModeTests : ServiceTest
    {
        [Fact]
        public void TestModeReadsUser6868AndTheDatalogsThenDisconnects()
        {
            // The user and the hand are in the reader before the program starts, so test mode
            // finds both the record and a datalog.
            mReader.AddUser("6868", "6 8 6 8 6 8 6 8 6", 1, 30, 0);
            mReader.Hand("6868");

            // The front end is closed at once, because test mode exits on its own.
            Start("test").Dispose();
            string vOutput = mService.WaitForExit(120);

            Assert.Contains("UserDatas #6868:6 8 6 8 6 8 6 8 6:1:30:0#", vOutput);
            Assert.Contains("Identity verified 0000006868", vOutput);
            Assert.Contains("RunTime GetLogs", vOutput);
            Assert.Contains("HandkeyImpl::disconnectFromHost", vOutput);
        }
    }

    public class HandkeyClientStimTests : ServiceTest
    {
        [Fact]
        public void StimServesTheSimulatedUsersAndAlternatesItsMessages()
        {
            using FrontEnd vFa = Start("stim");
            mService.WaitFor("Stim:connectHost");

            // In stim mode the record for 2111 is fixed in the program, not read from the reader,
            // and the later markers carry fixed timestamps.
            vFa.Send("2111-true#");
            Assert.Equal("#2111:102 120 120 120 120 8 85 230 10:5:50:0##100%#", vFa.WaitFor("#100%#"));

            vFa.WaitFor("#d1000:20151011203212#", 25);
            Assert.EndsWith("#d1000:20151011203212##a1000:20150101164535##1234:1 11 111 2 22 0 0 0 0:5:1:61#",
                vFa.WaitFor("0 0 0 0:5:1:61#", 25));
            // Stim mode never connects to the reader.
            Assert.DoesNotContain("Connecté au lecteur", mService.Output);
        }
    }
}
