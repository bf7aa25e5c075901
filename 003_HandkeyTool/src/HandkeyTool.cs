/*
 * Reads a command and connection options from the command line and runs one operation against a
 * hand-key reader through HandkeyImpl: read, add, update or delete a user record, or read or set
 * the reader's clock. Main parses the key/value options into a HandkeyToolsParams, validates them,
 * then dispatches on args[0]. For the user commands the payload is args[1]. Each operation builds
 * its own HandkeyImpl, connects through initConnexion's retry loop, works on the reader and
 * disconnects only when the connection succeeded. User records travel as text in the
 * colon-separated form id:template:authority:threshold:tz, which stringToUserRecord parses and
 * userDataToString prints.
 */
using System;
using HandkeyClient;

namespace HandkeyTool
{
    class HandKeyTool
    {
        /// <summary>
        /// A single logger shared by Main, the parser and every operation, and passed to each
        /// HandkeyImpl they create.
        /// </summary>
        static ConsoleLogger mLogger = new ConsoleLogger();

        /// <summary>
        /// Treats every argument as a possible key, with the argument after it as its value, so the
        /// options can appear in any order after the command and payload. For example, "-getUser 42
        /// -readerAddr 1 ..." checks "-getUser"/"42", then "42"/"-readerAddr", then
        /// "-readerAddr"/"1", and only the three known keys match. Unknown keys are ignored, a
        /// repeated key keeps its last value, and a key given as the last argument has no value and
        /// is never read.
        /// </summary>
        static bool analyseArguments(string[] args, ref HandkeyToolsParams pParams)
        {
            bool ret = true;

            // Stops one short of the end so that args[vI+1] stays in range.
            for(int vI = 0; vI < args.Length - 1; vI++)
            {
                string arg = args[vI];
                string val = args[vI+1];

                switch(arg)
                {
                    // The text is not checked here; isValid rejects anything IPAddress cannot
                    // parse.
                    case "-hostIp":
                        pParams.hostIp = val;
                        mLogger.log(string.Format("{0}/{1}\n",arg,val),true);
                        
                        break;
                    case "-hostPort":
                        // Text that is not a port from 1 to 65535 leaves 0, which isValid rejects.
                        // byte.Parse below throws on a reader address above 255.
                        UInt16 vPort;
                        pParams.hostPort = UInt16.TryParse(val, out vPort) ? vPort : (UInt16)0;
                        mLogger.log(string.Format("{0}/{1}\n", arg, val), true);
                        
                        break;
                    case "-readerAddr":
                        // isValid does not check the reader address, so without -readerAddr the
                        // params object keeps the value it was constructed with.
                        pParams.readerAddress = byte.Parse(val);
                        mLogger.log(string.Format("{0}/{1}\n", arg, val), true);
                        
                        break;

                }
            }
                       
            return ret;
        }

