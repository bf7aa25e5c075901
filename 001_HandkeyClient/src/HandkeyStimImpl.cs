/*
 * Imitates the reader interface without any device. The connection is a bool flag that connectHost
 * sets and reinitAll clears. Users are kept in a dictionary keyed by ID string, seeded with five
 * records when the object is constructed and changed by putUserRecord and deleteUser. Most
 * commands only log and return true, leaving their ref arguments as passed. The two datalog
 * methods pick a format from mCounterReaderStatusCall modulo 40 and write the ID of a randomly
 * chosen stored user into the operand.
 */
using System;
using System.Net.Sockets;
using System.Collections.Generic;

using DalnoVan.RdrAccess;

namespace HandkeyClient
{
    public class HandKeyStimImpl : IHandkeyInterface
    {
        private ILogger mLogger;
        private HandkeyClientParams mParams;
        private bool mConnected;
        /// <summary>
        /// Read only modulo 40 by the datalog methods; connectHost sets it to zero.
        /// </summary>
        private int mCounterReaderStatusCall;
        /// <summary>
        /// Keys are the strings returned by pID.GetID(), compared with the dictionary's default
        /// case-sensitive ordinal comparer.
        /// </summary>
        private Dictionary<String, ELDENIA_USER_RECORD> mUsers = new Dictionary<string, ELDENIA_USER_RECORD>();
        /// <summary>
        /// One generator per instance, used only by applyRandomId.
        /// </summary>
        Random mRandom = new System.Random();

        public HandKeyStimImpl(ILogger pLogger, HandkeyClientParams pParams)
        {
            mLogger = pLogger;
            mParams = pParams;
            // Because seeding happens in the constructor, every new instance starts with the same
            // five users.
            initUserRecords();
        }

        public bool connectHost()
        {
            // After this reset the next datalog uses FORMAT_01_HID, since 0 modulo 40 is 0.
            mCounterReaderStatusCall = 0;
            mLogger.log(String.Format("Stim:connectHost\n"));
            mConnected = true;
            return mConnected;
        }

        public bool readerConnected()
        {
            mLogger.log(String.Format("Stim:readerConnected\n"));
            return mConnected;
        }

        public void reinitAll()
        {
            mLogger.log(String.Format("Stim:reinitAll\n"));
            mConnected = false;
        }

        public bool disconnectFromHost()
        {
            reinitAll();
            return true;
        }

        public bool enterIdleMode()
        {
            mLogger.log(String.Format("Stim:enterIdleMode\n"));
            return true;
        }

        public bool exitIdleMode()
        {
            mLogger.log(String.Format("Stim:exitIdleMode\n"));
            return true;
        }

        public bool clearUserDatabase()
        {
            mLogger.log(String.Format("Stim:clearUserDatabase\n"));
            return true;
        }

        public bool deleteUser(string pId)
        {
            mLogger.log(String.Format("Stim:deleteUser {0}\n", pId));
            if (mUsers.ContainsKey(pId))
            {
                mUsers.Remove(pId);
            }
            // Returns true even when the ID was unknown and nothing was removed.
            return true;
        }

        public bool putUserRecord(ELDENIA_USER_RECORD pUserRecord)
        {
            mLogger.log(String.Format("Stim:putUserRecord {0}\n", pUserRecord.pID.GetID()));
            // Acts as insert-or-replace: an existing ID gets the new record and a new ID is added,
            // so the result is always true.
            if (mUsers.ContainsKey(pUserRecord.pID.GetID()))
            {
                mUsers[pUserRecord.pID.GetID()] = pUserRecord;
            }
            else
            {
                mUsers.Add(pUserRecord.pID.GetID(), pUserRecord);
            }

            return true;
        }

        public bool putDisplayMessage(String pMessage)
        {
            mLogger.log(String.Format("Stim:putDisplayMessage {0}\n", pMessage));
            return true;
        }

