using System.Collections.Generic;

namespace DalnoVan.RdrAccess
{
    /// <summary>
    /// The users of one bank of the reader's database, read once each through the iterator.
    /// </summary>
    public class CEldeniaDataBank
    {
        public int count;
        internal List<ELDENIA_USER_RECORD> users = new List<ELDENIA_USER_RECORD>();
        private int m_current;

        public void ResetUserIterator(ELDENIA_FAMILY family)
        {
            m_current = 0;
        }

        public bool HasNextUser()
        {
            return m_current < users.Count;
        }

        /// <summary>
        /// Returns the current user and moves on to the next.
        /// </summary>
        public ELDENIA_USER_RECORD GetCurrentBasicUser()
        {
            return users[m_current++];
        }

        public int CurrentBasicUserCount()
        {
            return users.FindAll(user => !(user is ELDENIA_EXT_USER_RECORD)).Count;
        }

        public int CurrentExtendedUserCount()
        {
            return users.FindAll(user => user is ELDENIA_EXT_USER_RECORD).Count;
        }
    }
}
