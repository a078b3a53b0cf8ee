using System;
using System.Collections.Generic;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// 0x0023: identification of locks. Own fields: entry count (1), then for each entry added
    /// with AddToListCurrent: lock ID (2), node ID (2), product string (count 1 + one byte a
    /// character), firmware version (4), AVR, AVR boot, Ember and lock boot versions (2 each),
    /// configuration time stamp (4), Zigbee MAC (8).
    /// </summary>
    [Serializable]
    public class XDHSP_LockIdentification : XDHSP
    {
        private readonly List<byte[]> m_Entries = new List<byte[]>();

        public ushort LockInternalID { get; set; }
        public ushort NodeID { get; set; }
        public string ProductString { get; set; } = string.Empty;
        public uint LockFWVersion { get; set; }
        public ushort AVRVersion { get; set; }
        public ushort AVRBootVersion { get; set; }
        public ushort EmberVersion { get; set; }
        public ushort LockBootVersion { get; set; }
        public DateTime ConfigTimeStamp { get; set; } = TimeBase;
        public byte[] ZigBeeMAC { get; set; } = new byte[8];

        internal override eLegacyMessageClass MessageClass
        {
            get { return eLegacyMessageClass.XDHSP_Cmd_LockIdentification; }
        }

        /// <summary>
        /// Adds the lock described by the properties, as they are now.
        /// </summary>
        public void AddToListCurrent()
        {
            XDHSPWriter entry = new XDHSPWriter();
            entry.Write(LockInternalID);
            entry.Write(NodeID);
            entry.WriteCounted(XDHSPWriter.Latin1(ProductString));
            entry.Write(LockFWVersion);
            entry.Write(AVRVersion);
            entry.Write(AVRBootVersion);
            entry.Write(EmberVersion);
            entry.Write(LockBootVersion);
            entry.Write(ConfigTimeStamp);
            entry.Write(ZigBeeMAC, 8);
            m_Entries.Add(entry.ToArray());
        }

        internal override void WriteBody(XDHSPWriter writer)
        {
            writer.Write(checked((byte)m_Entries.Count));
            foreach (byte[] entry in m_Entries)
                writer.Write(entry, entry.Length);
        }
    }
}
