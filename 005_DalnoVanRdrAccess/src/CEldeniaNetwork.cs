namespace DalnoVan.RdrAccess
{
    /// <summary>
    /// The readers attached to one link; each request carries the address of its reader.
    /// </summary>
    public class CEldeniaNetwork
    {
        private CEldeniaComWinsock m_com;

        public void Attach(CEldeniaReader reader)
        {
            reader.m_network = this;
        }

        public void Detach(CEldeniaReader reader)
        {
            if (reader.m_network == this)
            {
                reader.m_network = null;
            }
        }

        /// <summary>
        /// Null leaves the network without a link.
        /// </summary>
        public void SetCom(CEldeniaComWinsock com)
        {
            m_com = com;
        }

        public void Dispose()
        {
            m_com = null;
        }

        internal bool IsConnected()
        {
            return m_com != null && m_com.IsConnected() == 1;
        }

        internal string Send(byte address, string command)
        {
            return m_com == null ? null : m_com.Transact(address + " " + command);
        }
    }
}
