/*
 * Controls a physical hand reader through the reader library's socket, network and reader objects.
 * connectHost builds the three objects and connects the socket to hostIp:hostPort. It then
 * attaches the reader at readerAddress to the network, binds the network to the socket and reads
 * the status as the first command. Any failure leads to reinitAll, which disposes and nulls all
 * three objects. The command methods test myRdr for null and then return false or a default value,
 * so calls made without a connection never reach the library.
 */
using System;
using System.Threading;
using DalnoVan.RdrAccess;

namespace HandkeyClient
{
    /// <summary>
    /// Drives a real reader through EldeniaDotNetDLL; every library call reports success by returning
    /// ELDENIA_TRUE.
    /// </summary>
    public class HandkeyImpl : TCPUtils, IHandkeyInterface
    {
        /// <summary>
        /// Wherever a result is checked, any other value, zero included, counts as failure.
        /// </summary>
        private const int ELDENIA_TRUE = 1;

        /// <summary>
        /// These three are null before connectHost and after reinitAll; myRdr is the only one the
        /// command methods test.
        /// </summary>
        private DalnoVan.RdrAccess.CEldeniaComWinsock myIP = null;
        private DalnoVan.RdrAccess.CEldeniaNetwork myNetwork = null;
        private DalnoVan.RdrAccess.CEldeniaHandReader myRdr = null;

        private ILogger mLogger;
        private HandkeyClientParams mParams;
        public HandkeyImpl(ILogger pLogger, HandkeyClientParams pParams)
        {
            mLogger = pLogger;
            mParams = pParams;
        }

        public bool connectHost() // Connexion au Reader 
        {
            // Filled by CmdGetStatus below; its flags are only logged, and the connection result
            // does not depend on them.
            ELDENIA_STATUS _status = new ELDENIA_STATUS();
            int _ret = 0;

            myIP = new CEldeniaComWinsock();
            myNetwork = new CEldeniaNetwork();
            myRdr = new CEldeniaHandReader();

            mLogger.log(String.Format("Initialisation winsock"));

            myIP.LibSetConnectTimeout(2500);
            myIP.SetHost(mParams.hostIp);
            myIP.SetPortA(mParams.hostPort);

            System.Threading.Thread.Sleep(250);

            // Connect to the reader at the specified address
            _ret = myIP.Connect();
            // Order matters here: the address is set on the reader before it is attached, and the
            // network gets the socket only after attaching, so the status request below runs over
            // the fully assembled chain.
            if (_ret == ELDENIA_TRUE)
            {
                mLogger.log(String.Format("Tentative de connexion au lecteur: {0}:{1}", mParams.hostIp, mParams.hostPort));
                myRdr.SetAddress(mParams.readerAddress);
                myNetwork.Attach(myRdr);

                // Tell the network to use this IP reference.
                myNetwork.SetCom(myIP);

                // The status request doubles as a link check: if Connect succeeded but this call
                // does not return ELDENIA_TRUE, everything is torn down and the method returns
                // false.
                _ret = myRdr.CmdGetStatus(_status);
                if (_ret == ELDENIA_TRUE)
                {
                    mLogger.log(String.Format("Connecté au lecteur: status obtenu  {0}", _status.ToString()));
                    // Each flag counts as set when it is greater than zero; a set flag is logged
                    // and does not make the connection fail.
                    if (_status.tmpr_st > 0)
                    {
                        mLogger.log(String.Format("{0}: has been tampered with.", myRdr.GetName()));
                    }
                    if (_status.dlog_rdy > 0)
                    {
                        mLogger.log(String.Format("{0}: Data logs in the reader need to be downloaded.", myRdr.GetName()));
                    }
                    if (_status.lock_st > 0)
                    {
                        mLogger.log(String.Format("{0}: The door is unlocked.", myRdr.GetName()));
                    }
                }
                else
                {
                    mLogger.log(String.Format("Impossible de se connecter au lecteur : {0}:{1}", mParams.hostIp, mParams.hostPort));
                    reinitAll();
                }
            }
            else
            {
                // Builds a diagnostic from the socket error plus a readable name for the
                // connection state; a state not listed in the switch adds nothing.
                String _errorString = myIP.GetError().ToString();
                DalnoVan.RdrAccess.ConnectionState _connectionState = myIP.GetConnectionState();
                switch (_connectionState)
                {
                    case DalnoVan.RdrAccess.ConnectionState.CONNECTION_NOT_ATTEMPTED:
                        _errorString += " NOT_ATTEMPTED";
                        break;
                    case DalnoVan.RdrAccess.ConnectionState.CONNECTION_NOT_REACHABLE:
                        _errorString += " NOT_REACHABLE";
                        break;
                    case DalnoVan.RdrAccess.ConnectionState.CONNECTION_SUCCESSFULLY_PINGED:
                        _errorString += " SUCCESSFULLY_PINGED";
                        break;
                    case DalnoVan.RdrAccess.ConnectionState.CONNECTION_CONNECTED:
                        _errorString += " CONNECTED";
                        break;
                }

                mLogger.log(String.Format("Echec d'initialisation de la connexion à {0}:{1} {2}", mParams.hostIp, mParams.hostPort, _errorString));
                // After this reinitAll all three objects are null, so the command methods return
                // false until connectHost succeeds again.
                reinitAll();
            }

            // _ret holds the last library result: Connect's when the socket failed, otherwise
            // CmdGetStatus's. Example: Connect returns 1 and CmdGetStatus returns 0, so the method
            // returns false.
            return _ret == ELDENIA_TRUE;
        }

