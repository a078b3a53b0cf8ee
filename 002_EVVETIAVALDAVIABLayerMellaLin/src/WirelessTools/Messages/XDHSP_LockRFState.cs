using System;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// 0x0029: radio state of a lock. Own fields: lock ID (2), RF state (1).
    /// </summary>
    [Serializable]
    public class XDHSP_LockRFState : XDHSP
    {
        public ushort LockID { get; set; }
        public byte LockRFState { get; set; }

        internal override eLegacyMessageClass MessageClass
        {
            get { return eLegacyMessageClass.XDHSP_Cmd_LockRFState; }
        }

        internal override void WriteBody(XDHSPWriter writer)
        {
            writer.Write(LockID);
            writer.Write(LockRFState);
        }
    }
}
