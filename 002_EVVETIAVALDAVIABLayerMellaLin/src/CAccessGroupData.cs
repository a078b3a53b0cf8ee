/*
 * Carries one access group between layers: its ID, its current name, its previous name, and four
 * ArrayLists of schedule and user IDs that were added or removed. Init resets only the ID and the
 * two names.
 */
using System;
using System.Collections;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    [Serializable]
    public class CAccessGroupData : CBaseWorkingClass
    {
        private uint m_uiAccessGroupID;
        private string m_sAGName;
        /// <summary>
        /// Stored beside sAGName so that both the earlier name and the current name travel in the
        /// same object.
        /// </summary>
        private string m_sOldAGName;
        private ArrayList m_NewAccessScheduleIDs;
        private ArrayList m_DeletedAccessScheduleIDs;
        private ArrayList m_NewUserIDs;
        private ArrayList m_DeletedUserIDs;

        public uint uiAccessGroupID
        {
            get { return m_uiAccessGroupID; }
            set { m_uiAccessGroupID = value; }
        }
        public string sAGName
        {
            get { return m_sAGName; }
            set { m_sAGName = value; }
        }
        public string sOldAGName
        {
            get { return m_sOldAGName; }
            set { m_sOldAGName = value; }
        }
        public ArrayList NewAccessScheduleIDs
        {
            get { return m_NewAccessScheduleIDs; }
            set { m_NewAccessScheduleIDs = value; }
        }
        public ArrayList DeletedAccessScheduleIDs
        {
            get { return m_DeletedAccessScheduleIDs; }
            set { m_DeletedAccessScheduleIDs = value; }
        }
        public ArrayList NewUserIDs
        {
            get { return m_NewUserIDs; }
            set { m_NewUserIDs = value; }
        }
        public ArrayList DeletedUserIDs
        {
            get { return m_DeletedUserIDs; }
            set { m_DeletedUserIDs = value; }
        }

        /// <summary>
        /// The four ArrayList fields are not assigned here, so each stays as it was (null on a new
        /// object) until a caller sets it.
        /// </summary>
        public override bool Init()
        {
            m_uiAccessGroupID = 0;
            m_sAGName = string.Empty;
            m_sOldAGName = string.Empty;
            return true;
        }

    }
}