        static int Main(string[] args)
        {
            int ret = 0;

            mLogger.log(string.Format("HandKeyTool\n"), true);

            // Needs a command and at least one more argument; with one argument or none, only the
            // help text is shown.
            if(args.Length > 1)
            {
                HandkeyToolsParams vParams = new HandkeyToolsParams();
                analyseArguments(args, ref vParams);

                string vErrors = "";

                // Only hostIp and hostPort are validated, and the detailed text collected in
                // vErrors is not printed, only a general message.
                if(vParams.isValid(ref vErrors))
                {
                    switch (args[0])
                    {
                        case "-getUser":
                            // Eight arguments means the command, the payload in args[1] and three
                            // key/value pairs; only the count is checked, not which keys were
                            // given.
                            if (args.Length < 8)
                            {
                                mLogger.log("Trop peu d'arguments\n", true);
                                displayHelp();
                                break;
                            }

                            // A false result covers both a connection that failed after all
                            // retries and a user that was not found; both print the help text.
                            if(!getUser(args[1], vParams))
                            {
                                mLogger.log("La commande a échouée\n", true);
                                displayHelp();
                            }

                            break;

                        case "-addUser":

                            if (args.Length < 8)
                            {
                                mLogger.log("Trop peu d'arguments\n", true);
                                displayHelp();
                                break;
                            }

                            if (!addUser(args[1], vParams))
                            {
                                mLogger.log("La commande a échouée\n", true);
                                displayHelp();
                            }

                            break;

                        case "-updateUser":
                            if (args.Length < 8)
                            {
                                mLogger.log("Trop peu d'arguments\n", true);
                                displayHelp();
                                break;
                            }
                            
                            if (!updateUser(args[1], vParams))
                            {
                                mLogger.log("La commande a échouée\n", true);
                                displayHelp();
                            }

                            break;

                        case "-deleteUser":

                            if (args.Length < 8)
                            {
                                mLogger.log("Trop peu d'arguments\n", true);
                                displayHelp();
                                break;
                            }

                            if (!deleteUser(args[1], vParams))
                            {
                                mLogger.log("La commande a échouée\n", true);
                                displayHelp();
                            }
                    

                            break;


                        // The date commands have no payload and no argument-count check beyond
                        // Main's first test, and the boolean each call returns is not used.
                        case "-getDateTime":
                             mLogger.log("GetDateTime", true);
                             getDateTime(vParams);
                            break;

                        case "-updateDateTime":
                             mLogger.log("updateDateTime", true);

                             updateDateTime(vParams);

                            break;


                        default:

                            mLogger.log("Commande inconnue\n", true);
                            displayHelp();
                        break;
                    }
                }
                else
                {
                    mLogger.log("Paramétres de connexion invalides\n", true);
                    displayHelp();
                }
            }
            else
            {
                mLogger.log("Trop peu d'arguments\n", true);
                displayHelp();
            }
            return ret;
        }

        /// <summary>
        /// Prints the usage text, including the colon-separated user format that stringToUserRecord
        /// reads and userDataToString prints, with '-' marking a field to leave unchanged.
        /// </summary>
        static void displayHelp()
        {
            mLogger.log("Syntaxe:\n" +
"HandkeyTool -commande args\n" +
"HandkeyTool -getUser id -readerAddr [0-256] -hostIp IP -hostPort port\n" +
"HandkeyTool -addUser id:template:authority:threshold:tz -readerAddr [0-256] -hostIp IP -hostPort port\n"+
"HandkeyTool -updateUser id:template:authority:threshold:tz -readerAddr [0-256] -hostIp IP -hostPort port\n"+
"HandkeyTool -getDateTime -readerAddr [0-256] -hostIp IP -hostPort port\n"+
"HandkeyTool -updateDateTime -readerAddr [0-256] -hostIp IP -hostPort port\n" +
"Pour la derniére commande template, authority et threshold doivent être positionné à - pour ne pas être modifié\n" +
"Domaines de validite:\n"+
"id: identifiant: 10 chiffres max ex 00000000\n"+
"template: signature de l'empreinte: 9*3 chiffres le dernier pouvant se limiter à moins\n"+
"authority: chiffre de 1 à 5 (0=ELDENIA_AUTHORITY_NONE,1=ELDENIA_AUTHORITY_SERVICE,2=ELDENIA_AUTHORITY_SETUP,3=ELDENIA_AUTHORITY_MANAGEMENT,4=ELDENIA_AUTHORITY_ENROLLMENT,5=ELDENIA_AUTHORITY_SECURITY)\n"+
"threshold: nombre 0 pour utiliser le paramétre du lecture, sinon 30 à 250 avec 30 la tolérence la plus faible, 250 la tolérence la plus forte\n"+
"tz: time zone avec 0=toujours,61=jamais et les autres valeurs dépendence de la configuration du lecteur\n", true);
        }