        /// <summary>
        /// Needs the objects from a successful connectHost, because myIP and myNetwork are used
        /// without a null check. The result reflects only Disconnect; detaching and reinitAll run
        /// whatever Disconnect returned.
        /// </summary>
        public bool disconnectFromHost()        // Déconnexion du Reader
        {
            bool _ret = false;
            mLogger.log("HandkeyImpl::disconnectFromHost");

            _ret = myIP.Disconnect() == ELDENIA_TRUE;
            myNetwork.Detach(myRdr);

            reinitAll();
            return _ret;
        }

        public void reinitAll()
        {
            mLogger.log("HandkeyImpl::reinitAll");
            // Release order: the network is unbound from the socket and disposed first, then the
            // reader, then the socket. Each step is skipped when its field is already null, so a
            // second call only logs.
            if (myNetwork != null)
            {
                myNetwork.SetCom(null);
                myNetwork.Dispose();
                myNetwork = null;
            }

            if (myRdr != null)
            {
                myRdr.Dispose();
                myRdr = null;
            }

            if (myIP != null)
            {
                myIP.Dispose();
                myIP = null;
            }
        }

        public bool readerConnected()
        {
            mLogger.log("HandkeyImpl::readerconnected");
            if (myRdr == null)
            {
                return false;
            }
            
            // With no reader object the answer is false and the library is not asked; otherwise
            // the library's own connection check decides.
            return (myRdr.IsConnected() == ELDENIA_TRUE);
        }

        public bool enterIdleMode()
        {
            mLogger.log("HandkeyImpl::enterIdleMode");
            // The null test short-circuits, so with no reader the library is not called and the
            // result is false; the next two methods work the same way.
            return myRdr != null && myRdr.CmdEnterIdleMode() == ELDENIA_TRUE;
        }

        public bool exitIdleMode()
        {
            mLogger.log("HandkeyImpl::exitIdleMode");
            return myRdr != null && myRdr.CmdExitIdleMode() == ELDENIA_TRUE;
        }

        public bool clearUserDatabase()  // Supprime tous les utilisateurs
        {
            mLogger.log("HandkeyImpl::clearUserDatabase");
            return myRdr != null && myRdr.CmdClearUserDatabase() == ELDENIA_TRUE;
        }

        /// <summary>
        /// Returns false without logging when no reader exists; when the library call fails, it
        /// logs the reader's data error before returning false.
        /// </summary>
        public bool deleteUser(string pId) // Supprime l'utilisateur pId
        {
            bool _ret = false;

            // Check that the reader exists
            if (myRdr != null)
            {
                ELDENIA_ID _id = new ELDENIA_ID();
                _id.SetID(pId);
                _ret = myRdr.CmdRemoveUser(_id) == ELDENIA_TRUE;

                if (!_ret)
                {
                    mLogger.log(String.Format("Erreur: CmdRemoveUser erreur pour utilisateur {0}: {1}\n", pId, myRdr.GetDataError().ToString()));
                }
                else
                {
                    return true;
                }
            }

            return _ret;
        }

        public bool putUserRecord(ELDENIA_USER_RECORD pUserRecord)
        {
            mLogger.log("HandkeyImpl::putUserRecord");
            if (myRdr != null)
            {
                int _ret = myRdr.CmdPutUserRecord(pUserRecord);
                if (_ret != ELDENIA_TRUE)
                {
                    // The user ID in the message is read from the record's own pID.
                    mLogger.log(String.Format("Erreur: CmdPut erreur pour utilisateur {0}: {1}\n", pUserRecord.pID.GetID(), myRdr.GetDataError().ToString()));
                }
                else
                {
                    return true;
                }
            }

            return false;
        }

        public bool putDisplayMessage(string pMessage)
        {
            bool _ret = false;

            // Check that the reader exists
            if (myRdr != null)
            {
                ELDENIA_DISPLAY_MESSAGE _m = new ELDENIA_DISPLAY_MESSAGE();
                // userSpecific is set to 0 before sending; unlike most methods here, this one
                // writes no log line.
                _m.userSpecific = 0;
                _m.pMsg.Set(pMessage);
                _ret = myRdr.CmdPutDisplayMessage(_m) == ELDENIA_TRUE;
            }

            return _ret;
        }

