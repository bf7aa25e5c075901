/*
 * Fills HandkeyClientParams from switch and value pairs on the command line, prints what isValid
 * rejects and exits with 1, and otherwise runs a HandkeyClient in the chosen mode and returns 0.
 */
using System;
using HandkeyClient;

namespace handkeyclientcmd
{
    class Program
    {
        /// <summary>
        /// Each switch of HandkeyClientParams is followed by its value, in any order.
        /// </summary>
        static int Main(string[] args)
        {
            HandkeyClientParams vParams = new HandkeyClientParams();
            // Each argument is read as a switch with the next one as its value, so pairs may come
            // in any order, a lone final switch is dropped and unknown switches are skipped.
            for (int vI = 0; vI < args.Length - 1; vI++)
            {
                string val = args[vI + 1];
                switch (args[vI])
                {
                    // The Parse calls throw on a malformed or out-of-range value, such as a byte
                    // above 255, so such input ends Main before isValid runs.
                    case HandkeyClientParams.sKeyReaderAddress: vParams.readerAddress = byte.Parse(val); break;
                    case HandkeyClientParams.sKeyHostIp: vParams.hostIp = val; break;
                    case HandkeyClientParams.sKeyHostPort: vParams.hostPort = UInt16.Parse(val); break;
                    case HandkeyClientParams.sKeyFaIp: vParams.faIp = val; break;
                    case HandkeyClientParams.sKeyFaPort: vParams.faPort = UInt16.Parse(val); break;
                    case HandkeyClientParams.sKeyPushMode: vParams.pushMode = bool.Parse(val); break;
                    case HandkeyClientParams.sKeyRunMode: vParams.runMode = val; break;
                    case HandkeyClientParams.sKeyMainLoopTemp: vParams.mainLoopTemp = UInt16.Parse(val); break;
                }
            }

            string vErrors = "";
            if (!vParams.isValid(ref vErrors))
            {
                Console.Write(vErrors);
                return 1;
            }

            HandkeyClient vClient = new HandkeyClient(vParams);
            // Test mode only runs the tests; stim mode calls activateStim and then the same run as
            // exec.
            if (vParams.runMode == HandkeyClientParams.sKeyRunModeTest)
            {
                vClient.runTests();
            }
            else
            {
                if (vParams.runMode == HandkeyClientParams.sKeyRunModeStim)
                {
                    vClient.activateStim();
                }
                vClient.run();
            }
            return 0;
        }
    }
}