        /// <summary>
        /// Returns true only when the connection succeeds and the reader returns a record for pId;
        /// disconnectFromHost runs only after a successful connection.
        /// </summary>
        static bool getUser(string pId,HandkeyToolsParams pParams )
        {
            bool vRet = false;

            HandkeyImpl vInterfaceHandKey = new HandkeyImpl(mLogger, pParams);

            
            if (initConnexion(ref vInterfaceHandKey))
            {
                // getUserRecord fills this in place through ref.
                DalnoVan.RdrAccess.ELDENIA_USER_RECORD vUserRecord = new DalnoVan.RdrAccess.ELDENIA_USER_RECORD();

               if(vInterfaceHandKey.getUserRecord(pId,ref vUserRecord))
               {
                   string vUserData = userDataToString(vUserRecord);
                   mLogger.log(string.Format("id:template:authprity:threshold:tz {0}", vUserData), true);
                   vRet = true;
               }
               else
               {
                   mLogger.log(string.Format("Utilisateur {0} introuvable", pId), true);
               }

              vInterfaceHandKey.disconnectFromHost();
             
            }

            return vRet;
        }

        /// <summary>
        /// Uses the same connect, act, disconnect pattern as getUser; any false from deleteUser is
        /// reported as an unknown user, whatever the reader's reason.
        /// </summary>
        static bool deleteUser(string pId, HandkeyToolsParams pParams)
        {
            bool vRet = false;

            HandkeyImpl vInterfaceHandKey = new HandkeyImpl(mLogger, pParams);


            if (initConnexion(ref vInterfaceHandKey))
            {
                if (vInterfaceHandKey.deleteUser(pId))
                {
                    mLogger.log(string.Format("Utilisateur {0} Supprimé", pId), true);
                    vRet = true;
                }
                else
                {
                    mLogger.log(string.Format("Utilisateur {0} introuvable", pId), true);
                    vRet = false;
                }

                vInterfaceHandKey.disconnectFromHost();

            }

            return vRet;
        }

        static bool getDateTime(HandkeyToolsParams pParams)
        {
            bool vRet = false;

            HandkeyImpl vInterfaceHandKey = new HandkeyImpl(mLogger, pParams);


            if (initConnexion(ref vInterfaceHandKey))
            {
                // The year is printed as the stored value plus 2000, so a stored 24 prints as
                // 2024; the other fields print without padding, as in 9:5:3.
                DalnoVan.RdrAccess.ELDENIA_TIME_DATE vDate = vInterfaceHandKey.getDateTime();

                mLogger.log(string.Format("Succés au get du temps {0}/{1}/{2} {3}:{4}:{5}", 
                    vDate.year + 2000,vDate.month,vDate.day,
                    vDate.hour,vDate.minute,vDate.second), true);

                vInterfaceHandKey.disconnectFromHost();
            }

            return vRet;
        }

        static bool updateDateTime(HandkeyToolsParams pParams)
        {
            bool vRet = false;

            HandkeyImpl vInterfaceHandKey = new HandkeyImpl(mLogger, pParams);


            if (initConnexion(ref vInterfaceHandKey))
            {
                // Sends the local clock time; DateTime.Now is read again for each log message, so
                // the logged time can differ slightly from the value sent.
                if (vInterfaceHandKey.putDateTime(DateTime.Now))
                {
                    mLogger.log(string.Format("Succés au get du temps {0}",DateTime.Now.ToString()), true);
                }
                else
                {
                    mLogger.log(string.Format("Echec au set du temps {0}", DateTime.Now.ToString()), true);
                }

                vInterfaceHandKey.disconnectFromHost();
            }

            return vRet;
        }


