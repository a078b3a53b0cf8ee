using System;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// 0x0031: a lock asks to join. Own fields: lock ZAC ID (4), lock ID (2), node ID (2),
    /// Zigbee MAC (8).
    /// </summary>
    [Serializable]
    public class XDHSP_ZACRequest : XDHSP
    {
        public uint LockZACID { get; set; }
        public ushort LockID { get; set; }
        public ushort NodeID { get; set; }
        public byte[] ZigbeeMAC { get; set; } = new byte[8];

        internal override eLegacyMessageClass MessageClass
        {
            get { return eLegacyMessageClass.XDHSP_Cmd_ZACRequest; }
        }

        internal override void WriteBody(XDHSPWriter writer)
        {
            writer.Write(LockZACID);
            writer.Write(LockID);
            writer.Write(NodeID);
            writer.Write(ZigbeeMAC, 8);
        }
    }
}
