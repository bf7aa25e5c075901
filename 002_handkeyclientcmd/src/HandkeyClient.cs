/*
 * Bridges a hand-key reader to one or more TCP clients. A listener accepts clients, and the
 * polling loop in run reads '#'-delimited messages from each client. It applies authorisation
 * changes and the backup, restore, delete and record-request commands to the reader, and forwards
 * the reader's access datalogs to every client. All work happens on the calling thread, one pass
 * after another, so the client list, the per-client pending text and the pending record requests
 * are shared fields that each pass rebuilds. The constructor starts listening, and activateStim,
 * if used, must come before run so the loop emits synthetic events; runTests, testGetBank and
 * logBank are standalone diagnostics against the reader.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Diagnostics;
using System.Threading;
using System.IO;
using DalnoVan.RdrAccess;
using HandkeyClient;

namespace handkeyclientcmd
{
    class HandkeyClient
    {
        /// <summary>
        /// Loop flag for run; a CLOSE message, all clients leaving after one had connected, or an
        /// exception escaping a pass clears it.
        /// </summary>
        private bool mContinue;
        private LoggerNotifier mLogger;        
        /// <summary>
        /// Receive buffer reused for every client read. Each read is decoded into a string before
        /// the next client is read, so one buffer serves them all. A single Read takes at most 8
        /// MiB, and anything beyond that is picked up on the next pass.
        /// </summary>
        private byte[] mData = new byte[1024*1024*8];

        /// <summary>
        /// Time zone byte written into a user record when its authorisation is false; updateBank
        /// and the stim records use it.
        /// </summary>
        public static byte sTimeZoneNever = 61;
        /// <summary>
        /// Time zone byte written into a user record when its authorisation is true.
        /// </summary>
        public static byte sTimeZoneAlways = 0;

        /// <summary>
        /// Connected clients; each one receives the datalog messages. manageInputs replaces this
        /// list every pass with the clients that stayed connected.
        /// </summary>
        private List<TcpClient> mFaClients = new List<TcpClient>();
        /// <summary>
        /// Text received from each client after its last '#', kept until the rest of that message
        /// arrives. manageInputs removes a client's entry when it closes that client.
        /// </summary>
        private Dictionary<TcpClient, string> mPendingData = new Dictionary<TcpClient, string>();
        /// <summary>
        /// Record requests waiting for the reader to hold the requested ID. manageFootPrintRequests
        /// rebuilds this list each pass and drops expired or answered requests.
        /// </summary>
        private List<FootPrintRequest> mFootPrintRequests = new List<FootPrintRequest>();

        private HandkeyClientParams mParams;
        private IHandkeyInterface mHandKey;

        /// <summary>
        /// Set by activateStim. It makes run call stimulate and makes footPrintDbBackupString build
        /// synthetic records instead of reading the reader.
        /// </summary>
        private bool mStim; 
        /// <summary>
        /// Measures the time since the last synthetic event; stimulate restarts it after each one.
        /// </summary>
        private Stopwatch mStimWatch;
        /// <summary>
        /// Chooses which synthetic event stimulate sends. The constructor sets it to true, so the
        /// first firing flips it to false and sends the access-denied message.
        /// </summary>
        private bool mStimToggle;

        /// <summary>
        /// Listener started in the constructor. managePendingConnexions accepts from it without
        /// blocking, and closeAllConnexions stops it.
        /// </summary>
        TcpListener mTcpServeur;

        /// <summary>
        /// Builds the logger with a file output and a console output, then starts listening on the
        /// configured address and port at once, so clients can queue before run begins. It also
        /// creates the real reader implementation.
        /// </summary>
        public HandkeyClient(HandkeyClientParams pParams)
        {
            mLogger = new LoggerNotifier();
            mLogger.addLogger(new FileLogger());
            mLogger.addLogger(new ConsoleLogger());

            IPAddress vIp = null;
            // If faIp doesn't parse, vIp stays null and the TcpListener constructor throws
            // ArgumentNullException, so construction fails.
            IPAddress.TryParse(pParams.faIp, out vIp);
            mTcpServeur = new TcpListener(vIp, pParams.faPort);
            mTcpServeur.Start();
            mStimToggle = true;

            mParams = pParams;
            mStimWatch = new Stopwatch();
            mStim = false;

            // mParams must be assigned before this line because the reader implementation receives
            // it.
            mHandKey = new HandkeyImpl(mLogger, mParams);
        }

        /// <summary>
        /// Switches to the stim reader implementation and starts the watch that stimulate checks.
        /// Every later mHandKey call goes to the new object, so call this before run.
        /// </summary>
        public void activateStim()
        {
            // Activate stim file.
            mStim = true;
            mStimWatch.Start();
            mHandKey = new HandKeyStimImpl(mLogger, mParams);
        }

        /// <summary>
        /// Accepts every connection already queued on the listener, checking Pending first so the
        /// loop never blocks when none are waiting. Each accepted client joins mFaClients and is
        /// read from in the next manageInputs call.
        /// </summary>
        public bool managePendingConnexions()
        {
            bool vOk = false;
            try
            {
                while (mTcpServeur.Pending())
                {
                    try
                    {
                        // An error while accepting one client is logged, and the loop moves on to
                        // the next queued connection.
                        TcpClient vFaClient = mTcpServeur.AcceptTcpClient();
                        mLogger.log(string.Format("Prise en compte d'une nouvelle connexion from {0}", vFaClient.Client.RemoteEndPoint.ToString()), true);
                        mFaClients.Add(vFaClient);
                    }
                    catch (SocketException se)
                    {
                        mLogger.log(string.Format("Socket SocketException  {0}", se.ToString()), true);
                    }
                    catch (InvalidOperationException ioe)
                    {
                        mLogger.log(string.Format("Socket InvalidOperationException  {0}", ioe.ToString()), true);
                    }
                }
            }
            catch (InvalidOperationException ioe)
            {
                mLogger.log(string.Format("Socket exception {0}", ioe.ToString()), true);
            }

            return vOk;
        }

        /// <summary>
        /// Closes each client, then stops the listener. run calls this once its loop ends, and
        /// afterwards this object can't accept connections.
        /// </summary>
        public bool closeAllConnexions()
        {
            bool vOk = true;
            foreach(TcpClient tcpClient in mFaClients)
            {
                tcpClient.Close();
            }
            mTcpServeur.Stop();
            return vOk;
        }

        /// <summary>
        /// Each pass accepts connections and reads client messages. It then either reconnects the
        /// reader or drains the reader's logs and record requests, optionally emits synthetic
        /// events, and sleeps mainLoopTemp milliseconds. The loop ends on a CLOSE message, when
        /// every client has gone after at least one had connected, or when an exception escapes a
        /// pass. It then closes the clients, resets the reader and closes the logger, so the object
        /// can't be run again.
        /// </summary>
        public void run()
        {
            mLogger.log("Démarrage de la boucle\n", true);
            mContinue = true;
            bool vHasBeenConnectedOnce = false;

            while (mContinue)
            {
                try
                {
                    mLogger.log("Boucle\n", true);
                    managePendingConnexions();

                    // Until a first client connects, the loop keeps waiting with no clients. From
                    // then on, an empty list means every client left. For example, a client
                    // connects and later disconnects: manageInputs drops it in one pass, and the
                    // next pass finds zero clients and sets mContinue to false.
                    if (!vHasBeenConnectedOnce)
                    {
                        vHasBeenConnectedOnce = mFaClients.Count > 0;
                    }
                    else
                    {
                        if (mFaClients.Count == 0)
                        {
                            mContinue = false;
                        }
                    }

                    // Skipped when the check above has just stopped the loop, so nothing is read
                    // or sent in that final pass.
                    if (mContinue)
                    {
                        try
                        {
                            manageInputs();
                        }
                        catch (Exception ioEx)
                        {
                            // A failure reading client input is logged without ending the loop,
                            // unlike an exception that escapes the rest of the pass.
                            mLogger.log(string.Format("Exception survenue dans manage imputs {0}", ioEx.ToString()), true);
                        }

                        // Check if we are connected to the hand reader.
                        if (!mHandKey.readerConnected())
                        {
                            // Only one connection attempt is made per pass; logs and record
                            // requests wait until a later pass finds the reader connected.
                            // manageLogs disconnects the reader when a status read fails, which
                            // brings the loop back to this call.
                            mHandKey.connectHost();
                        }
                        // If connected to an fa, and reader is connected, manage logs from hand reader and push then to the fa.
                        else if (mFaClients.Count > 0)
                        {
                            // Logs are drained before record requests are checked. Both run only
                            // while at least one client can receive the output.
                            manageLogs();
                            manageFootPrintRequests();
                        }

                        if (mStim)
                        {
                            // stimulate has no try of its own, so an exception from it reaches the
                            // outer catch and ends the loop.
                            stimulate();
                        }
                    }

                    // temp de la boucle principale en millisecondes
                    Thread.Sleep(mParams.mainLoopTemp);
                    // Forces a full garbage collection after every pass.
                    GC.Collect();
                }
                catch (Exception ex)
                {
                    // Any exception not caught inside the pass ends the loop, but the cleanup
                    // after the loop still runs.
                    mLogger.log(string.Format("Exception survenue dans la boucle principale {0}", ex.ToString()), true);
                    mContinue = false;
                }
            }

            mLogger.log("Sortie de la boucle (mContinue=false)\n", true);
            closeAllConnexions();
            mHandKey.reinitAll();
            mLogger.log("Fermeture du logger", true);
            mLogger.close();
        }

        /// <summary>
        /// Fires once the stopwatch's seconds component exceeds 15. Each firing alternates between
        /// two synthetic events: an access-denied message, or an access message followed by a
        /// synthetic user record backed up to every client.
        /// </summary>
        private void stimulate()
        {
            if (mStimWatch.Elapsed.Seconds > 15)
            {
                mStimToggle = !mStimToggle;

                if (mStimToggle)
                {
                    // Stimulate logs.
                    ELDENIA_TIME_DATE vEldeniaDateTime = new ELDENIA_TIME_DATE();
                    vEldeniaDateTime.year = 15;
                    vEldeniaDateTime.month = 1;
                    vEldeniaDateTime.day = 1;
                    vEldeniaDateTime.hour = 16;
                    vEldeniaDateTime.minute = 45;
                    vEldeniaDateTime.second = 35;

                    // With ID "1000" and this date, transmitAccess sends "#a1000:20150101164535#"
                    // to each client.
                    transmitAccess("1000", vEldeniaDateTime);

                    // Stimulate backup.
                    ELDENIA_USER_RECORD vUserRecord = new ELDENIA_USER_RECORD();
                    // Test record
                    vUserRecord.pID.SetID("1234");

                    // valeur de la template
                    byte[] vData = { 1, 11, 111, 2, 22 };
                    vUserRecord.pTemplateVector.Set(vData);

                    // seuil de rejet
                    vUserRecord.rejectThreshold = 1;

                    // timezone
                    vUserRecord.timeZone = sTimeZoneNever;

                    vUserRecord.authorityLevel = ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_ADMIN;

                    // backupUserData writes straight to each client stream with no try, so a
                    // failed write leaves this method.
                    foreach(TcpClient vFaClient in mFaClients)
                    {
                        backupUserData(vUserRecord, vFaClient);
                    }
                }
                else
                {
                    // Stimulate logs.
                    ELDENIA_TIME_DATE vEldeniaDateTime = new ELDENIA_TIME_DATE();
                    vEldeniaDateTime.year = 15;
                    vEldeniaDateTime.month = 10;
                    vEldeniaDateTime.day = 11;
                    vEldeniaDateTime.hour = 20;
                    vEldeniaDateTime.minute = 32;
                    vEldeniaDateTime.second = 12;

                    // Sends "#d1000:20151011203212#" to each client.
                    transmitAccessDenied("1000", vEldeniaDateTime);                    
                }

                // Restarting the watch here puts the next event about 16 seconds later, plus up to
                // one loop sleep.
                mStimWatch.Stop();
                mStimWatch.Reset();
                mStimWatch.Start();
            }
        }

        /// <summary>
        /// Reads what each client has sent, splits it into '#'-delimited messages and handles them
        /// in order. Lines of the form DEVICE-BOOL accumulate in a map, which is flushed through
        /// updateBank before each recognised command and once more at the end of the read. This way
        /// authorisations take effect in their order relative to the commands. At the end, only
        /// clients that are still connected and raised no error are kept.
        /// </summary>
        public void manageInputs()
        {
            // Holds the clients that survive this pass; it replaces mFaClients at the end. A
            // client that reports not connected, or throws, is left out.
            List<TcpClient> vFaConnected = new List<TcpClient>();

            foreach (TcpClient vClient in mFaClients)
            {
                try
                {
                    if (vClient.Connected)
                    {
                        NetworkStream vStream = vClient.GetStream();

                        if (vStream != null && vStream.CanRead)
                        {
                            if (vStream.DataAvailable)
                            {
                                String vReceived = string.Empty;
                                // Read is called only when DataAvailable is true, so it returns
                                // what has already arrived without waiting for more.
                                int vSize = vStream.Read(mData, 0, mData.Length);
                                // When the client has no pending text, vReceived becomes null, and
                                // concatenating null with the decoded text yields just the decoded
                                // text.
                                mPendingData.TryGetValue(vClient, out vReceived);
                                vReceived += Encoding.ASCII.GetString(mData, 0, vSize);

                                // Un message se termine par '#': la suite attend le reste de son message.
                                int vEnd = vReceived.LastIndexOf('#') + 1;
                                // For example, "AUTHS#12-true#BAC" keeps "BAC" pending and
                                // processes "AUTHS#12-true#". With no '#' at all, vEnd is 0, so
                                // everything waits. A tail made only of whitespace is discarded.
                                mPendingData[vClient] = string.IsNullOrWhiteSpace(vReceived.Substring(vEnd)) ? string.Empty : vReceived.Substring(vEnd);
                                vReceived = vReceived.Substring(0, vEnd);

                                Dictionary<string, bool> vAutorisations = new Dictionary<string, bool>();
                                // Splitting on '#' yields an empty last element, and empty
                                // elements between adjacent '#', which the check below skips.
                                String[] vReceivedDatas = vReceived.Split('#');
                                foreach (String vData in vReceivedDatas)
                                {
                                    if (!string.IsNullOrEmpty(vData))
                                    {
                                        // CLOSE flushes the authorisations received before it,
                                        // then asks run to stop. The remaining messages of this
                                        // read are still processed.
                                        if (vData == "CLOSE")
                                        {
                                            traiterAutorisations(ref vAutorisations, vClient);
                                            mLogger.log("Demande de Fermeture", true);
                                            mContinue = false;
                                        }
                                        else if (vData == "AUTHS")
                                        {                                            
                                            traiterAutorisations(ref vAutorisations, vClient);
                                        }
                                        else if(vData.StartsWith("BACKUP") && mHandKey.readerConnected())
                                        {
                                            // BACKUP takes IDs on the lines after the first, e.g.
                                            // "BACKUP\n1000\n1001". The replies are a progress
                                            // message per ID, then the concatenated records, then
                                            // "#100%#" and "#FINISHED#". Each command branch needs
                                            // the reader connected; otherwise the message falls
                                            // through to the last branch, which also needs it, and
                                            // is ignored.
                                            traiterAutorisations(ref vAutorisations, vClient);
                                            mHandKey.putDisplayMessage("SAUVEGARDE EN COURS");
                                            mLogger.log(string.Format("BACKUP REQUESTED {0}", vData), true);

                                            String[] vFootPrintsIds = vData.Split('\n');
                                            mLogger.log(vFootPrintsIds.ToString(), true);

                                            List<string> vIdsList = new List<string>();
                                            for (int i = 1; i < vFootPrintsIds.Length; i++)
                                            {
                                                vIdsList.Add(vFootPrintsIds[i]);
                                            }

                                            String vBackup = footPrintDbBackupString(vIdsList, vClient);
                                            mLogger.log(vBackup, true);

                                            // The backup text goes out after all of its progress
                                            // messages, because footPrintDbBackupString sends the
                                            // progress while it builds the text.
                                            TCPUtils.sendString(vBackup, vClient);
                                            TCPUtils.sendString("#100%#", vClient);                                            
                                            TCPUtils.sendString("#FINISHED#", vClient);

                                            mHandKey.putDisplayMessage("EN SERVICE");
                                        }
                                        else if(vData.StartsWith("DELETE") && mHandKey.readerConnected())
                                        {
                                            traiterAutorisations(ref vAutorisations, vClient);

                                            String[] vFootPrintsIds = vData.Split('\n');

                                            // A bare "DELETE" line deletes nothing and gets no
                                            // reply.
                                            if (vFootPrintsIds.Length >= 2)
                                            {
                                                for (int i = 1; i < vFootPrintsIds.Length; i++)
                                                {
                                                    mHandKey.deleteUser(vFootPrintsIds[i]);
                                                }
                                                TCPUtils.sendString("#100%#", vClient);
                                                TCPUtils.sendString("#FINISHED#", vClient);
                                            }
                                        }
                                        else if (vData.StartsWith("RESTORE") && mHandKey.readerConnected())
                                        {
                                            traiterAutorisations(ref vAutorisations, vClient);
                                            mHandKey.putDisplayMessage("RESTAURATION EN COURS");

                                            // RESTORE carries one record per line after the first,
                                            // each in the colon-separated form that
                                            // stringToUserRecord reads.
                                            String[] vFootPrintsData = vData.Split('\n');
                                            mLogger.log(vFootPrintsData.ToString(), true);

                                            List<string> vFootPrintsList = new List<string>();
                                            for (int i = 1; i < vFootPrintsData.Length; i++)
                                            {
                                                vFootPrintsList.Add(vFootPrintsData[i]);
                                            }

                                            // The reply ends with "#FINISHED#" only when the whole
                                            // restore succeeded, and with "#FAILED#" otherwise;
                                            // both follow "#100%#".
                                            if (!restoreFootPrintDb(vFootPrintsList, vClient))
                                            {
                                                TCPUtils.sendString("#100%#", vClient);
                                                TCPUtils.sendString("#FAILED#", vClient);
                                            }
                                            else
                                            {
                                                TCPUtils.sendString("#100%#", vClient);
                                                TCPUtils.sendString("#FINISHED#", vClient);
                                            }

                                            mHandKey.putDisplayMessage("EN SERVICE");
                                        }
                                        else if(vData.StartsWith("REQUEST") && mHandKey.readerConnected())
                                        {
                                            traiterAutorisations(ref vAutorisations, vClient);

                                            string[] vDataField = vData.Split('\n');
                                            // REQUEST needs exactly three lines,
                                            // "REQUEST\n<id>\n<timeout ms>"; any other shape is
                                            // ignored.
                                            if (vDataField.Length == 3)
                                            {
                                                string vId = vDataField[1];
                                                // A timeout that isn't an integer throws, and the
                                                // catch below then closes this client and drops it.
                                                int vTimeout = int.Parse(vDataField[2]);
                                                FootPrintRequest vFootPrintRequest = new FootPrintRequest(vId, vTimeout, vClient);
                                                mFootPrintRequests.Add(vFootPrintRequest);
                                            }
                                        }
                                        // On vérifie que le hand reader est connecté pour traiter les autorisations.
                                        else if (mHandKey.readerConnected())
                                        {
                                            // Expected string format: DEVICE-BOOL
                                            mLogger.log(string.Format("Traitement de données {0}", vData), true);
                                            // For example, "12-true" maps device 12 to true. A
                                            // line that doesn't split into exactly two '-' parts,
                                            // or whose second part bool.TryParse rejects, is
                                            // skipped.
                                            string[] vDeviceAuth = vData.Split('-');
                                            if (vDeviceAuth.Length == 2)
                                            {
                                                bool vAccess = false;
                                                if (bool.TryParse(vDeviceAuth[1], out vAccess))
                                                {
                                                    mLogger.log(string.Format("Ajout de {0}:{1} a la map des droits", vDeviceAuth[0], vDeviceAuth[1]), true);
                                                    // A device repeated before the next flush keeps its
                                                    // last value.
                                                    vAutorisations[vDeviceAuth[0]] = vAccess;
                                                }
                                            }
                                        }
                                    }
                                }

                                // S'il reste des autorisations non validées on les effectues maintenant.
                                traiterAutorisations(ref vAutorisations, vClient);
                            }
                        }

                        // Clients with no data waiting still count as connected and are kept.
                        vFaConnected.Add(vClient);
                    }
                    else
                    {
                        // A client that is no longer connected is closed, and its pending text is
                        // discarded.
                        vClient.Close();
                        mPendingData.Remove(vClient);
                    }
                }
                catch(Exception ex)
                {
                    // A failure while handling one client closes only that client; the remaining
                    // clients are still processed.
                    mLogger.log(string.Format("Exception survenue dans la manageInputs {0}", ex.ToString()), true);
                    vClient.Close();
                    mPendingData.Remove(vClient);
                }

            }

            // The list is replaced rather than edited because the foreach above is iterating it.
            mFaClients.Clear();
            mFaClients = vFaConnected;
        }

        /// <summary>
        /// Sends the accumulated authorisations to updateBank and empties the map, and does nothing
        /// when the map is empty. Calling it before each command and at the end of a read therefore
        /// applies each entry once.
        /// </summary>
        private void traiterAutorisations(ref Dictionary<string, bool> pAutorisations, TcpClient pFaClient)
        {
            if (pAutorisations.Count > 0)
            {
                mLogger.log(pAutorisations.ToString(), true);
                updateBank(pAutorisations, pFaClient);
                pAutorisations.Clear();
            }
        }

        /// <summary>
        /// Answers REQUEST commands. Each pass, a request is dropped and its client closed once its
        /// elapsed time exceeds its timeout, kept while the reader lacks the ID, and answered with
        /// the record once the ID is found. After sending, mTimeout is set to 0, so the next pass
        /// treats the request as expired, closes the requesting client and drops the request. A
        /// request that throws is not carried over.
        /// </summary>
        private void manageFootPrintRequests()
        {
            List<FootPrintRequest> vRequests = new List<FootPrintRequest>();

            // One record object is reused for every lookup in this pass.
            ELDENIA_USER_RECORD vUserRecord = new ELDENIA_USER_RECORD();

            foreach (FootPrintRequest vRequest in mFootPrintRequests)
            {
                try
                {
                    mLogger.log(string.Format("Données du request {0},{1},{2},{3}",vRequest.mId,vRequest.mTimeout, vRequest.mElapsed.ElapsedMilliseconds, vRequest.mSender), true);
                    if (vRequest.mElapsed.ElapsedMilliseconds > vRequest.mTimeout)
                    {
                        if (vRequest.mSender != null)
                        {
                            vRequest.mSender.Close();
                            vRequest.mSender = null;
                        }
                    }
                    else if (mHandKey.getUserRecord(
                        vRequest.mId, ref vUserRecord))
                    {
                        // The record is sent only if the requester is still among the live
                        // clients; otherwise the request is simply kept until it expires.
                        if (mFaClients.Contains(vRequest.mSender) && vRequest.mSender != null)
                        {
                            string vFootPrint = backupUserDataString(vUserRecord);
                            mLogger.log(string.Format("Transmission des données pour sauvegarde {0}", vFootPrint), true);
                            TCPUtils.sendString(vFootPrint, vRequest.mSender);
                            vRequest.mTimeout = 0;
                        }
                        vRequests.Add(vRequest);
                    }
                    else
                    {
                        vRequests.Add(vRequest);
                    }
                }
                catch(Exception ex)
                {
                    mLogger.log(string.Format("Exception survenue dans la manageFootPrintRequests {0}", ex.ToString()), true);
                }
            }

            mFootPrintRequests.Clear();
            mFootPrintRequests = vRequests;
        }
        
        /// <summary>
        /// Diagnostic run. It tries to connect up to ten times, then times testGetBank2 and
        /// testGetLogs, prints each duration and disconnects.
        /// </summary>
        public void runTests()
        {
            // connect host.
            for (int i = 0; !mHandKey.readerConnected() && i < 10; i++)
            {
                mHandKey.connectHost();
            }

            if (mHandKey.readerConnected())
            {
                mLogger.log(string.Format("Connecté au reader, lancement des tests"), true);
 
                Stopwatch stopw = new Stopwatch();
                stopw.Start();

                testGetBank2();
                
                stopw.Stop();
                var ts = stopw.Elapsed;
                // The format is hours:minutes:seconds.hundredths; for example, 1234 ms gives
                // "00:00:01.23".
                string vTimeElapsedTest = String.Format("{0:00}:{1:00}:{2:00}.{3:00}",
                ts.Hours, ts.Minutes, ts.Seconds,
                ts.Milliseconds / 10);

                Console.WriteLine("RunTime GetBank " + vTimeElapsedTest);

                stopw.Reset();
                stopw.Start();

                testGetLogs();
                stopw.Stop();
                ts = stopw.Elapsed;
                vTimeElapsedTest = String.Format("{0:00}:{1:00}:{2:00}.{3:00}",
                ts.Hours, ts.Minutes, ts.Seconds,
                ts.Milliseconds / 10);

                Console.WriteLine("RunTime GetLogs " + vTimeElapsedTest);

                // disconnect host.
                mHandKey.disconnectFromHost();
            }
            else
            {
                mLogger.log(string.Format("Impossible de se connecter au reader, abandon"), true);
            }

            Thread.Sleep(250);
        }
        

        /// <summary>
        /// Enters idle mode, reads the reader info and logs the bank count. It then probes user IDs
        /// 1000 through 1149 one by one, logging each as found with its time zone or as null.
        /// Returns true only when the reader info was read; idle mode is exited whenever it was
        /// entered.
        /// </summary>
        public bool testGetBank()
        {
            int vOk = 0;

            mLogger.log(string.Format("Début du test de get de bdd utilisateur"), true);
            if (mHandKey.enterIdleMode())
            {
                mHandKey.putDisplayMessage("Veuillez patienter -- Sauvegarde en cours");

                ELDENIA_READER_INFO vInfo = new ELDENIA_READER_INFO();
                if (mHandKey.getReaderInfo(ref vInfo))
                {
                    vOk = 1;
                    mLogger.log(string.Format("Model du reader: {0}, {1}", vInfo.model, vInfo.usersEnrolled), true);

                    int vNbBanks = 0;
                    // UIV300 = 53
                    if (ELDENIA_MODEL.ELDENIA_MODEL_VFINGER == vInfo.model)
                    {
                        // The bank count is the enrolled count divided by 53 for this model, or by
                        // 256 otherwise, rounded up. For example, 300 users give 6 here (300/53 ≈
                        // 5.66) and 2 on other models.
                        vNbBanks = (int)Math.Ceiling((double)vInfo.usersEnrolled / 53);
                    }
                    else
                    {
                        vNbBanks = (int)Math.Ceiling((double)vInfo.usersEnrolled / 256);
                    }

                    mLogger.log(string.Format("Nombre de bank: {0}", vNbBanks), true);

                    for (int vUserId = 1000; vUserId < 1150; vUserId++)
                    {
                        ELDENIA_USER_RECORD vUserRecord = new ELDENIA_USER_RECORD();
                        if (mHandKey.getUserRecord(vUserId.ToString(), ref vUserRecord))
                        {
                            mLogger.log(string.Format("{0}:Valide{1},", vUserId, vUserRecord.timeZone), false);
                        }
                        else
                        {
                            mLogger.log(string.Format("{0}:null,", vUserId), false);
                        }
                    }
                }

                if (mHandKey.exitIdleMode())
                {
                    mLogger.log(string.Format("Sortie du mode idle"), true);
                }
                else
                {
                    mLogger.log(string.Format("Echec de la sortie du mode idle"), true);
                }

                mHandKey.putDisplayMessage("Prêt");
            }
            else
            {
                mLogger.log(string.Format("Echec à l'entrée en mode idle"), true);
            }

            return vOk == 1;
        }

        /// <summary>
        /// Dumps every user bank of the reader to a new text file in the application-data folder,
        /// named with the current local time. The file has one BANK line per bank, followed by one
        /// line per user. Returns the result of the last bank read, so the result is false when
        /// there are no banks or the reader info can't be read.
        /// </summary>
        public bool logBank()
        {
            bool vOk = false;
            StreamWriter vBankLogFile = null;
            mLogger.log(string.Format("Début du log de la bank"), true);
            try
            {
                if (mHandKey.enterIdleMode())
                {                    
                    mHandKey.putDisplayMessage("Extraction des données en cours");

                    String vBankPathText = Path.Combine(
                               Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                               string.Format("HandKeyLogs - {0}.bank", DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss")));

                    vBankLogFile = File.CreateText(vBankPathText);

                    CEldeniaDataBank vDataBank = new CEldeniaDataBank();
                    ELDENIA_READER_INFO vInfo = new ELDENIA_READER_INFO();
                    if (mHandKey.getReaderInfo(ref vInfo))
                    {
                        mLogger.log(string.Format("Model du reader: {0}, {1}", vInfo.model, vInfo.usersEnrolled), true);
                        mLogger.log(string.Format("Reader Family: {0}", mHandKey.getFamily()), true);
                        int vNbBanks = 0;
                        // UIV300 = 53
                        if (ELDENIA_MODEL.ELDENIA_MODEL_VFINGER == vInfo.model)
                        {
                            vNbBanks = (int)Math.Ceiling((double)vInfo.usersEnrolled / 53);
                        }
                        else
                        {
                            vNbBanks = (int)Math.Ceiling((double)vInfo.usersEnrolled / 256);
                        }

                        mLogger.log(string.Format("Nombre de bank: {0}", vNbBanks), true);

                        // Bank indexes run from 0 to vNbBanks-1 as ushort values.
                        for (ushort vBankIdx = 0; vBankIdx < vNbBanks; vBankIdx++)
                        {
                            vBankLogFile.WriteLine(string.Format("BANK {0}", vBankIdx));
                            // A failed bank read is logged with the reader's error and the loop
                            // moves on to the next bank.
                            vOk = mHandKey.getDataBank(vBankIdx, ref vDataBank);

                            if (vOk)
                            {
                                int vUserIdx = 0;
                                mLogger.log(string.Format("Nombre d'utilisateurs: {0}", vDataBank.count), true);
                                // The user iterator is reset with the reader family before reading
                                // the users of each bank.
                                vDataBank.ResetUserIterator(mHandKey.getFamily());
                                // UIV300
                                while (vDataBank.HasNextUser())
                                {
                                    ELDENIA_USER_RECORD vUserRecord = vDataBank.GetCurrentBasicUser();

                                    if (vUserRecord.pID.IsValid())
                                    {
                                        vBankLogFile.WriteLine(string.Format("Utilisateur n°{0}, ID:{1}, Temp:{2}, TimeZone:{3}, Seuil:{4}, Auth:{5}",
                                            vUserIdx, vUserRecord.pID, vUserRecord.pTemplateVector,vUserRecord.timeZone,vUserRecord.rejectThreshold,vUserRecord.authorityLevel));
                                    }
                                    else
                                    {
                                        vBankLogFile.WriteLine(string.Format("Utilisateur invalide"));
                                    }
                                }

                                mLogger.log(string.Format("Récupération du Bank {0}: result:{1} {2} {3}", vBankIdx, vOk, vDataBank.CurrentBasicUserCount(), vDataBank.CurrentExtendedUserCount()), true);
                            }
                            else
                            {
                                mLogger.log(string.Format("Echec au get du bank: {0}", mHandKey.getError()), true);
                            }
                        }
                    }

                    vBankLogFile.Close();
                }
                else
                {
                    mLogger.log(string.Format("Echec à l'entrée en mode idle"), true);
                }
            }
            finally
            {
                // The finally runs even if idle mode wasn't entered or an exception left the try.
                // It closes the file if one was opened (closing a StreamWriter twice is harmless),
                // calls exitIdleMode and resets the display.
                vBankLogFile?.Close();
                if (mHandKey.exitIdleMode())
                {
                    mLogger.log(string.Format("Sortie du mode idle"), true);
                }
                else
                {
                    mLogger.log(string.Format("Echec de la sortie du mode idle"), true);
                }

                mHandKey.putDisplayMessage("Prêt");
            }

            return vOk;
        }

        /// <summary>
        /// Reads the record with ID "6868" and logs it in backup form; used only for diagnostics.
        /// </summary>
        public bool testGetBank2()
        {
            bool vOk = false;

            ELDENIA_USER_RECORD vRecord = new ELDENIA_USER_RECORD();
            if (mHandKey.getUserRecord("6868", ref vRecord))
            {
                mLogger.log(string.Format("UserDatas {0}", backupUserDataString(vRecord)), true);
            }

            return vOk;
        }

        /// <summary>
        /// Polls the reader status up to 200 times with 250 ms pauses. Each time the status shows
        /// datalogs ready, it reads and logs them until a read fails. Returns true if the drain of
        /// the last successful poll saw no record of format NONE, and false if the first status
        /// read fails.
        /// </summary>
        public bool testGetLogs()
        {
            int vOk = 0;
            ELDENIA_STATUS vStatus = new ELDENIA_STATUS();
            ELDENIA_DATALOG vDataLog = new ELDENIA_DATALOG();
            bool vHasDatalog = false;
            int vIdxMaxStatusPolling = 0;
            int vMaxStatusPolling = 200;
            Stopwatch stopw = new Stopwatch();
            stopw.Start();

            // Each poll pauses 250 ms, so when status keeps succeeding, polling lasts at least
            // about 50 s.
            while (mHandKey.getReaderStatus(ref vStatus) && vIdxMaxStatusPolling < vMaxStatusPolling)
            {
                vOk = 1;
                vHasDatalog = 0 < vStatus.dlog_rdy; // UIV 300
                mLogger.log(string.Format("Disponibilité des logs: {0}", vHasDatalog), true);

                while (vHasDatalog && vOk == 1)
                {
                    bool vGetDataLog = false;
                    int vGetDataLogCpt = 0;

                    vGetDataLog = mHandKey.getDataLog(ref vDataLog);

                    // The fallback counter isn't reset inside the drain, so one drain makes at
                    // most three getPreviousDataLog attempts in total.
                    for(; vGetDataLogCpt < 3 && !vGetDataLog; vGetDataLogCpt++)
                    {
                        vGetDataLog = mHandKey.getPreviousDataLog(ref vDataLog);    
                    }

                    while (vGetDataLog)
                    {
                        mLogger.log(string.Format("Message received {0}", vDataLog.format.ToString()), true);

                        switch (vDataLog.format)
                        {
                            case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_NONE:
                                vOk = 0;
                                break;
                            case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_ACCESS_DENIED:
                                mLogger.log(string.Format("Access denied {0}", vDataLog.pOperand.GetID()), true);
                                break;
                            case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_VERIFIED:
                                mLogger.log(string.Format("Identity verified {0}", vDataLog.pOperand.GetID()), true);
                                break;
                            case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_DENIED:
                                mLogger.log(string.Format("Identity refused denied {0}", vDataLog.pOperand.GetID()), true);
                                break;
                            case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_FORCED_OPEN:
                                mLogger.log(string.Format("ELDENIA_DLF_DOOR_FORCED_OPEN {0}", vDataLog.pOperand.GetID()), true);
                                break;
                            case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_OPEN_TOO_LONG:
                                mLogger.log(string.Format("ELDENIA_DLF_DOOR_OPEN_TOO_LONG {0}", vDataLog.pOperand.GetID()), true);
                                break;
                            default:
                                mLogger.log(string.Format("Message received {0}", vDataLog.format.ToString()), true);
                                break;
                        }


                        vGetDataLog = mHandKey.getDataLog(ref vDataLog);
                        for (; vGetDataLogCpt < 3 && !vGetDataLog; vGetDataLogCpt++)
                        {
                            vGetDataLog = mHandKey.getPreviousDataLog(ref vDataLog);
                        }
                    }
                    // The drain runs once per poll; the next poll decides again from a fresh
                    // status.
                    vHasDatalog = false;
                }

                vIdxMaxStatusPolling++;

                stopw.Stop();
                var ts = stopw.Elapsed;
                string vTimeElapsedTest = String.Format("{0:00}:{1:00}:{2:00}.{3:00}",
                ts.Hours, ts.Minutes, ts.Seconds,
                ts.Milliseconds / 10);

                mLogger.log(string.Format("CmdGetStatus {0}", vTimeElapsedTest), true);
                Thread.Sleep(250);
                stopw.Restart();
            }

            return vOk == 1;
        }

        /// <summary>
        /// Reads the reader status and, while it reports datalogs ready, fetches them one at a time
        /// into a list. Only after draining does it turn each log into client messages through
        /// traiterDataLog. A failed initial status read disconnects the reader, so run reconnects
        /// on a later pass.
        /// </summary>
        public void manageLogs()
        {
            try
            {
                ELDENIA_STATUS vStatus = new ELDENIA_STATUS();
                List<ELDENIA_DATALOG> vDataLogs = new List<ELDENIA_DATALOG>();
                if (mHandKey.getReaderStatus(ref vStatus))
                {
                    mLogger.log(string.Format("Has Logs {0}", vStatus.dlog_rdy), true);
                    bool vHasDatalog = 0 < vStatus.dlog_rdy;

                    if (vHasDatalog)
                    {
                        // Stops when the status no longer shows logs, when a status read fails, or
                        // when a fetch still fails after its retries.
                        while (vHasDatalog)
                        {
                            ELDENIA_DATALOG vDataLog = new ELDENIA_DATALOG();
                            if(getNewDataLog(ref vDataLog))
                            {
                                mLogger.log(string.Format("Message to manage {0}", vDataLog.format), true);
                                vDataLogs.Add(vDataLog);

                                // The get datalog command changes the value of dataetc.
                                if(mHandKey.getReaderStatus(ref vStatus))
                                {
                                    vHasDatalog = 0 < vStatus.dlog_rdy; // UIV 300
                                }
                                else
                                {
                                    // L'échec d'obtention du status est peut être syptomatique de la déconnexion du hand.
                                    vHasDatalog = false;
                                }
                            }
                            else
                            {
                                mLogger.log("Anomalie, on a eu un flag data log available mais impossible de le récupérer", true);
                                vHasDatalog = false;
                            }
                        }

                        mLogger.log(string.Format("Traitement de {0} datalogs.", vDataLogs.Count), true);
                        // Logs collected before a failed fetch or status read are still processed
                        // and sent.
                        foreach (ELDENIA_DATALOG vDataLog in vDataLogs)
                        {
                            traiterDataLog(vDataLog);
                        }
                    }
                }
                else
                {
                    mLogger.log(string.Format("ManageLogs: Echec à l'obtention du status du lecteur"), true);
                    mHandKey.disconnectFromHost();
                }
            }
            catch(Exception ex)
            {
                mLogger.log(string.Format("Exception survenue dans la manageLogs {0}", ex.ToString()), true);
            }
        }

        /// <summary>
        /// Tries getDataLog once, then getPreviousDataLog up to twice, for three attempts at most.
        /// Returns whether any attempt succeeded, with pDataLog filled by that attempt.
        /// </summary>
        protected bool getNewDataLog(ref ELDENIA_DATALOG pDataLog)
        {
            bool vGetDataLog = mHandKey.getDataLog(ref pDataLog);

            for (int vGetDataLogCpt = 1; !vGetDataLog && vGetDataLogCpt < 3; vGetDataLogCpt++)
            {
                mLogger.log(string.Format("Occurance d'un getPreviousDataLog {0}", vGetDataLogCpt), true);
                vGetDataLog = mHandKey.getPreviousDataLog(ref pDataLog);
            }

            return vGetDataLog;
        }

        /// <summary>
        /// Applies each device's authorisation. It reads the user record, sets time zone
        /// sTimeZoneAlways for true or sTimeZoneNever for false, writes the record back and sends
        /// it to the client, with one progress message per entry. An ID the reader doesn't hold
        /// only advances the progress.
        /// </summary>
        public bool updateBank(Dictionary<string, bool> pAutorisations, TcpClient pFaClient)
        {
            bool vOk = false;
            try
            {
                // A single entry is handled without idle mode, the display message or the clock
                // update. Two or more entries need idle mode first and set the reader clock to
                // local time; if enterIdleMode fails, nothing is applied.
                bool vPassageViaApp = pAutorisations.Count == 1;
                mLogger.log(string.Format("Début de la mise à jour de la bdd utilisateur"), true);
                mLogger.log(string.Format("Entrée en mode idle"), true);

                if (vPassageViaApp || (!vPassageViaApp && mHandKey.enterIdleMode()))
                {
                    if (!vPassageViaApp)
                    {
                        mHandKey.putDisplayMessage("MAJ DROITS EN COURS");

                        mHandKey.putDateTime(DateTime.Now);
                    }

                    int vCountAuth = 0;
                    // One record object is reused for every ID.
                    ELDENIA_USER_RECORD vCurrentRecord = new ELDENIA_USER_RECORD();
                    foreach (string vId in pAutorisations.Keys)
                    {
                        mLogger.log(string.Format("Obtention de l'adhérent {0}", vId), true);
                        if (mHandKey.getUserRecord(vId, ref vCurrentRecord))
                        {
                            byte vTimeZone = pAutorisations[vId] == true ? sTimeZoneAlways : sTimeZoneNever;
                            vCurrentRecord.timeZone = vTimeZone;
                            mLogger.log(string.Format("Obtention de l'adhérent {0} avec succés. Positionnement de la timezone {1}.", vId, vTimeZone), true);

                            mHandKey.putUserRecord(vCurrentRecord);
                            backupUserData(vCurrentRecord, pFaClient);
                        }

                        vCountAuth++;
                        // Progress rounds down: with 3 entries it sends "#33%#", "#66%#" and
                        // "#100%#".
                        TCPUtils.sendString(string.Format("#{0}%#", Math.Floor(vCountAuth * 100.0 / pAutorisations.Count)), pFaClient);
                    }

                    if (!vPassageViaApp)
                    {
                        if (mHandKey.exitIdleMode())
                        {
                            mLogger.log(string.Format("Sortie du mode idle"), true);
                        }
                        else
                        {
                            mLogger.log(string.Format("Echec de la sortie du mode idle"), true);
                        }
                    }

                    // This message is shown in both the single-entry path and the idle-mode path.
                    mHandKey.putDisplayMessage("EN SERVICE");
                }
                else
                {
                    mLogger.log(string.Format("Echec à l'entrée en mode idle"), true);
                }
            }
            catch(Exception ex)
            {
                mLogger.log(string.Format("Exception survenue dans la updateBank {0}", ex.ToString()), true);
            }
            return vOk;
        }

        /// <summary>
        /// Writes one record in backup form straight to the client stream as UTF-8, bypassing
        /// TCPUtils; a write failure throws to the caller.
        /// </summary>
        private void backupUserData(ELDENIA_USER_RECORD pUserRecord, TcpClient pFaClient)
        {
            string vUserData = backupUserDataString(pUserRecord);

            mLogger.log(string.Format("Transmission des données pour sauvegarde {0}", vUserData), true);
            byte[] vData = Encoding.UTF8.GetBytes(vUserData);
            pFaClient.GetStream().Write(vData, 0, vData.Length);
        }

        /// <summary>
        /// Turns a datalog into client messages: ACCESS_DENIED becomes an "#i" message and VERIFIED
        /// becomes an "#a" message. Every other format is ignored.
        /// </summary>
        private bool traiterDataLog(ELDENIA_DATALOG pDataLog)
        {
            bool vContinue = false;
            switch (pDataLog.format)
            {
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_ACCESS_DENIED:
                    {
                        // Identité valide, accès refusé
                        transmitAccessInvalid(pDataLog.pOperand.GetID(), pDataLog.pTimestamp);
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_VERIFIED:
                    {
                        transmitAccess(pDataLog.pOperand.GetID(), pDataLog.pTimestamp);
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_NONE:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_IDENTIFICATION:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_ENROLLMENT:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_VERIFICATION:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_VERIFY_TEMPLATE:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_IDENTIFY_TEMPLATE:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_MASTER_ID:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_VIRTUAL_MODE:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_ADMIN_OP:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_CLEAR_USERDB:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_DELETE_USER:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_ALARM:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_DOOR_FORCED_OPEN:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_RESET:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_SAVE_USERDB:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_UPDATE_TERMINAL:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_TIME_SET:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_LOAD_USERDB:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_TIME_GET:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_IDENTITY_DENIED:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_ACCESS_DENIED_LOCKOUT:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_ALARM_DIALOUT:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_UPDATE_DIALDATA:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_LOAD_DIALDATA:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_UPDATE_TIMEZONE:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_UPDATE_TIMESCHEDULE:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_UPDATE_CRYPTO_KEY:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_CLEAR_CRYPTO_KEY:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_UPDATE_COMMS:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_SAVE_DIALDATA:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_SAVE_TIMEZONE:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_SAVE_CRYPTO_KEY:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_ARM_ALARM:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_CHANGE_KEYPAD_MODE:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_CHANGE_MAX_COUNT:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_CLEAR_ALARM_HISTORY:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_DIALOUT_FAILED:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_USER_REQUEST_TO_EXIT:
                    {
                        break;
                    }
                case ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_MAX_DATALOG_FORMAT:
                    {
                        break;
                    }
            }

            return vContinue;
        }

        /// <summary>
        /// Sends "#d&lt;id&gt;:&lt;timestamp&gt;#" to each client, e.g. "#d1000:20151011203212#".
        /// The ID goes through Int64.Parse, so leading zeros are dropped and a non-numeric ID
        /// throws before anything is sent. A failed write to one client is logged, and the other
        /// clients still get the message.
        /// </summary>
        private bool transmitAccessDenied(string pId, ELDENIA_TIME_DATE pDateTime)
        {
            bool vOk = false;
            mLogger.log(string.Format("Transmit access denied #d{0}:{1}#", Int64.Parse(pId), timestampToString(pDateTime)), true);
            byte[] vData = Encoding.UTF8.GetBytes(string.Format("#d{0}:{1}#", Int64.Parse(pId), timestampToString(pDateTime)));
            foreach (TcpClient vClient in mFaClients)
            {
                try
                {
                    vClient.GetStream().Write(vData, 0, vData.Length);
                    vClient.GetStream().Flush();
                }
                catch(Exception ex)
                {
                    mLogger.log(ex.ToString(), true);
                }
            }
            return vOk;
        }

        /// <summary>
        /// Same as transmitAccessDenied but with the "#i" prefix; traiterDataLog uses it for
        /// ACCESS_DENIED logs.
        /// </summary>
        private bool transmitAccessInvalid(string pId, ELDENIA_TIME_DATE pDateTime)
        {
            bool vOk = false;
            mLogger.log(string.Format("Transmit access denied #i{0}:{1}#", Int64.Parse(pId), timestampToString(pDateTime)), true);
            byte[] vData = Encoding.UTF8.GetBytes(string.Format("#i{0}:{1}#", Int64.Parse(pId), timestampToString(pDateTime)));
            foreach (TcpClient vClient in mFaClients)
            {
                try
                {
                    vClient.GetStream().Write(vData, 0, vData.Length);
                    vClient.GetStream().Flush();
                }
                catch(Exception ex)
                {
                    mLogger.log(ex.ToString(), true);
                }
            }
            return vOk;
        }

        /// <summary>
        /// Sends "#a&lt;id&gt;:&lt;timestamp&gt;#" to each client, skipping and logging any client
        /// that reports not connected.
        /// </summary>
        private bool transmitAccess(string pId, ELDENIA_TIME_DATE pDateTime)
        {
            bool vOk = false;
            mLogger.log(string.Format("Transmit access #a{0}:{1}#", Int64.Parse(pId), timestampToString(pDateTime)), true);
            byte[] vData = Encoding.UTF8.GetBytes(string.Format("#a{0}:{1}#", Int64.Parse(pId), timestampToString(pDateTime)));
            foreach (TcpClient vClient in mFaClients)
            {
                try
                {
                    if(vClient.Connected)
                    {
                        vClient.GetStream().Write(vData, 0, vData.Length);
                        vClient.GetStream().Flush();
                    }
                    else
                    {
                        mLogger.log(string.Format("1 client non connecté {0}", vClient.ToString()), true);
                    }
                }
                catch(Exception ex)
                {
                    mLogger.log(ex.ToString(), true);
                }
            }
            return vOk;
        }

        /// <summary>
        /// Reader years count from 2000: year 15, month 1, day 1, 16:45:35 becomes
        /// "20150101164535". An impossible date, such as month 0, makes the DateTime constructor
        /// throw.
        /// </summary>
        private string timestampToString(ELDENIA_TIME_DATE pDateTime)
        {
            DateTime datetime = new DateTime(2000 + pDateTime.year, pDateTime.month, pDateTime.day, pDateTime.hour, pDateTime.minute, pDateTime.second);
            return datetime.ToString("yyyyMMddHHmmss");
        }

        /// <summary>
        /// Builds the BACKUP reply by appending one backup-form record per ID, or
        /// "#Introuvable:&lt;id&gt;#" when the reader lookup fails. It sends a progress message per
        /// ID as it goes. In stim mode, every ID gets a synthetic record instead. An empty ID list
        /// returns an empty string and sends no progress.
        /// </summary>
        private string footPrintDbBackupString(List<string> pUserIds, TcpClient pTcpClient)
        {
            string vDbBackUpString = "";

            int vCountUserRecord = 0; 

            ELDENIA_USER_RECORD vUserRecord = new ELDENIA_USER_RECORD();
            foreach (string vUserId in pUserIds)
            {
                if (!mStim)
                {
                    bool vOk = mHandKey.getUserRecord(vUserId, ref vUserRecord);

                    if (vOk && vUserRecord != null)
                    {
                        vDbBackUpString += string.Format("{0}", backupUserDataString(vUserRecord));
                    }
                    else
                    {
                        vDbBackUpString += string.Format("#Introuvable:{0}#", vUserId);
                    }
                }
                else
                {
                    stimUserRecord(vUserId, ref vUserRecord);
                    vDbBackUpString += string.Format("{0}", backupUserDataString(vUserRecord));
                }
                vCountUserRecord++;
                TCPUtils.sendString(string.Format("#{0}%#", Math.Floor(vCountUserRecord * 100.0 / pUserIds.Count)), pTcpClient);
            }

            return vDbBackUpString;
        }

        /// <summary>
        /// Fills a stim-mode record with the given ID, threshold 1, time zone sTimeZoneNever and
        /// nine fixed template bytes written through the template pointer.
        /// </summary>
        private unsafe void stimUserRecord(string pUserId, ref ELDENIA_USER_RECORD pUserRecord)
        {
            pUserRecord.pID.SetID(pUserId);
            pUserRecord.rejectThreshold = 1;
            pUserRecord.timeZone = sTimeZoneNever;
            *pUserRecord.pTemplateVector.str = 1;
            *(pUserRecord.pTemplateVector.str + 1) = 10;
            *(pUserRecord.pTemplateVector.str + 2) = 100;
            *(pUserRecord.pTemplateVector.str + 3) = 2;
            *(pUserRecord.pTemplateVector.str + 4) = 20;
            *(pUserRecord.pTemplateVector.str + 5) = 3;
            *(pUserRecord.pTemplateVector.str + 6) = 30;
            *(pUserRecord.pTemplateVector.str + 7) = 4;
            *(pUserRecord.pTemplateVector.str + 8) = 40;
        }

        /// <summary>
        /// Formats a record as "#ID:b0 b1 ... b8:group:threshold:timezone#". It reads nine template
        /// bytes through the pointer and maps the authority level to a finger-group number; an
        /// unmatched level gives 0. The ID goes through Int64.Parse, so "0042" is written as 42 and
        /// a non-numeric ID throws.
        /// </summary>
        private unsafe string backupUserDataString(ELDENIA_USER_RECORD pUserRecord)
        {
            string vTemplate = string.Format("{0} {1} {2} {3} {4} {5} {6} {7} {8}",
                *pUserRecord.pTemplateVector.str,
                *(pUserRecord.pTemplateVector.str + 1),
                *(pUserRecord.pTemplateVector.str + 2),
                *(pUserRecord.pTemplateVector.str + 3),
                *(pUserRecord.pTemplateVector.str + 4),
                *(pUserRecord.pTemplateVector.str + 5),
                *(pUserRecord.pTemplateVector.str + 6),
                *(pUserRecord.pTemplateVector.str + 7),
                *(pUserRecord.pTemplateVector.str + 8));

            int vAuthLevel = 0;
            switch (pUserRecord.authorityLevel)
            {
                case ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_BASIC:
                    vAuthLevel = (int)ELDENIA_FINGER_GROUP.ELDENIA_FINGER_GROUP_STANDARD;
                    break;
                case ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_SYSTEM:
                    vAuthLevel = (int)ELDENIA_FINGER_GROUP.ELDENIA_FINGER_GROUP_LOCK_MGR;
                    break;
                case ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_OPERATOR:
                    vAuthLevel = (int)ELDENIA_FINGER_GROUP.ELDENIA_FINGER_GROUP_SHIFT_MGR;
                    break;
                case ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_DATABASE:
                    vAuthLevel = (int)ELDENIA_FINGER_GROUP.ELDENIA_FINGER_GROUP_MASTER;
                    break;
                case ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_SYS_OPERATOR:
                    vAuthLevel = (int)ELDENIA_FINGER_GROUP.ELDENIA_FINGER_GROUP_GENERAL_MGR;
                    break;
                case ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_ADMIN:
                    vAuthLevel = (int)ELDENIA_FINGER_GROUP.ELDENIA_FINGER_GROUP_ADMIN;
                    break;
            }

            string vUserData = string.Format("#{0}:{1}:{2}:{3}:{4}#", Int64.Parse(pUserRecord.pID.GetID()),vTemplate, vAuthLevel,pUserRecord.rejectThreshold.ToString(),pUserRecord.timeZone.ToString());
            return vUserData;
        }

        /// <summary>
        /// Replaces the reader's user database. It enters idle mode, clears all users, then parses
        /// and writes each line, sending progress per line, and finally exits idle mode. Returns
        /// true only if clearing, every parse attempt, every write and the idle exit succeeded. A
        /// line that stringToUserRecord rejects without throwing, such as an empty trailing line,
        /// is skipped and doesn't change the result.
        /// </summary>
        private bool restoreFootPrintDb(List<string> pFootPrintsDataList, TcpClient pTcpClient)
        {
            bool vOk = false;

            if (mHandKey.enterIdleMode())
            {
                if (mHandKey.clearUserDatabase())
                {
                    vOk = true;
                    // A fixed 20-second pause follows a successful clear, before any record is
                    // written.
                    Thread.Sleep(1000 * 20);
                    mLogger.log("Base nettoyée avec succés.", true);
                    int vCountUserRecord = 0;

                    foreach (string vFootPrintData in pFootPrintsDataList)
                    {
                        ELDENIA_USER_RECORD vUserRecord = new ELDENIA_USER_RECORD();
                        bool vParsed = false;
                        try
                        {
                            // Parse exceptions are caught per line: that line counts as failed,
                            // but the remaining lines are still restored.
                            vParsed = stringToUserRecord(vFootPrintData, ref vUserRecord);
                        }
                        catch (Exception ex)
                        {
                            vOk = false;
                            mLogger.log(string.Format("ECHEC de la lecture de {0}: {1}", vFootPrintData, ex.Message), true);
                        }
                        if (vParsed)
                        {
                            if (mHandKey.putUserRecord(vUserRecord))
                            {
                                mLogger.log(string.Format("Succés du put user record {0}", vUserRecord.pID.GetID()), true);
                            }
                            else
                            {
                                vOk = false;
                                mLogger.log(string.Format("ECHEC du put user record {0}", vUserRecord.pID.GetID()), true);
                            }
                        }
                        vCountUserRecord++;
                        // Progress counts every line, including lines that were skipped or failed.
                        TCPUtils.sendString(string.Format("#{0}%#", Math.Floor(vCountUserRecord * 100.0 / pFootPrintsDataList.Count)), pTcpClient);
                    }

                    if (mHandKey.exitIdleMode())
                    {
                        mLogger.log(string.Format("Sortie du mode idle"), true);
                    }
                    else
                    {
                        mLogger.log(string.Format("Echec de la sortie du mode idle"), true);
                        vOk = false;
                    }
                }
                else
                {
                    mLogger.log("Le nettoyage de la base a échoué.", true);
                }
            }

            return vOk;
        }

        /// <summary>
        /// Parses "ID:template:group:threshold:timezone", the fields backupUserDataString writes
        /// between its '#' marks, into pUserRecord. Returns false unless there are exactly five
        /// fields and nine space-separated template values. ID, threshold, time zone and authority
        /// are set before the template check, so a false result can leave the record partly filled.
        /// Non-numeric or out-of-range numbers throw to the caller.
        /// </summary>
        private unsafe bool stringToUserRecord(string pFootPrintData, ref ELDENIA_USER_RECORD pUserRecord)
        {
            bool vOk = false;
            // ID:TEMP:AUTH:SEULIL:TIMEZONE
            String[] vFootPrintFields = pFootPrintData.Split(':');
            if (vFootPrintFields.Length == 5)
            {
                pUserRecord.pID.SetID(vFootPrintFields[0]);
                pUserRecord.rejectThreshold = UInt16.Parse(vFootPrintFields[3]);
                pUserRecord.timeZone = Byte.Parse(vFootPrintFields[4]);
                byte vAuth = Byte.Parse(vFootPrintFields[2]);

                switch (vAuth)
                {
                    case (byte)ELDENIA_FINGER_GROUP.ELDENIA_FINGER_GROUP_STANDARD:
                        {
                            pUserRecord.authorityLevel = ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_BASIC;
                            break;
                        }
                    case (byte)ELDENIA_FINGER_GROUP.ELDENIA_FINGER_GROUP_LOCK_MGR:
                        {
                            pUserRecord.authorityLevel = ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_SYSTEM;
                            break;
                        }
                    case (byte)ELDENIA_FINGER_GROUP.ELDENIA_FINGER_GROUP_SHIFT_MGR:
                        {
                            pUserRecord.authorityLevel = ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_OPERATOR;
                            break;
                        }
                    case (byte)ELDENIA_FINGER_GROUP.ELDENIA_FINGER_GROUP_MASTER:
                        {
                            pUserRecord.authorityLevel = ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_DATABASE;
                            break;
                        }
                    case (byte)ELDENIA_FINGER_GROUP.ELDENIA_FINGER_GROUP_GENERAL_MGR:
                        {
                            pUserRecord.authorityLevel = ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_SYS_OPERATOR;
                            break;
                        }
                    // The admin group, and any group number without its own case, maps to admin
                    // authority.
                    case (byte)ELDENIA_FINGER_GROUP.ELDENIA_FINGER_GROUP_ADMIN:
                    default:
                        {
                            pUserRecord.authorityLevel = ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_ADMIN;
                            break;
                        }
                }

                String[] vTemplateData = vFootPrintFields[1].Split(' ');
                // Exactly nine values are needed, and each must fit in a byte or Byte.Parse
                // throws.
                if (vTemplateData.Length == 9)
                {
                    *pUserRecord.pTemplateVector.str = Byte.Parse(vTemplateData[0]);
                    *(pUserRecord.pTemplateVector.str + 1) = Byte.Parse(vTemplateData[1]);
                    *(pUserRecord.pTemplateVector.str + 2) = Byte.Parse(vTemplateData[2]);
                    *(pUserRecord.pTemplateVector.str + 3) = Byte.Parse(vTemplateData[3]);
                    *(pUserRecord.pTemplateVector.str + 4) = Byte.Parse(vTemplateData[4]);
                    *(pUserRecord.pTemplateVector.str + 5) = Byte.Parse(vTemplateData[5]);
                    *(pUserRecord.pTemplateVector.str + 6) = Byte.Parse(vTemplateData[6]);
                    *(pUserRecord.pTemplateVector.str + 7) = Byte.Parse(vTemplateData[7]);
                    *(pUserRecord.pTemplateVector.str + 8) = Byte.Parse(vTemplateData[8]);
                    vOk = true;
                }
            }
            return vOk;
        }
    }
}