        /// <summary>
        /// Parses the footprint into a fresh record, so any field marked '-' keeps the record's
        /// default. The record is sent only when parsing succeeds and the ID is valid, and parsing
        /// needs at least one of template, authority, threshold or tz to be given.
        /// </summary>
        static bool addUser(string pFootPrint, HandkeyToolsParams pParams)
        {
            bool vRet = false;

            HandkeyImpl vInterfaceHandKey = new HandkeyImpl(mLogger, pParams);
        
            
            if (initConnexion(ref vInterfaceHandKey))
            {
                DalnoVan.RdrAccess.ELDENIA_USER_RECORD vUserRecord = new DalnoVan.RdrAccess.ELDENIA_USER_RECORD();

                if(stringToUserRecord(pFootPrint, ref vUserRecord))
                {
                    // Checked on its own because stringToUserRecord silently ignores an ID that
                    // SetID rejects.
                    if (vUserRecord.pID.IsValid())
                    {
                        if (vInterfaceHandKey.putUserRecord(vUserRecord))
                        {
                            vRet = true;
                            mLogger.log(string.Format("Succés à l'ajout des données pour {0}", vUserRecord.pID.GetID()), true);
                        }
                        else
                        {
                            mLogger.log(string.Format("Echec à l'ajout données pour {0}", vUserRecord.pID.GetID()), true);
                        }
                    }
                    else
                        mLogger.log(string.Format("Identifiant invalide"), true);
                }
                else
                    mLogger.log(string.Format("Données à ajouter invalides"), true);

                vInterfaceHandKey.disconnectFromHost();
            }
            
            return vRet;
        }

        /// <summary>
        /// Read-modify-write: the footprint is parsed once to get the ID, then the reader's current
        /// record overwrites vUserRecord, then the footprint is parsed again so that only the
        /// fields not marked '-' replace the stored ones. Without the second parse the new values
        /// would be lost, because getUserRecord overwrites them.
        /// </summary>
        static bool updateUser(string pFootPrint, HandkeyToolsParams pParams)
        {
            bool vRet = false;

            HandkeyImpl vInterfaceHandKey = new HandkeyImpl(mLogger, pParams);
 
            
            if (initConnexion(ref vInterfaceHandKey))
            {
                DalnoVan.RdrAccess.ELDENIA_USER_RECORD vUserRecord = new DalnoVan.RdrAccess.ELDENIA_USER_RECORD();

                if (stringToUserRecord(pFootPrint, ref vUserRecord))
                {
                    if (vUserRecord.pID.IsValid())
                    {
                        if (vInterfaceHandKey.getUserRecord(vUserRecord.pID.GetID(), ref vUserRecord))
                        {
                            string vUserInitialData = userDataToString(vUserRecord);
                            mLogger.log(string.Format("Données initiales (id:template:authprity:threshold:tz) : {0}", vUserInitialData), true);

                            // The second parse runs on the fetched record. For example, the
                            // footprint 42:-:3:-:- changes only the authority, to
                            // ELDENIA_AUTHORITY_MANAGEMENT, and keeps the stored template,
                            // threshold and tz.
                            if (stringToUserRecord(pFootPrint, ref vUserRecord))
                            {
                                if (vInterfaceHandKey.putUserRecord(vUserRecord))
                                {
                                    string vUserDataUpdated = userDataToString(vUserRecord);
                                    vRet = true;
                                    mLogger.log(string.Format("Succés à la mise à jour des données pour {0}", vUserDataUpdated), true);
                                }
                                else
                                    mLogger.log(string.Format("Echec à la mise à jour des données pour {0}", vUserRecord.pID.GetID()), true);
                            }
                        }
                        else
                            mLogger.log(string.Format("Echec à l'obtention des données utilisatuer"),true);
                    }
                    else
                        mLogger.log(string.Format("Identifiant invalide"), true);
                }
                else
                    mLogger.log(string.Format("Données de mise à jour invalides"), true);

                vInterfaceHandKey.disconnectFromHost();
            }
            
            return vRet;
        }

        /// <summary>
        /// connectHost is called before the counter is checked, so the loop makes up to six
        /// attempts with five 250 ms pauses (about 1.25 s) between them, and returns the result of
        /// the last attempt.
        /// </summary>
        static bool initConnexion(ref HandkeyImpl pInterfaceHandKey)
        {
            bool vRet = false;

            int vNbTry = 0;
            
            while((vRet = pInterfaceHandKey.connectHost()) == false && vNbTry < 5)
            {
                System.Threading.Thread.Sleep(250);
                vNbTry++;
            }

            return vRet;
        }

