/*
 * Runs HandkeyTool as a separate process for each command and checks two things: the French
 * messages it prints, and what the reader holds afterward, read through StandIn.Ask. xUnit builds
 * a new instance for each test, so every test gets its own freshly started, empty reader process,
 * which Dispose stops. Tool appends that reader's connection arguments. The argument-mistake and
 * unreachable-reader tests call RunningProgram.Run directly so they can supply their own
 * connection arguments.
 */
using System;
using System.Text.RegularExpressions;
using Xunit;

namespace HandKey.Tests
{
    /// <summary>
    /// HandkeyTool's commands through its Main, against the stand-in reader.
    /// </summary>
    public class HandkeyToolTests : IDisposable
    {
        private readonly StandIn mReader = new StandIn();

        private string Tool(string pCommand)
        {
            return RunningProgram.Run("HandkeyTool", pCommand + " " + mReader.Reader);
        }

        [Fact]
        public void AddUserStoresTheRecordThatGetUserPrints()
        {
            // The id "001234" is stored zero-padded to ten digits as 0000001234, which is the key
            // GETUSER needs. -getUser 1234 then prints the id without leading zeros.
            Assert.Contains("Succés à l'ajout des données pour 0000001234", Tool("-addUser \"001234:1 2 3 4 5 6 7 8 9:3:50:0\""));
            Assert.Equal("OK 0000001234 1 2 3 4 5 6 7 8 9 3 50 0", mReader.Ask("GETUSER 0000001234"));

            Assert.Contains("#1234:1 2 3 4 5 6 7 8 9:3:50:0#", Tool("-getUser 1234"));

            // 4000000000 is above Int32.MaxValue (2147483647), so this checks that a ten-digit id
            // that large survives the add and the read back.
            Tool("-addUser \"4000000000:1 2 3 4 5 6 7 8 9:3:50:0\"");
            Assert.Contains("#4000000000:1 2 3 4 5 6 7 8 9:3:50:0#", Tool("-getUser 4000000000"));
        }

        [Fact]
        public void UpdateUserKeepsTheReaderValuesOfDashFields()
        {
            mReader.AddUser("1234", "1 2 3 4 5 6 7 8 9", 3, 50, 0);

            // A "-" field keeps the value the reader already has. Template and threshold stay the
            // same, authority becomes 5 and time zone becomes 61, as the two assertions below
            // confirm.
            string vOutput = Tool("-updateUser \"1234:-:5:-:61\"");

            Assert.Contains("Données initiales (id:template:authprity:threshold:tz) : #1234:1 2 3 4 5 6 7 8 9:3:50:0#", vOutput);
            Assert.Contains("Succés à la mise à jour des données pour #1234:1 2 3 4 5 6 7 8 9:5:50:61#", vOutput);
            Assert.Equal("OK 0000001234 1 2 3 4 5 6 7 8 9 5 50 61", mReader.Ask("GETUSER 0000001234"));
        }

        [Fact]
        public void DeleteUserRemovesTheUserAndSaysWhenItIsUnknown()
        {
            mReader.AddUser("1234", "1 2 3 4 5 6 7 8 9", 3, 50, 0);

            Assert.Contains("Utilisateur 1234 Supprimé", Tool("-deleteUser 1234"));
            Assert.StartsWith("ERR", mReader.Ask("GETUSER 0000001234"));

            // Deleting the same id a second time must report it unknown and mark the command as
            // failed.
            string vOutput = Tool("-deleteUser 1234");
            Assert.Contains("Utilisateur 1234 introuvable", vOutput);
            Assert.Contains("La commande a échouée", vOutput);
        }

        [Fact]
        public void UpdateDateTimeSetsTheReaderClockThatGetDateTimePrints()
        {
            // Sets the reader clock through the line protocol with the two-digit year 10, which is
            // read back as 2010. The expected text stops after the minute, so seconds are not
            // compared.
            Assert.Equal("OK", mReader.Ask("PUTTIME 10 1 2 3 4 5"));
            Assert.Contains("Succés au get du temps 2010/1/2 3:4:", Tool("-getDateTime"));

            Tool("-updateDateTime");

            DateTime vNow = DateTime.Now;
            // Only the date is compared, because hour and minute can change between
            // -updateDateTime and -getDateTime.
            Assert.Matches(new Regex($"Succés au get du temps {vNow.Year}/{vNow.Month}/{vNow.Day} "), Tool("-getDateTime"));
        }

        [Fact]
        public void ARejectedIdIsNotStored()
        {
            // Eleven digits is one more than the ten-digit id form. The INFO reply afterward must
            // match that of a reader with nothing added.
            Assert.Contains("Identifiant invalide", Tool("-addUser \"12345678901:1 2 3 4 5 6 7 8 9:3:50:0\""));
            Assert.Equal("OK 0 0", mReader.Ask("INFO"));
        }

        [Theory]
        [InlineData("-getUser", "Trop peu d'arguments")]
        [InlineData("-getUser 1234 -readerAddr 0 -hostIp 127.0.0.x -hostPort 1", "Paramétres de connexion invalides")]
        [InlineData("-getUser 1234 -readerAddr 0 -hostIp 127.0.0.1 -hostPort 0", "Paramétres de connexion invalides")]
        [InlineData("-getUsers 1234 -readerAddr 0 -hostIp 127.0.0.1 -hostPort 1", "Commande inconnue")]
        public void MistakesInTheArgumentsShowTheHelp(string pArgs, string pMessage)
        {
            // No reader is started here. Each case must print the help ("Syntaxe:") and never
            // reach "Initialisation winsock", so bad arguments are caught before any connection
            // attempt.
            string vOutput = RunningProgram.Run("HandkeyTool", pArgs);

            Assert.Contains(pMessage, vOutput);
            Assert.Contains("Syntaxe:", vOutput);
            Assert.DoesNotContain("Initialisation winsock", vOutput);
        }

        [Fact]
        public void NoReaderAtThatPortFailsAfterTheRetries()
        {
            // FreePort's listener is already stopped, so nothing accepts on that port. The tool
            // must report the connection failure six times before giving up.
            string vOutput = RunningProgram.Run("HandkeyTool", "-getUser 1234 -readerAddr 0 -hostIp 127.0.0.1 -hostPort " + StandIn.FreePort());

            Assert.Equal(6, RunningProgram.Count(vOutput, "Echec d'initialisation de la connexion"));
            Assert.Contains("ELDENIA_ERROR_WINSOCK NOT_REACHABLE", vOutput);
            Assert.Contains("La commande a échouée", vOutput);
        }

        [Fact]
        public void NoReaderAtThatAddressFailsAfterTheRetries()
        {
            // The TCP side is reachable, but the StandIn reader only answers address 0, not 7. The
            // run gets 60 seconds instead of the default 30.
            string vOutput = RunningProgram.Run("HandkeyTool", "-getUser 1234 -readerAddr 7 -hostIp 127.0.0.1 -hostPort " + mReader.Port, 60);

            Assert.Equal(6, RunningProgram.Count(vOutput, "Impossible de se connecter au lecteur"));
            Assert.Contains("La commande a échouée", vOutput);
        }

        public void Dispose()
        {
            mReader.Dispose();
        }
    }
}
