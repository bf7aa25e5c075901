/*
 * Common contract for the hardware-backed and simulated readers: connection lifecycle, idle mode,
 * user database changes, display text, queries and clock setting. A bool result reports success.
 * Query methods receive the object to fill by ref, while getError, getFamily and getDateTime
 * return their value directly.
 */
using System;
using DalnoVan.RdrAccess;

namespace HandkeyClient
{
    public interface IHandkeyInterface
    {
        bool connectHost();
        bool disconnectFromHost();
        void reinitAll();
        bool enterIdleMode();
        bool exitIdleMode();
        bool clearUserDatabase();
        bool readerConnected();
        bool deleteUser(string pId);
        bool putUserRecord(ELDENIA_USER_RECORD pUserRecord);
        bool putDisplayMessage(string pMessage);
        bool getUserRecord(string pId, ref ELDENIA_USER_RECORD pUserRecord);
        bool getReaderStatus(ref ELDENIA_STATUS pStatus);
        bool getDataLog(ref ELDENIA_DATALOG pDatalog);
        bool getPreviousDataLog(ref ELDENIA_DATALOG pDataLog);
        bool getReaderInfo(ref ELDENIA_READER_INFO pReaderInfo);
        ELDENIA_ERROR getError();
        bool getDataBank(UInt16 i, ref CEldeniaDataBank pBank);
        ELDENIA_FAMILY getFamily();
        ELDENIA_TIME_DATE getDateTime();
        bool putDateTime(DateTime pDateTime);
    }
}