        /// <summary>
        /// Formats a record as #id:template:authority:threshold:tz#. Inside the # marks the layout
        /// matches what stringToUserRecord reads, with the template as nine space-separated values;
        /// the unsafe context allows indexing the template buffer.
        /// </summary>
        static unsafe string userDataToString(DalnoVan.RdrAccess.ELDENIA_USER_RECORD pUserRecord)
        {
            string templateStr = string.Format("{0} {1} {2} {3} {4} {5} {6} {7} {8}", pUserRecord.pTemplateVector.str[0],
                                                                                     pUserRecord.pTemplateVector.str[1],
                                                                                     pUserRecord.pTemplateVector.str[2],
                                                                                     pUserRecord.pTemplateVector.str[3],
                                                                                     pUserRecord.pTemplateVector.str[4],
                                                                                     pUserRecord.pTemplateVector.str[5],
                                                                                     pUserRecord.pTemplateVector.str[6],
                                                                                     pUserRecord.pTemplateVector.str[7],
                                                                                     pUserRecord.pTemplateVector.str[8]);

            // Maps the enum back to the 0 to 5 numbering that stringToUserRecord accepts; a level
            // not listed here leaves 0.
            int vAuthorityIndex = 0;
            switch(pUserRecord.authorityLevel)
            {
                case DalnoVan.RdrAccess.ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_NONE:
                    vAuthorityIndex = 0;
                    break;
                
                case DalnoVan.RdrAccess.ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_SERVICE:
                    vAuthorityIndex = 1;
                    break;

                case DalnoVan.RdrAccess.ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_SETUP:
                    vAuthorityIndex = 2;
                    break;

                case DalnoVan.RdrAccess.ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_MANAGEMENT:
                    vAuthorityIndex = 3;
                    break;

                case DalnoVan.RdrAccess.ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_ENROLLMENT:
                    vAuthorityIndex = 4;
                    break;

                case DalnoVan.RdrAccess.ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_SECURITY:
                    vAuthorityIndex = 5;
                    break;

            }

            
            // long.Parse drops leading zeros, so ID "0000012345" prints as 12345, and an ID that is
            // not purely digits throws here.
            string userRecord = string.Format("#{0}:{1}:{2}:{3}:{4}#",long.Parse(pUserRecord.pID.GetID()),
                                                                 templateStr,
                                                                 vAuthorityIndex,
                                                                 pUserRecord.rejectThreshold.ToString(),
                                                                 pUserRecord.timeZone.ToString());
               
            return userRecord;
        }

