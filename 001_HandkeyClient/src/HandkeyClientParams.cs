/*
 * Holds connection and run settings, with defaults set in the constructor: loopback addresses for
 * both peers, ports 3001 and 3002, reader address 0, run mode test, mainLoopTemp 500 and push mode
 * off. isValid checks the two IP strings, the two ports and the run mode, and it reports every
 * failure rather than stopping at the first.
 */
using System;
using System.Net;

namespace HandkeyClient
{
    public class HandkeyClientParams
    {
        /// <summary>
        /// Key strings, followed by the three runMode values that isValid accepts.
        /// </summary>
        public const string sKeyReaderAddress = "-readerAddr";
        public const string sKeyHostIp = "-hostIp";
        public const string sKeyHostPort = "-hostPort";
        public const string sKeyFaIp = "-faIp";
        public const string sKeyFaPort = "-faPort";
        public const string sKeyPushMode = "-pushMode";
        public const string sKeyRunMode = "-runMode";
        public const string sKeyMainLoopTemp = "-loopTemp";

        public const string sKeyRunModeExec = "exec";
        public const string sKeyRunModeTest = "test";
        public const string sKeyRunModeStim = "stim";

        public byte readerAddress { get; set; }

        // logiciel Host
        public string hostIp { get; set; }

        // logiciel Frontal d'acces
        public string faIp { get; set; }

        public UInt16 hostPort { get; set; }

        public UInt16 faPort { get; set; }

        public bool pushMode { get; set; }

        public string runMode { get; set; }

        // Temporisation de la main loop
        public UInt16 mainLoopTemp { get; set; }

        public HandkeyClientParams()
        {
            pushMode = false;
            hostIp = "127.0.0.1";
            faIp = "127.0.0.1";
            hostPort = 3001;
            faPort = 3002;
            readerAddress = 0;
            runMode = sKeyRunModeTest; // test, exec
            mainLoopTemp = 500;
        }

        /// <summary>
        /// Each failed check appends one line to errors, which is passed by ref, so messages are
        /// added to whatever the caller already holds; a null string acts as empty under
        /// concatenation. Example: hostIp "abc" with runMode "run" appends two lines and returns
        /// false.
        /// </summary>
        public virtual bool isValid(ref String errors)
        {
            bool _isOk = true;
            IPAddress _ip;
            // TryParse accepts only literal IPv4 or IPv6 addresses, so a host name fails here.
            if (!IPAddress.TryParse(hostIp, out _ip))
            {
                errors += "Paramétre invalide: hostIp\n";
                _isOk = false;
            }

            if (!IPAddress.TryParse(faIp, out _ip))
            {
                errors += "Paramétre invalide: faIp\n";
                _isOk = false;
            }

            // The ports are unsigned, so this check rejects only 0.
            if (hostPort <= 0)
            {
                errors += "Paramétre invalide: hostPort\n";
                _isOk = false;
            }

            if (faPort <= 0)
            {
                errors += "Paramétre invalide: faPort\n";
                _isOk = false;
            }

            // The match is exact and case-sensitive, so "Exec" is rejected.
            if (runMode != sKeyRunModeTest && runMode != sKeyRunModeExec && runMode != sKeyRunModeStim)
            {
                errors += "Paramétre invalide: runMode (exec, test ou stim attendus)\n";
                _isOk = false;
            }

            return _isOk;
        }
    }
}
