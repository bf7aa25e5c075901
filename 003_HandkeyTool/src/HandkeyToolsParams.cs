/*
 * Holds the tool's connection settings and adds a check that the host IP parses as an IP address
 * and that the port is above zero.
 */
using System.Net;
using HandkeyClient;


namespace HandkeyTool
{
    class HandkeyToolsParams:HandkeyClientParams
    {
        public HandkeyToolsParams():base()
        {

        }

        /// <summary>
        /// Appends one message per failed check to errors, so several problems can be reported
        /// together; readerAddress is not checked.
        /// </summary>
        public override bool isValid(ref string errors)
        {
            bool vRet = true;
            IPAddress vAddress;
            if (!IPAddress.TryParse(this.hostIp,out vAddress))
            {
                errors+="Paramétre invalide: hostIp\n";
                vRet = false;
            }

            if (this.hostPort <= 0)
            {
                errors += "Paramétre invalide: hostPort\n";
                vRet = false;
            }

            return vRet;

        }

    }
}