        public bool getUserRecord(string pId, ref ELDENIA_USER_RECORD pUserRecord)
        {
            mLogger.log(String.Format("Stim:getUserRecord {0}\n", pId));
            // The null check comes first because Dictionary.ContainsKey throws on a null key.
            if (pId != null && mUsers.ContainsKey(pId))
            {
                pUserRecord = mUsers[pId];
            }
            else
            {
                // Unknown or null IDs still succeed: the caller's record gets the requested ID and
                // timeZone 8, and its other fields stay as passed.
                pUserRecord.pID.SetID(pId);
                pUserRecord.timeZone = 8; // Fuseau .ICO
            }

            return true;
        }

        public bool getReaderStatus(ref ELDENIA_STATUS pStatus)
        {
            mLogger.log(String.Format("Stim:getReaderStatus\n"));
            // pStatus is left as passed; getReaderInfo and getDataBank behave the same way.
            return true;
        }

        public bool getDataLog(ref ELDENIA_DATALOG pDatalog)
        {
            // The format comes from the counter modulo 40: 0 gives FORMAT_01_HID, 10 gives
            // FORMAT_SA_ABA, 20 gives FORMAT_216_SAGEM, 30 gives FORMAT_HID_SAGEM and anything
            // else gives FORMAT_NONE. Example: a counter of 50 leaves 10 and selects
            // FORMAT_SA_ABA, while 5 selects FORMAT_NONE.
            if (mCounterReaderStatusCall % 40 == 0)
            {
                pDatalog.format = ELDENIA_DATALOG_FORMAT.FORMAT_01_HID;
            }
            else if (mCounterReaderStatusCall % 40 == 10)
            {
                pDatalog.format = ELDENIA_DATALOG_FORMAT.FORMAT_SA_ABA;
            }
            else if (mCounterReaderStatusCall % 40 == 20)
            {
                pDatalog.format = ELDENIA_DATALOG_FORMAT.FORMAT_216_SAGEM;
            }
            else if (mCounterReaderStatusCall % 40 == 30)
            {
                pDatalog.format = ELDENIA_DATALOG_FORMAT.FORMAT_HID_SAGEM;
            }
            else
            {
                pDatalog.format = ELDENIA_DATALOG_FORMAT.FORMAT_NONE;
            }

            applyRandomId(ref pDatalog);
            mLogger.log(String.Format("Stim:getDataLog\n"));
            return true;
        }

        public bool getPreviousDataLog(ref ELDENIA_DATALOG pDatalog)
        {
            // Same mapping and random operand as getDataLog, so both methods give the same format
            // for the same counter.
            if (mCounterReaderStatusCall % 40 == 0)
            {
                pDatalog.format = ELDENIA_DATALOG_FORMAT.FORMAT_01_HID;
            }
            else if (mCounterReaderStatusCall % 40 == 10)
            {
                pDatalog.format = ELDENIA_DATALOG_FORMAT.FORMAT_SA_ABA;
            }
            else if (mCounterReaderStatusCall % 40 == 20)
            {
                pDatalog.format = ELDENIA_DATALOG_FORMAT.FORMAT_216_SAGEM;
            }
            else if (mCounterReaderStatusCall % 40 == 30)
            {
                pDatalog.format = ELDENIA_DATALOG_FORMAT.FORMAT_HID_SAGEM;
            }
            else
            {
                pDatalog.format = ELDENIA_DATALOG_FORMAT.FORMAT_NONE;
            }

            applyRandomId(ref pDatalog);
            mLogger.log(String.Format("Stim:getPreviousDataLog\n"));
            return true;
        }

        public bool getReaderInfo(ref ELDENIA_READER_INFO pReaderInfo)
        {
            mLogger.log(String.Format("Stim:getReaderInfo\n"));
            return true;
        }

        public ELDENIA_ERROR getError()
        {
            ELDENIA_ERROR _ret = ELDENIA_ERROR.ERR_SUCCESS;
            // Always reports success, whatever happened before.
            return _ret;
        }

        public bool getDataBank(ushort i, ref CEldeniaDataBank pBank)
        {
            mLogger.log(String.Format("Stim:getDataBank {0}\n", i));
            return true;
        }

        public ELDENIA_FAMILY getFamily()
        {
            ELDENIA_FAMILY _ret = ELDENIA_FAMILY.FAMILY_5000;
            return _ret;
        }

        public ELDENIA_TIME_DATE getDateTime()
        {
            // Returns a default-constructed time value; putDateTime below accepts any value and
            // changes nothing.
            return new ELDENIA_TIME_DATE();
        }

