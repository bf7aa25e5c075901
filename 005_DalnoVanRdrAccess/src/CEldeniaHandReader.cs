/*
 * Turns each reader operation into one text command through Command, which yields the answer's
 * fields after "OK" or null on any failure, and parses those fields into the object the caller
 * passed. Commands that only change the reader report through Done, while queries return 0 without
 * touching their argument when the answer is null. ReadUser and ReadTime each fix one field
 * layout, shared by the single-user, bank and datalog answers.
 */
using System.Text;

namespace DalnoVan.RdrAccess
{
    /// <summary>
    /// The hand reader's commands. Each returns 1 when the reader did it and 0 otherwise. A user
    /// travels as 13 fields: id, the nine template bytes, authority, threshold and time zone; a
    /// datalog as format, operand, operator, the six clock fields (year from 2000) and taCode.
    /// </summary>
    public class CEldeniaHandReader : CEldeniaReader
    {
        public ELDENIA_FAMILY GetFamily()
        {
            return ELDENIA_FAMILY.FAMILY_5000;
        }

        public int CmdGetStatus(ELDENIA_STATUS pStatus)
        {
            string[] fields = Command("STATUS");
            if (fields == null)
            {
                return 0;
            }
            // Only the first field is read; a bare "OK" gives an empty array, so fields[0] throws
            // IndexOutOfRangeException.
            pStatus.dlog_rdy = int.Parse(fields[0]);
            return 1;
        }

        public int CmdGetUser(ELDENIA_ID pID, ELDENIA_USER_RECORD pUser)
        {
            string[] fields = Command("GETUSER " + pID.GetID());
            if (fields == null)
            {
                return 0;
            }
            // The answer begins with the id, so the user's 13 fields start at index 0.
            ReadUser(fields, 0, pUser);
            return 1;
        }

        public unsafe int CmdPutUserRecord(ELDENIA_USER_RECORD pUser)
        {
            // The template is a fixed buffer, hence unsafe; each of its bytes goes out as a
            // decimal field, giving for example "PUTUSER <id> 1 2 3 4 5 6 7 8 9 3 50 0".
            StringBuilder text = new StringBuilder("PUTUSER " + pUser.pID.GetID());
            for (int i = 0; i < ELDENIA_TEMPLATE.ELDENIA_LEN_TEMPLATE; i++)
            {
                text.Append(" " + pUser.pTemplateVector.str[i]);
            }
            // The authority level goes out as its integer value, which ReadUser casts back to the
            // enum.
            text.Append(string.Format(" {0} {1} {2}", (int)pUser.authorityLevel, pUser.rejectThreshold, pUser.timeZone));
            return Done(Command(text.ToString()));
        }

        public int CmdRemoveUser(ELDENIA_ID pID)
        {
            return Done(Command("REMOVEUSER " + pID.GetID()));
        }

        public int CmdClearUserDatabase()
        {
            return Done(Command("CLEARUSERS"));
        }

        public int CmdEnterIdleMode()
        {
            return Done(Command("IDLE 1"));
        }

        public int CmdExitIdleMode()
        {
            return Done(Command("IDLE 0"));
        }

        public unsafe int CmdPutDisplayMessage(ELDENIA_DISPLAY_MESSAGE pMessage)
        {
            int length = 0;
            // Length stops at the first zero byte or at ELDENIA_LEN_MESSAGE, so text filling the
            // whole buffer is cut at its end rather than read past it.
            while (length < ELDENIA_MESSAGE_TEXT.ELDENIA_LEN_MESSAGE && pMessage.pMsg.str[length] != 0)
            {
                length++;
            }
            return Done(Command("DISPLAY " + new string((sbyte*)pMessage.pMsg.str, 0, length)));
        }

        /// <summary>
        /// Takes the oldest waiting datalog; fails when none waits.
        /// </summary>
        public int CmdGetDatalog(ELDENIA_DATALOG pDatalog)
        {
            return ReadDatalog(Command("DATALOG"), pDatalog);
        }

        /// <summary>
        /// The datalog taken last, again.
        /// </summary>
        public int CmdGetPreviousDatalog(ELDENIA_DATALOG pDatalog)
        {
            return ReadDatalog(Command("PREVDATALOG"), pDatalog);
        }

        public int CmdGetReaderInfo(ELDENIA_READER_INFO pInfo)
        {
            string[] fields = Command("INFO");
            if (fields == null)
            {
                return 0;
            }
            // Model comes first and the user count second; a count above 65535 makes ushort.Parse
            // throw.
            pInfo.model = (ELDENIA_MODEL)int.Parse(fields[0]);
            pInfo.usersEnrolled = ushort.Parse(fields[1]);
            return 1;
        }

