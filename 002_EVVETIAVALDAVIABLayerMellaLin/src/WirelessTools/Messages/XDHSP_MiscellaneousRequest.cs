/*
 * Serializes a miscellaneous request: after the common header, one request byte and then one busy
 * flag byte. An unset request is sent as None, which is 2 because members count from 0.
 */
using System;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// 0x0027: a time synchronisation or programming-mode request. Own fields: request (1),
    /// lock busy programming (1: 0 or 1).
    /// </summary>
    [Serializable]
    public class XDHSP_MiscellaneousRequest : XDHSP
    {
        /// <summary>
        /// TimeSyncRequest is 0, LockProgrammingMode is 1 and None is 2.
        /// </summary>
        public enum eMiscellaneousRequestAttributes : byte
        {
            TimeSyncRequest,
            LockProgrammingMode,
            None
        };

        public eMiscellaneousRequestAttributes MiscellaneousRequestAttributes { get; set; } = eMiscellaneousRequestAttributes.None;
        public bool IsLockBusyProg { get; set; }

        internal override eLegacyMessageClass MessageClass
        {
            get { return eLegacyMessageClass.XDHSP_Cmd_MiscellaneousRequest; }
        }

        internal override void WriteBody(XDHSPWriter writer)
        {
            writer.Write((byte)MiscellaneousRequestAttributes);
            // True is written as 1 and false as 0.
            writer.Write(IsLockBusyProg);
        }
    }
}
