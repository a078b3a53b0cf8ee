using System;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// 0x0026: progress of a lock update. Own field: progress (1).
    /// </summary>
    [Serializable]
    public class XDHSP_LockUpdateProgress : XDHSP
    {
        public byte UpdateProgress { get; set; }

        internal override eLegacyMessageClass MessageClass
        {
            get { return eLegacyMessageClass.XDHSP_Cmd_LockUpdate; }
        }

        internal override void WriteBody(XDHSPWriter writer)
        {
            writer.Write(UpdateProgress);
        }
    }
}
