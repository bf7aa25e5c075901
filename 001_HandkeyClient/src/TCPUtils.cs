/*
 * Writes a string's UTF-8 bytes to a TCP client's stream and flushes it, adding no length prefix
 * or terminator.
 */
using System;
using System.Text;
using System.Net.Sockets;

namespace HandkeyClient
{
    public class TCPUtils
    {
        public static void sendString(String pString, TcpClient pTcpClient)
        {
            Byte[] sendBytes = Encoding.UTF8.GetBytes(pString);
            pTcpClient.GetStream().Write(sendBytes, 0, sendBytes.Length);
            pTcpClient.GetStream().Flush();
        }
    }
}
