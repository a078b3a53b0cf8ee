/*
 * Serializes a gateway and router status report. Callers fill a ControllerStatusInfo for each
 * controller and hand it to AddToList, and the base class's ToBytes writes the common header and
 * then calls WriteBody, which puts the entry count and every entry into the message in order of
 * adding. Each entry takes 16 bytes: 1+2+2+1+2+2+4+1+1.
 */
using System;
using System.Collections.Generic;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// 0x0021: status of gateways and routers. Own fields: entry count (1), then each entry:
    /// controller type (1), gateway ID (2), node ID (2), lock count (1), join and unjoin counts
    /// (2 each), up time (4), total lock count (1), Zigbee state (1).
    /// </summary>
    [Serializable]
    public class XDHSP_GatewayRouterStatus : XDHSP
    {
        /// <summary>
        /// Members count from 0, so Stopped is 0 and Active is 3. That number is the byte written
        /// for the state.
        /// </summary>
        public enum eZigbeeNetworkStatus : byte
        {
            Stopped,
            Discoverable,
            Undiscoverable,
            Active
        };

        [Serializable]
        public class ControllerStatusInfo
        {
            public byte m_ControlerType;
            public ushort m_StatusGatewayID;
            public ushort m_NodeID;
            public byte m_LockCount;
            public ushort m_JoinCount;
            public ushort m_UnjoinCount;
            public uint m_ControllerUpTime;
            public byte m_TotalLockCount;
            public eZigbeeNetworkStatus m_ZigBeeState;
        }

        /// <summary>
        /// Holds references to the added objects. An info changed after AddToList is sent with the
        /// values it has when ToBytes runs.
        /// </summary>
        private readonly List<ControllerStatusInfo> m_Entries = new List<ControllerStatusInfo>();

        internal override eLegacyMessageClass MessageClass
        {
            get { return eLegacyMessageClass.XDHSP_Cmd_GatewayRouterStatus; }
        }

        /// <summary>
        /// Null entries are skipped.
        /// </summary>
        public void AddToList(ControllerStatusInfo info)
        {
            if (info != null)
                m_Entries.Add(info);
        }

        internal override void WriteBody(XDHSPWriter writer)
        {
            // The count is one byte, so a 256th entry makes the checked cast throw
            // OverflowException. With no entries the body is the single byte 0.
            writer.Write(checked((byte)m_Entries.Count));
            // For example, three entries give 1 + 3 × 16 = 49 body bytes after the header.
            foreach (ControllerStatusInfo info in m_Entries)
            {
                writer.Write(info.m_ControlerType);
                writer.Write(info.m_StatusGatewayID);
                writer.Write(info.m_NodeID);
                writer.Write(info.m_LockCount);
                writer.Write(info.m_JoinCount);
                writer.Write(info.m_UnjoinCount);
                // Written big-endian: the high 16 bits first, then the low 16.
                writer.Write(info.m_ControllerUpTime);
                writer.Write(info.m_TotalLockCount);
                writer.Write((byte)info.m_ZigBeeState);
            }
        }
    }
}
