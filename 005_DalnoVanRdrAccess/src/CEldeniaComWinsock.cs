using System;
using System.IO;
using System.Net.Sockets;
using System.Text;

namespace DalnoVan.RdrAccess
{
    /// <summary>
    /// TCP link to the readers of one network: each request is one line of text and each answer
    /// one line back. A failed connect, send or answer closes the link and sets a winsock error.
    /// </summary>
    public class CEldeniaComWinsock : CEldeniaErrorBase
    {
        private string m_host;
        private int m_port;
        private int m_timeout = 2500;
        private TcpClient m_client;
        private StreamReader m_reader;
        private StreamWriter m_writer;
        private ConnectionState m_state = ConnectionState.CONNECTION_NOT_ATTEMPTED;

        /// <summary>
        /// Milliseconds to wait for the connection and for each answer.
        /// </summary>
        public void LibSetConnectTimeout(int timeout)
        {
            m_timeout = timeout;
        }

        public void SetHost(string host)
        {
            m_host = host;
        }

        public void SetPortA(int port)
        {
            m_port = port;
        }

        public int Connect(string host)
        {
            SetHost(host);
            return Connect();
        }

        public int Connect()
        {
            Disconnect();
            ClearError();
            try
            {
                m_client = new TcpClient();
                if (!m_client.ConnectAsync(m_host, m_port).Wait(m_timeout))
                {
                    throw new TimeoutException();
                }
                m_client.ReceiveTimeout = m_timeout;
                m_reader = new StreamReader(m_client.GetStream(), Encoding.ASCII);
                m_writer = new StreamWriter(m_client.GetStream(), Encoding.ASCII);
                m_writer.NewLine = "\n";
                m_writer.AutoFlush = true;
                m_state = ConnectionState.CONNECTION_CONNECTED;
                return 1;
            }
            catch (Exception)
            {
                Fail();
                return 0;
            }
        }

        public int IsConnected()
        {
            return m_client != null ? 1 : 0;
        }

        public int Disconnect()
        {
            if (m_client == null)
            {
                return 0;
            }
            m_client.Close();
            m_client = null;
            m_state = ConnectionState.CONNECTION_NOT_ATTEMPTED;
            return 1;
        }

        public ConnectionState GetConnectionState()
        {
            return m_state;
        }

        public void Dispose()
        {
            Disconnect();
        }

        /// <summary>
        /// Sends one request line and returns the answer line, or null when the link fails.
        /// </summary>
        internal string Transact(string request)
        {
            if (m_client != null)
            {
                try
                {
                    m_writer.WriteLine(request);
                    string answer = m_reader.ReadLine();
                    if (answer != null)
                    {
                        return answer;
                    }
                }
                catch (Exception)
                {
                }
                Fail();
            }
            return null;
        }

        private void Fail()
        {
            Disconnect();
            m_state = ConnectionState.CONNECTION_NOT_REACHABLE;
            _SetError("CEldeniaComWinsock.cs", 0, ELDENIA_ERROR.ELDENIA_ERROR_WINSOCK);
        }
    }
}
