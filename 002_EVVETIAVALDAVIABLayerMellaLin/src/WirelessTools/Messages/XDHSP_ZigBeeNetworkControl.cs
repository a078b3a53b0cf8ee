using System;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// 0x0002: opens, closes or removes the Zigbee network of the gateway. Own fields: action (1:
    /// 0 none, 1 open, 2 close, 3 remove), join duration (1, used by open).
    /// </summary>
    [Serializable]
    public class XDHSP_ZigBeeNetworkControl : XDHSP
    {
        private byte m_Action;
        private byte m_JoinDuration;

        internal override eLegacyMessageClass MessageClass
        {
            get { return eLegacyMessageClass.XDHSP_Cmd_ZigBeeNetworkControl; }
        }

        public void OpenZigbeeNetwork(byte joinDuration)
        {
            m_Action = 1;
            m_JoinDuration = joinDuration;
        }

        public void CloseZigbeeNetwork()
        {
            m_Action = 2;
            m_JoinDuration = 0;
        }

        public void RemoveZigbeeNetwork()
        {
            m_Action = 3;
            m_JoinDuration = 0;
        }

        internal override void WriteBody(XDHSPWriter writer)
        {
            writer.Write(m_Action);
            writer.Write(m_JoinDuration);
        }
    }
}