        public bool putDateTime(DateTime pDateTime)
        {
            return true;
        }

        protected void applyRandomId(ref ELDENIA_DATALOG pDatalog)
        {
            // The keys are copied into a list so that one can be picked by index.
            List<String> _uIds = new List<string>();
            foreach (String _uId in mUsers.Keys)
            {
                _uIds.Add(_uId);
            }

            if (_uIds.Count > 0)
            {
                // Next excludes its upper bound, so with the five seeded users the index runs from
                // 0 to 4; with no users the operand is left unchanged.
                int _i = mRandom.Next(0, _uIds.Count);
                pDatalog.pOperand.SetID(_uIds[_i]);
            }
        }

        protected void initUserRecords()
        {
            // Clearing first lets this run again without Add throwing on IDs that are already
            // present.
            mUsers.Clear();

            // All seeded users share one template string, and their IDs must be unique because
            // addUserRecord uses Dictionary.Add.
            addUserRecord("2111", "102 120 120 120 120 8 85 230 10", 50, 0, ELDENIA_AUTHORITY_LEVEL.AUTHORITY_LEVEL_HIGH);
            addUserRecord("1954", "102 120 120 120 120 8 85 230 10", 50, 0, ELDENIA_AUTHORITY_LEVEL.AUTHORITY_LEVEL_HIGH);

            addUserRecord("8451", "102 120 120 120 120 8 85 230 10", 50, 0, ELDENIA_AUTHORITY_LEVEL.AUTHORITY_LEVEL_EVERYONE);
            addUserRecord("5420", "102 120 120 120 120 8 85 230 10", 50, 0, ELDENIA_AUTHORITY_LEVEL.AUTHORITY_LEVEL_EVERYONE);

            addUserRecord("4250", "102 120 120 120 120 8 85 230 10", 50, 61, ELDENIA_AUTHORITY_LEVEL.AUTHORITY_LEVEL_EVERYONE);
        }

        protected void addUserRecord(string pId, string pTemplate, int pThreshold, int pTZ,
            ELDENIA_AUTHORITY_LEVEL pLevel)
        {
            ELDENIA_USER_RECORD _u = new ELDENIA_USER_RECORD();
            _u.pID.SetID(pId);
            
            // template
            byte[] _templateVector = new byte[9];
            // Splits on single spaces: missing tokens become 0 and tokens past the ninth are
            // ignored. Example: "1 2 3" gives 1,2,3,0,0,0,0,0,0. byte.Parse throws on the empty
            // token a double space produces, on non-numbers and on values over 255.
            string[] _templateStr = pTemplate.Split(' ');
            _templateVector[0] = _templateStr.Length >= 1 ? byte.Parse(_templateStr[0]) : (byte)0;
            _templateVector[1] = _templateStr.Length >= 2 ? byte.Parse(_templateStr[1]) : (byte)0;
            _templateVector[2] = _templateStr.Length >= 3 ? byte.Parse(_templateStr[2]) : (byte)0;
            _templateVector[3] = _templateStr.Length >= 4 ? byte.Parse(_templateStr[3]) : (byte)0;
            _templateVector[4] = _templateStr.Length >= 5 ? byte.Parse(_templateStr[4]) : (byte)0;
            _templateVector[5] = _templateStr.Length >= 6 ? byte.Parse(_templateStr[5]) : (byte)0;
            _templateVector[6] = _templateStr.Length >= 7 ? byte.Parse(_templateStr[6]) : (byte)0;
            _templateVector[7] = _templateStr.Length >= 8 ? byte.Parse(_templateStr[7]) : (byte)0;
            _templateVector[8] = _templateStr.Length >= 9 ? byte.Parse(_templateStr[8]) : (byte)0;
            _u.pTemplateVector.Set(_templateVector);

            // These casts narrow the ints; in the default unchecked context an out-of-range value
            // keeps only its low bits.
            _u.rejectThreshold = (UInt16)pThreshold;
            _u.timeZone = (byte)pTZ;
            _u.authorityLevel = pLevel;

            // Add throws ArgumentException if the ID is already stored.
            mUsers.Add(pId, _u);
        }
    }
}
