/*
 * Session identity sent with most requests: the operator's ID, name and type bits, client type,
 * session ticket, site, workstation and language settings. Init clears each of them, defaulting
 * the language to English.
 */
using System;
using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    [Serializable]
    public class CSessionAuthenticationInfo : CBaseWorkingClass
    {
        private uint m_OperatorID;
        private string m_OperatorName;      //In
        /// <summary>
        /// Worked example of the bits listed beside this field: a value of 3 has bits 0 and 1 set.
        /// </summary>
        private ulong m_OperatorType;       // operatortypeid: Bit 0 = Active bit;   Bit 1 = Administrator bit;    Bit 2-62: reserved; Bit 63: super operator (INSTALLER)
        private ulong m_ClientType;         // client type 0:MU, 1:Supervisor Client
        /// <summary>
        /// 0 after Init, so a session that was never filled in has ticket 0.
        /// </summary>
        private ulong m_SessionTicket;
        private uint m_SiteID;
        private string m_Workstation;       // machine name... must be in the XML request to determine what machine is making the request
        private eSymelorLanguages m_Language;
        private bool m_SolitaireEnabled;
        private string m_LanguageCode;


        public uint OperatorID
        {
            get { return m_OperatorID; }
            set { m_OperatorID = value; }
        }
        public string OperatorName
        {
            get { return m_OperatorName; }
            set { m_OperatorName = value; }
        }
        public ulong OperatorType
        {
            get { return m_OperatorType; }
            set { m_OperatorType = value; }
        }
        public ulong ClientType
        {
            get { return m_ClientType; }
            set { m_ClientType = value; }
        }
        public ulong SessionTicket
        {
            get { return m_SessionTicket; }
            set { m_SessionTicket = value; }
        }
        public uint SiteID
        {
            get { return m_SiteID; }
            set { m_SiteID = value; }
        }
        
        public string Workstation
        {
            get { return m_Workstation; }
            set { m_Workstation = value; }
        }
        public eSymelorLanguages Language
        {
            get { return m_Language; }
            set { m_Language = value; }
        }
        public string LanguageCode
        {
            get { return m_LanguageCode; }
            set { m_LanguageCode = value; }
        }
        public bool SolitaireEnabled
        {
            get { return m_SolitaireEnabled; }
            set { m_SolitaireEnabled = value;}
        }

        public override bool Init()
        {
            m_OperatorID = 0;
            m_OperatorName = string.Empty;
            m_OperatorType = 0;
            m_ClientType = 0;
            m_SessionTicket = 0;
            m_SiteID = 0;
            m_Workstation = string.Empty;
            // Language and LanguageCode are set on their own, and nothing here keeps them matched;
            // after Init they are English and an empty code.
            m_Language = eSymelorLanguages.English;
            m_LanguageCode = string.Empty;
            m_SolitaireEnabled = false;
            return true;
        }
    }
}
