using System.Text;

namespace DalnoVan.RdrAccess
{
    /// <summary>
    /// A reader at one address of a network. A command answered "OK" gives its fields; any other
    /// answer is kept as the data error, and no answer sets a winsock error.
    /// </summary>
    public class CEldeniaReader : CEldeniaErrorBase
    {
        internal CEldeniaNetwork m_network;
        private byte m_address;
        private string m_dataError = "";

        /// <summary>
        /// Returns the address the reader had before.
        /// </summary>
        public byte SetAddress(byte address)
        {
            byte old = m_address;
            m_address = address;
            return old;
        }

        public int IsConnected()
        {
            return m_network != null && m_network.IsConnected() ? 1 : 0;
        }

        public string GetName()
        {
            return "Reader " + m_address;
        }

        public string GetDataError()
        {
            return m_dataError;
        }

        public void Dispose()
        {
            if (m_network != null)
            {
                m_network.Detach(this);
            }
        }

        /// <summary>
        /// Two digits a byte, high nibble first.
        /// </summary>
        public static unsafe string BCDtoString(byte* pBCD, int n)
        {
            StringBuilder text = new StringBuilder();
            for (int i = 0; i < n; i++)
            {
                text.Append("0123456789ABCDEF"[pBCD[i] >> 4]);
                text.Append("0123456789ABCDEF"[pBCD[i] & 15]);
            }
            return text.ToString();
        }

        /// <summary>
        /// Returns the fields of the answer, or null when the command failed.
        /// </summary>
        protected string[] Command(string command)
        {
            ClearError();
            string answer = m_network == null ? null : m_network.Send(m_address, command);
            if (answer == null)
            {
                _SetError("CEldeniaReader.cs", 0, ELDENIA_ERROR.ELDENIA_ERROR_WINSOCK);
                return null;
            }
            if (answer != "OK" && !answer.StartsWith("OK "))
            {
                m_dataError = answer;
                return null;
            }
            m_dataError = "";
            return answer.Length > 3 ? answer.Substring(3).Split(' ') : new string[0];
        }
    }
}
