/*
 * Tests HandkeyImpl and the reader record types from DalnoVan.RdrAccess. For each HandkeyImplTests
 * test, a new StandIn reader is started and a HandkeyImpl with a ConsoleLogger is connected to its
 * port. Results are cross-checked with raw protocol replies from StandIn.Ask or hands presented
 * with StandIn.Hand. ReaderDataTests needs no reader; it checks BCD id packing, id rejection, time
 * zone table lookup, and FileLogger's switch to a new file when its creation date moves back a
 * day.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading;
using DalnoVan.RdrAccess;
using HandkeyClient;
using Xunit;

namespace HandKey.Tests
{
    /// <summary>
    /// HandkeyImpl's calls, each through the reader library to the stand-in.
    /// </summary>
    public class HandkeyImplTests : IDisposable
    {
        private readonly StandIn mReader = new StandIn();
        private readonly HandkeyImpl mHandKey;

        public HandkeyImplTests()
        {
            // Only hostPort is set on the parameters. Asserting connectHost here means every test
            // starts already connected.
            mHandKey = new HandkeyImpl(new ConsoleLogger(), new HandkeyClientParams { hostPort = (ushort)mReader.Port });
            Assert.True(mHandKey.connectHost());
        }

        /// <summary>
        /// Only three template bytes are set. The reader reports the template as nine numbers with
        /// the rest zero, as the GETUSER reply in the first test shows.
        /// </summary>
        private bool Put(string pId, byte pTimeZone)
        {
            ELDENIA_USER_RECORD vUser = new ELDENIA_USER_RECORD();
            vUser.pID.SetID(pId);
            vUser.pTemplateVector.Set(new byte[] { 1, 2, 3 });
            vUser.authorityLevel = ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_ADMIN;
            vUser.rejectThreshold = 60;
            vUser.timeZone = pTimeZone;
            return mHandKey.putUserRecord(vUser);
        }

        [Fact]
        public unsafe void UsersArePutReadAndRemoved()
        {
            Assert.True(Put("42", 61));
            // ADMIN authority shows as 5 in the reader's reply, followed by threshold 60 and time
            // zone 61.
            Assert.Equal("OK 0000000042 1 2 3 0 0 0 0 0 0 5 60 61", mReader.Ask("GETUSER 0000000042"));

            ELDENIA_USER_RECORD vUser = new ELDENIA_USER_RECORD();
            Assert.True(mHandKey.getUserRecord("42", ref vUser));
            Assert.Equal("0000000042", vUser.pID.GetID());
            // str is a fixed-size buffer, so reading its first nine bytes through a Span needs the
            // unsafe context.
            Assert.Equal(new byte[] { 1, 2, 3, 0, 0, 0, 0, 0, 0 }, new Span<byte>(vUser.pTemplateVector.str, 9).ToArray());
            Assert.Equal((ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_ADMIN, 60, 61), (vUser.authorityLevel, (int)vUser.rejectThreshold, (int)vUser.timeZone));

            Assert.True(mHandKey.deleteUser("42"));
            // After deletion, both a read and a second delete return false.
            Assert.False(mHandKey.getUserRecord("42", ref vUser));
            Assert.False(mHandKey.deleteUser("42"));

            Assert.True(Put("43", 0));
            Assert.True(mHandKey.clearUserDatabase());
            Assert.Equal("OK 0 0", mReader.Ask("INFO"));
        }

        [Fact]
        public void TheDataBankLoopWalksEachUserOnce()
        {
            // Users are added in the order 3, 1, 2, yet the walk below must return them as 1, 2,
            // 3.
            Put("3", 0);
            Put("1", 0);
            Put("2", 0);
            ELDENIA_READER_INFO vInfo = new ELDENIA_READER_INFO();
            Assert.True(mHandKey.getReaderInfo(ref vInfo));
            Assert.Equal(3, vInfo.usersEnrolled);

            CEldeniaDataBank vBank = new CEldeniaDataBank();
            Assert.True(mHandKey.getDataBank(0, ref vBank));
            // The iterator is reset with the reader family before walking. Each HasNextUser call
            // moves to the next user, which GetCurrentBasicUser then returns, so each user is seen
            // exactly once.
            vBank.ResetUserIterator(mHandKey.getFamily());
            List<string> vIds = new List<string>();
            while (vBank.HasNextUser())
            {
                vIds.Add(vBank.GetCurrentBasicUser().pID.GetID(true));
            }

            Assert.Equal(new[] { "1", "2", "3" }, vIds);
            // All three users count as basic users and none as extended.
            Assert.Equal((3, 3, 0), (vBank.count, vBank.CurrentBasicUserCount(), vBank.CurrentExtendedUserCount()));
            // Bank index 1 holds no users in this setup.
            Assert.True(mHandKey.getDataBank(1, ref vBank));
            Assert.Equal(0, vBank.count);
        }

        [Fact]
        public void DatalogsComeOldestFirstAndThePreviousOneComesAgain()
        {
            // User 1 gets time zone 0 and user 2 gets 61, while id 3 is never enrolled. The three
            // hands give VERIFIED, ACCESS_DENIED and DENIED logs, asserted below.
            Put("1", 0);
            Put("2", 61);
            mReader.Hand("1");
            mReader.Hand("2");
            mReader.Hand("3");
            ELDENIA_STATUS vStatus = new ELDENIA_STATUS();
            ELDENIA_DATALOG vLog = new ELDENIA_DATALOG();

            Assert.True(mHandKey.getReaderStatus(ref vStatus));
            // dlog_rdy is 1 while logs remain unread.
            Assert.Equal(1, vStatus.dlog_rdy);
            Assert.True(mHandKey.getDataLog(ref vLog));
            Assert.Equal((ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_VERIFIED, "1"), (vLog.format, vLog.pOperand.GetID(true)));
            Assert.True(mHandKey.getDataLog(ref vLog));
            // This call returns the log just read, the one for id 2, again. The following
            // getDataLog then moves on to id 3.
            Assert.True(mHandKey.getPreviousDataLog(ref vLog));
            Assert.Equal((ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_ACCESS_DENIED, "2"), (vLog.format, vLog.pOperand.GetID(true)));
            Assert.True(mHandKey.getDataLog(ref vLog));
            Assert.Equal((ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_DENIED, "3"), (vLog.format, vLog.pOperand.GetID(true)));

            Assert.True(mHandKey.getReaderStatus(ref vStatus));
            Assert.Equal(0, vStatus.dlog_rdy);
            // Once every log is read, dlog_rdy drops to 0 and getDataLog returns false.
            Assert.False(mHandKey.getDataLog(ref vLog));
        }

        [Fact]
        public void ClockIdleModeAndDisplayReachTheReader()
        {
            // The year is read back as 21, the two-digit form.
            Assert.True(mHandKey.putDateTime(new DateTime(2021, 2, 3, 4, 5, 6)));
            ELDENIA_TIME_DATE vTime = mHandKey.getDateTime();
            Assert.Equal((21, 2, 3, 4, 5), (vTime.year, vTime.month, vTime.day, vTime.hour, vTime.minute));

            Assert.True(mHandKey.enterIdleMode());
            // The message is 41 characters long. The console line checked below shows only the
            // first 32, ending at "Sauvegarde".
            Assert.True(mHandKey.putDisplayMessage("Veuillez patienter -- Sauvegarde en cours"));
            Assert.True(mHandKey.exitIdleMode());
            // The three console lines must appear in this order, joined by newlines.
            mReader.Program.WaitFor("idle mode\ndisplay: Veuillez patienter -- Sauvegarde\nin service");
            Assert.Equal(ELDENIA_FAMILY.FAMILY_5000, mHandKey.getFamily());
            Assert.Equal(ELDENIA_ERROR.ERR_SUCCESS, mHandKey.getError());
        }

        [Fact]
        public void CommandsToAReaderThatIsGoneFailWithoutThrowing()
        {
            // Stops the reader in the middle of the test. The later Dispose is harmless because
            // RunningProgram only kills a process that is still running.
            mReader.Dispose();
            ELDENIA_STATUS vStatus = new ELDENIA_STATUS();

            Assert.False(mHandKey.getReaderStatus(ref vStatus));
            Assert.Equal(ELDENIA_ERROR.ELDENIA_ERROR_WINSOCK, mHandKey.getError());
            Assert.False(mHandKey.readerConnected());
            Assert.False(mHandKey.disconnectFromHost());

            // A reader object that was never connected returns 0 from a command and sets the
            // WINSOCK error, rather than throwing.
            CEldeniaHandReader vAlone = new CEldeniaHandReader();
            Assert.Equal(0, vAlone.CmdGetSetup(new ELDENIA_SETUP_DATA()));
            Assert.Equal(ELDENIA_ERROR.ELDENIA_ERROR_WINSOCK, vAlone.GetError());
        }

        public void Dispose()
        {
            mReader.Dispose();
        }
    }

    public class ReaderDataTests
    {
        [Fact]
        public unsafe void IdsArePackedTwoDigitsAByteAfterLeadingZeros()
        {
            ELDENIA_ID vId = new ELDENIA_ID();
            Assert.Equal("0000000000", vId.GetID());
            Assert.False(vId.IsValid());

            vId.SetID("1234");

            // "1234" is left-padded to ten digits and packed two digits per byte, giving 00 00 00
            // 12 34.
            Assert.Equal(new byte[] { 0, 0, 0, 0x12, 0x34 }, new Span<byte>(vId.pBCD, 5).ToArray());
            Assert.Equal(("0000001234", "1234"), (vId.GetID(), vId.GetID(true)));
            // Clone makes an independent copy, so the later SetID leaves vCopy unchanged.
            ELDENIA_ID vCopy = vId.Clone();
            vId.SetID("9999999999");
            Assert.Equal("0000001234", vCopy.GetID());
        }

        [Theory]
        [InlineData("12345678901")]
        [InlineData("12x4")]
        [InlineData("")]
        public void ARejectedIdThrowsAndLeavesTheIdInvalid(string pId)
        {
            ELDENIA_ID vId = new ELDENIA_ID();
            vId.SetID("1");

            // A rejected SetID does not restore the earlier valid id "1". The id is left invalid.
            Assert.Throws<ArgumentException>(() => vId.SetID(pId));
            Assert.False(vId.IsValid());
        }

        [Fact]
        public void TimeZonesAreReadBackByTheNumberTheyWereSetUnder()
        {
            ELDENIA_TIME_ZONE_TABLE vTable = new ELDENIA_TIME_ZONE_TABLE();
            // Zone numbers 1 and 60 are each read back with GetTimezoneElement by the same number.
            // The interval index matches the second argument.
            vTable.SetTimeZoneInterval(1, 1, 8, 18, 62);
            vTable.SetTimeZoneInterval(60, 2, 9, 17, 62);

            Assert.Equal(8, vTable.GetTimezoneElement(1).GetInterval(1).start);
            Assert.Equal(9, vTable.GetTimezoneElement(60).GetInterval(2).start);
        }

        [Fact]
        public void FileLoggerOpensANewFileWhenTheDayChanges()
        {
            string vFolder = Directory.CreateTempSubdirectory().FullName;
            // FileLogger places its files under XDG_CONFIG_HOME, so both files land in the
            // temporary folder.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", vFolder);
            FileLogger vLogger = new FileLogger();
            vLogger.log("first day");
            // Moves the private creation date back one day through reflection, so the next log
            // call sees a change of day without waiting.
            typeof(FileLogger).GetField("mDateCreation", BindingFlags.NonPublic | BindingFlags.Instance)
                .SetValue(vLogger, DateTime.Now.AddDays(-1));
            Thread.Sleep(1100);

            vLogger.log("next day");
            vLogger.close();

            string[] vFiles = Directory.GetFiles(vFolder);
            // Sorting by path makes the first file the one checked for "first day".
            Array.Sort(vFiles);
            Assert.Equal(2, vFiles.Length);
            Assert.EndsWith("first day\n", File.ReadAllText(vFiles[0]));
            Assert.EndsWith("next day\n", File.ReadAllText(vFiles[1]));
        }
    }
}