        /// <summary>
        /// The answer gives the number of users in the bank, then their records.
        /// </summary>
        public int CmdGetDataBank(ushort bank, CEldeniaDataBank pBank)
        {
            string[] fields = Command("DATABANK " + bank);
            if (fields == null)
            {
                return 0;
            }
            // The old users are dropped before parsing, and count comes from the answer, not from
            // the fields actually present.
            pBank.users.Clear();
            pBank.count = int.Parse(fields[0]);
            for (int i = 0; i < pBank.count; i++)
            {
                ELDENIA_USER_RECORD user = new ELDENIA_USER_RECORD();
                // User i starts at 1 + 13 * i: with a count of 3, the third user takes fields 27
                // to 39. A count larger than the records sent throws partway, leaving the earlier
                // users in the list.
                ReadUser(fields, 1 + 13 * i, user);
                pBank.users.Add(user);
            }
            return 1;
        }

        public int CmdGetTime(ELDENIA_TIME_DATE pTime)
        {
            string[] fields = Command("GETTIME");
            if (fields == null)
            {
                return 0;
            }
            // The year is counted from 2000, so a field of 15 means 2015.
            ReadTime(fields, 0, pTime);
            return 1;
        }

        public int CmdPutTime(ELDENIA_TIME_DATE pTime)
        {
            // For example 2015-03-04 05:06:07 goes out as "PUTTIME 15 3 4 5 6 7".
            return Done(Command(string.Format("PUTTIME {0} {1} {2} {3} {4} {5}",
                pTime.year, pTime.month, pTime.day, pTime.hour, pTime.minute, pTime.second)));
        }

        public int CmdGetSetup(ELDENIA_SETUP_DATA pSetup)
        {
            string[] fields = Command("GETSETUP");
            if (fields == null)
            {
                return 0;
            }
            pSetup.accountingMode = byte.Parse(fields[0]);
            return 1;
        }

        public int CmdPutSetup(ELDENIA_SETUP_DATA pSetup)
        {
            return Done(Command("PUTSETUP " + pSetup.accountingMode));
        }

        /// <summary>
        /// Null becomes 0 whatever the cause; the winsock error or GetDataError tells a broken link
        /// from a refused command.
        /// </summary>
        private static int Done(string[] fields)
        {
            return fields == null ? 0 : 1;
        }

        private static unsafe void ReadUser(string[] fields, int at, ELDENIA_USER_RECORD pUser)
        {
            // Layout: id at at, template at at+1 to at+9, authority at at+10, threshold at at+11
            // and time zone at at+12, matching the 13-field stride of CmdGetDataBank.
            pUser.pID.SetID(fields[at]);
            for (int i = 0; i < ELDENIA_TEMPLATE.ELDENIA_LEN_TEMPLATE; i++)
            {
                pUser.pTemplateVector.str[i] = byte.Parse(fields[at + 1 + i]);
            }
            pUser.authorityLevel = (ELDENIA_AUTHORITY_LEVEL)int.Parse(fields[at + 10]);
            pUser.rejectThreshold = ushort.Parse(fields[at + 11]);
            pUser.timeZone = byte.Parse(fields[at + 12]);
        }

        private static void ReadTime(string[] fields, int at, ELDENIA_TIME_DATE pTime)
        {
            // Each clock field must fit a byte, the year included as years since 2000.
            pTime.year = byte.Parse(fields[at]);
            pTime.month = byte.Parse(fields[at + 1]);
            pTime.day = byte.Parse(fields[at + 2]);
            pTime.hour = byte.Parse(fields[at + 3]);
            pTime.minute = byte.Parse(fields[at + 4]);
            pTime.second = byte.Parse(fields[at + 5]);
        }

        private static int ReadDatalog(string[] fields, ELDENIA_DATALOG pDatalog)
        {
            if (fields == null)
            {
                return 0;
            }
            // For the answer fields "2 0000001234 0000000000 15 03 04 05 06 07 0", format is 2,
            // operand and operator are the two ids, the timestamp takes indexes 3 to 8 and taCode
            // is index 9.
            pDatalog.format = (ELDENIA_DATALOG_FORMAT)int.Parse(fields[0]);
            pDatalog.pOperand.SetID(fields[1]);
            pDatalog.pOperator.SetID(fields[2]);
            ReadTime(fields, 3, pDatalog.pTimestamp);
            pDatalog.taCode = fields[9];
            return 1;
        }
    }
}
