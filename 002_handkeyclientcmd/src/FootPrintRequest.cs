using System.Diagnostics;
using System.Net.Sockets;

namespace handkeyclientcmd
{
    /// <summary>
    /// A front end's REQUEST for one user's record, answered within mTimeout milliseconds of its
    /// creation.
    /// </summary>
    class FootPrintRequest
    {
        public string mId;
        public int mTimeout;
        public Stopwatch mElapsed;
        public TcpClient mSender;

        public FootPrintRequest(string pId, int pTimeout, TcpClient pSender)
        {
            mId = pId;
            mTimeout = pTimeout;
            mSender = pSender;
            mElapsed = Stopwatch.StartNew();
        }
    }
}