        public bool getUserRecord(string pId, ref ELDENIA_USER_RECORD pUserRecord) // Récupère l'utilisateur pId
        {
            bool _ret = false;

            mLogger.log(String.Format("HandkeyImpl::getUserRecord {0}", pId));

            // Check that the reader exists
            if (myRdr != null)
            {
                ELDENIA_ID _id = new ELDENIA_ID();
                _id.SetID(pId);
                // The library writes into pUserRecord; the result is true only when a reader
                // exists and CmdGetUser returns ELDENIA_TRUE.
                _ret = myRdr.CmdGetUser(_id, pUserRecord) == ELDENIA_TRUE;
            }

            return _ret;
        }

        /// <summary>
        /// Like the queries after it, this leaves the ref argument as passed and returns false when
        /// no reader exists; otherwise the library fills it.
        /// </summary>
        public bool getReaderStatus(ref ELDENIA_STATUS pStatus)
        {
            mLogger.log("HandkeyImpl::getReaderStatus");
            bool _ret = false;

            // Check that the reader exists
            if (myRdr != null)
            {
                _ret = myRdr.CmdGetStatus(pStatus) == ELDENIA_TRUE;
            }

            return _ret;
        }

        public bool getDataLog(ref ELDENIA_DATALOG pDatalog)
        {
            mLogger.log("HandkeyImpl::getDataLog");
            bool _ret = false;

            // Check that the reader exists
            if (myRdr != null)
            {
                _ret = myRdr.CmdGetDatalog(pDatalog) == ELDENIA_TRUE;
            }

            return _ret;
        }

        public bool getPreviousDataLog(ref ELDENIA_DATALOG pDataLog)
        {
            mLogger.log("HandkeyImpl::getPreviousDataLog");
            bool _ret = false;

            // Check that the reader exists
            if (myRdr != null)
            {
                _ret = myRdr.CmdGetPreviousDatalog(pDataLog) == ELDENIA_TRUE;
            }

            return _ret;
        }

        public bool getReaderInfo(ref ELDENIA_READER_INFO pReaderInfo)
        {
            mLogger.log("HandkeyImpl::getReaderInfo");
            bool _bRet = false;

            // Check that the reader exists
            if (myRdr != null)
            {
                _bRet = myRdr.CmdGetReaderInfo(pReaderInfo) == ELDENIA_TRUE;
            }

            return _bRet;
        }

        public ELDENIA_ERROR getError()
        {
            mLogger.log("HandkeyImpl::getError");
            // With no reader this reports ERR_SUCCESS, so this value alone does not distinguish a
            // missing reader from one without errors.
            ELDENIA_ERROR _error = ELDENIA_ERROR.ERR_SUCCESS;

            // Check that the reader exists
            if (myRdr != null)
            {
                _error = myRdr.GetError();
            }

            return _error;
        }

        public bool getDataBank(UInt16 i, ref CEldeniaDataBank pBank)
        {
            mLogger.log("HandkeyImpl::getDataBank");
            bool _ret = false;

            // Check that the reader exists
            if (myRdr != null)
            {
                // i is forwarded to the library unchanged.
                _ret = myRdr.CmdGetDataBank(i, pBank) == ELDENIA_TRUE;
            }

            return _ret;
        }

        public ELDENIA_FAMILY getFamily()
        {
            mLogger.log("HandkeyImpl::getFamily");
            // FAMILY_5000 is returned when no reader exists, the same value that
            // HandKeyStimImpl.getFamily returns.
            ELDENIA_FAMILY _ret = ELDENIA_FAMILY.FAMILY_5000;

            // Check that the reader exists
            if (myRdr != null)
            {
                _ret = myRdr.GetFamily();
            }

            return _ret;
        }

        public ELDENIA_TIME_DATE getDateTime()                      // Récupère la date et l'heure du Reader
        {
            mLogger.log("HandkeyImpl::getDateTime");
            ELDENIA_TIME_DATE _time = new ELDENIA_TIME_DATE();

            // Check that the reader exists
            if (myRdr != null)
            {
                // The result of CmdGetTime is ignored; when no reader exists, the returned value
                // is the one constructed just above.
                myRdr.CmdGetTime(_time);
            }

            return _time;
        }

        public bool putDateTime(DateTime pDateTime)
        {
            bool _ret = false;

            // Check that the reader exists
            if (myRdr != null)
            {
                ELDENIA_TIME_DATE _time = new ELDENIA_TIME_DATE();
                // The year is sent as an offset from 2000, and every field is cast to byte, which
                // keeps only the low eight bits; month, day, hour, minute and second already fit.
                _time.year = (byte)(pDateTime.Year - 2000);
                _time.month = (byte)pDateTime.Month;
                _time.day = (byte)pDateTime.Day;
                _time.hour = (byte)pDateTime.Hour;
                _time.minute = (byte)pDateTime.Minute;
                _time.second = (byte)pDateTime.Second;

                _ret = myRdr.CmdPutTime(_time) == ELDENIA_TRUE;
            }
            return _ret;
        }
    }
}