        /// <summary>
        /// Fills pUserRecord from the five colon-separated fields and skips any field that starts
        /// with '-', so the record keeps its current value there; updateUser relies on this to
        /// change only some fields. The result is true only if at least one of template, authority,
        /// threshold or tz was written, so 42:-:-:-:- returns false. A parse failure returns false
        /// at once but leaves any fields already written in the record.
        /// </summary>
        static unsafe bool stringToUserRecord(string pFootPrintData, ref DalnoVan.RdrAccess.ELDENIA_USER_RECORD pUserRecord)
        {
            bool vRet = false;
            string[] vArgs = pFootPrintData.Split(':');

            // Any other count, including a template that contains a colon, returns false without
            // changing the record.
            if (vArgs.Length == 5)
            {
                if (!vArgs[0].StartsWith("-"))
                {
                    // If SetID throws, the exception is ignored and the previous ID stays; callers
                    // check pID.IsValid afterwards. Setting the ID does not make the result true
                    // on its own.
                    try
                    {
                        pUserRecord.pID.SetID(vArgs[0]);
                    }
                    catch (Exception e)
                    {

                    }
                }


                // Each optional field that parses sets the result to true; a threshold, tz,
                // authority or template value that does not parse returns false at once.
                if (!vArgs[3].StartsWith("-"))
                {
                    
                    try
                    {
                        // Accepts any number from 0 to 65535; the 0 or 30 to 250 range given in
                        // the help text is not checked here.
                        pUserRecord.rejectThreshold = UInt16.Parse(vArgs[3]);
                        vRet = true;
                    }
                    catch(Exception e)
                    {
                        return false;
                    }
                }

                if (!vArgs[4].StartsWith("-"))
                {
                    try
                    {
                        // Text outside 0 to 255 throws, and the method returns false.
                        pUserRecord.timeZone = byte.Parse(vArgs[4]);
                        vRet = true;
                    }
                    catch (Exception e)
                    {
                        return false;
                    }
                }

                // Text that is not a number from 0 to 255 makes the result false.
                if (!vArgs[2].StartsWith("-"))
                {
                    byte vAuthority;
                    if (!byte.TryParse(vArgs[2], out vAuthority))
                    {
                        return false;
                    }
                    switch (vAuthority)
                    {
                        case 0:
                            pUserRecord.authorityLevel = DalnoVan.RdrAccess.ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_NONE;
                            break;
                        case 1:
                            pUserRecord.authorityLevel = DalnoVan.RdrAccess.ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_SERVICE;
                            break;
                        case 2:
                            pUserRecord.authorityLevel = DalnoVan.RdrAccess.ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_SETUP;
                            break;
                        case 3:
                            pUserRecord.authorityLevel = DalnoVan.RdrAccess.ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_MANAGEMENT;
                            break;
                        case 4:
                            pUserRecord.authorityLevel = DalnoVan.RdrAccess.ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_ENROLLMENT;
                            break;
                        case 5:
                            pUserRecord.authorityLevel = DalnoVan.RdrAccess.ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_SECURITY;
                            break;
                        // Numbers 6 to 255 fall back to the lowest level, ELDENIA_AUTHORITY_NONE, and
                        // do not fail.
                        default:
                            pUserRecord.authorityLevel = DalnoVan.RdrAccess.ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_NONE;
                            break;

                    }
                    vRet = true;
                }

                //Interprétation de template
                string[] vTemplate = vArgs[1].Split(' ');
                // The template is applied only when it has exactly nine space-separated values,
                // each from 0 to 255. Any other count leaves the stored template as it was, and a
                // value out of that range makes the result false.
                if (!vArgs[1].StartsWith("-") && vTemplate.Length == 9)
                {
                    // Every value is checked before any is stored, so one bad entry leaves the
                    // whole template untouched. The values are split on single spaces, so two
                    // spaces in a row add an empty entry, the count is no longer nine, and the
                    // template is skipped. "1 2 3 4 5 6 7 8 9" fills str[0] to str[8].
                    if (!Array.TrueForAll(vTemplate, v => byte.TryParse(v, out _)))
                    {
                        return false;
                    }
                    pUserRecord.pTemplateVector.str[0] = byte.Parse(vTemplate[0]);
                    pUserRecord.pTemplateVector.str[1] = byte.Parse(vTemplate[1]);
                    pUserRecord.pTemplateVector.str[2] = byte.Parse(vTemplate[2]);
                    pUserRecord.pTemplateVector.str[3] = byte.Parse(vTemplate[3]);
                    pUserRecord.pTemplateVector.str[4] = byte.Parse(vTemplate[4]);
                    pUserRecord.pTemplateVector.str[5] = byte.Parse(vTemplate[5]);
                    pUserRecord.pTemplateVector.str[6] = byte.Parse(vTemplate[6]);
                    pUserRecord.pTemplateVector.str[7] = byte.Parse(vTemplate[7]);
                    pUserRecord.pTemplateVector.str[8] = byte.Parse(vTemplate[8]);
                    vRet = true;

                }
            }
               
            return vRet;
        }
    }
}
