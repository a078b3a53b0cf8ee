using System;
using System.Collections.Generic;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// 0x0020: identification of gateways and routers. Own fields: entry count (1), then for each
    /// entry added with AddToList: controller type (1), gateway ID (2), node ID (2), controller,
    /// AVR, AVR boot and Ember versions (2 each), MAC address (6), build date (4).
    /// </summary>
    [Serializable]
    public class XDHSP_GatewayRouterIdentification : XDHSP
    {
        private readonly List<byte[]> m_Entries = new List<byte[]>();

        public byte ControlerType { get; set; }
        public ushort IdGatewayID { get; set; }
        public ushort NodeID { get; set; }
        public ushort ControllerVersion { get; set; }
        public ushort AVRVersion { get; set; }
        public ushort AVRBootVersion { get; set; }
        public ushort EmberVersion { get; set; }
        public byte[] MACAddress { get; set; } = new byte[6];
        public DateTime ControllerBuildDate { get; set; } = TimeBase;

        internal override eLegacyMessageClass MessageClass
        {
            get { return eLegacyMessageClass.XDHSP_Cmd_GatewayRouterIdentification; }
        }

        /// <summary>
        /// Adds the controller described by the properties, as they are now.
        /// </summary>
        public void AddToList()
        {
            XDHSPWriter entry = new XDHSPWriter();
            entry.Write(ControlerType);
            entry.Write(IdGatewayID);
            entry.Write(NodeID);
            entry.Write(ControllerVersion);
            entry.Write(AVRVersion);
            entry.Write(AVRBootVersion);
            entry.Write(EmberVersion);
            entry.Write(MACAddress, 6);
            entry.Write(ControllerBuildDate);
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
