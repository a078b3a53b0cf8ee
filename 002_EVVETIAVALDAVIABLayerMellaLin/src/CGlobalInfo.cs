/*
 * Global settings reply: from the session it returns lock audit types, keys, the server's
 * daylight-saving period, certificates, card settings, time zones, firmware and boot loader info,
 * and two card-enable flags.
 */
using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    [Serializable]
    public class CGlobalInfo : CBaseWorkingClass
    {
        //request
        //in
        public CSessionAuthenticationInfo SessionInfo;
        //out
        public System.Data.DataTable LockAuditTypeTable;
        public System.Data.DataTable KeysResultTable;
        public System.Globalization.DaylightTime ServerDST;
        public System.Data.DataTable CACertificatsTable;
        public System.Data.DataTable MagCardSettingsTable;
        public System.Data.DataTable SolitaireTimeZonesTable;
        /// <summary>
        /// FirmwareUpdateInfo and BootLoaderInfo start as null, not empty, so callers need a null
        /// check. SolitaireTimeZonesTable is not assigned by Init.
        /// </summary>
        public string FirmwareUpdateInfo;
        public string BootLoaderInfo;
        public int e7900CardEnabled;
        public int proxCardEnabled;
             
        public override bool Init()
        {
            SessionInfo = new CSessionAuthenticationInfo();
            KeysResultTable = null;
            LockAuditTypeTable = null;
            ServerDST = null;
            CACertificatsTable = null;
            MagCardSettingsTable = null;
            FirmwareUpdateInfo = null;
            BootLoaderInfo = null;
            // Both card flags are ints, and Init sets them to 0.
            e7900CardEnabled = 0;
            proxCardEnabled = 0;
            return true;
        }
    }
}
