using System;
using System.Collections.Generic;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// 0x0022: the Zigbee network topology. Own fields: entry count (1), then each entry added
    /// with AddToList: device type (1), node ID (2), forward node ID (2), RSSI to, RSSI from, LQI
    /// to, LQI from (1 each). The single-entry properties are not sent by themselves.
    /// </summary>
    [Serializable]
    public class XDHSP_ZigbeeNetworkTopology : XDHSP
    {
        [Serializable]
        public class ControllerTopologyInfo
        {
            public byte m_ZDeviceType;
            public ushort m_NodeID;
            public ushort m_ForwardNodeID;
            public byte m_RSSITo;
            public byte m_RSSIFrom;
            public byte m_LQITo;
            public byte m_LQIFrom;
        }

        private readonly List<ControllerTopologyInfo> m_Entries = new List<ControllerTopologyInfo>();

        public byte ZDeviceType { get; set; }
        public ushort NodeID { get; set; }
        public ushort ForwardNodeID { get; set; }
        public byte RSSITo { get; set; }
        public byte RSSIFrom { get; set; }
        public byte LQITo { get; set; }
        public byte LQIFrom { get; set; }

        internal override eLegacyMessageClass MessageClass
        {
            get { return eLegacyMessageClass.XDHSP_Cmd_ZigbeeNetworkTopology; }
        }

        /// <summary>
        /// Null entries are skipped.
        /// </summary>
        public void AddToList(ControllerTopologyInfo info)
        {
            if (info != null)
                m_Entries.Add(info);
        }

        internal override void WriteBody(XDHSPWriter writer)
        {
            writer.Write(checked((byte)m_Entries.Count));
            foreach (ControllerTopologyInfo info in m_Entries)
            {
                writer.Write(info.m_ZDeviceType);
                writer.Write(info.m_NodeID);
                writer.Write(info.m_ForwardNodeID);
                writer.Write(info.m_RSSITo);
                writer.Write(info.m_RSSIFrom);
                writer.Write(info.m_LQITo);
                writer.Write(info.m_LQIFrom);
            }
        }
    }
}
