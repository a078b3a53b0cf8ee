using System;
using System.Collections.Generic;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// 0x0030: status of locks. Own fields: entry count (1), then for each entry added with
    /// AddToList: device ID (4), battery level (2), battery state, hardware flags, function (1
    /// each), odometer (4), openings (4), lock state (1), lock model (count 1 + bytes).
    /// </summary>
    [Serializable]
    public class XDHSP_LockStatus : XDHSP
    {
        private readonly List<byte[]> m_Entries = new List<byte[]>();

        public ushort BatteryLevel { get; set; }
        public byte BatteryState { get; set; }
        public byte LockHWFlags { get; set; }
        public byte LockFunction { get; set; }
        public uint Odometer { get; set; }
        public uint Openings { get; set; }
        public byte LockState { get; set; }
        public byte[] LockModel { get; set; } = new byte[0];

        internal override eLegacyMessageClass MessageClass
        {
            get { return eLegacyMessageClass.XDHSP_Cmd_LockStatus; }
        }

        /// <summary>
        /// Adds the lock DeviceID with the status properties, as they are now.
        /// </summary>
        public void AddToList()
        {
            XDHSPWriter entry = new XDHSPWriter();
            entry.Write(DeviceID);
            entry.Write(BatteryLevel);
            entry.Write(BatteryState);
            entry.Write(LockHWFlags);
            entry.Write(LockFunction);
            entry.Write(Odometer);
            entry.Write(Openings);
            entry.Write(LockState);
            entry.WriteCounted(LockModel ?? new byte[0]);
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
