using System;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// 0x0004: resets the gateway and/or its routers. Own field: reset flags (1: 0x01 gateway,
    /// 0x02 all routers).
    /// </summary>
    [Serializable]
    public class XDHSP_ZigbeeMiscControl : XDHSP
    {
        private byte m_ResetFlags;

        internal override eLegacyMessageClass MessageClass
        {
            get { return eLegacyMessageClass.XDHSP_Cmd_ZigbeeMiscControl; }
        }

        public void ResetGateway()
        {
            m_ResetFlags |= 0x01;
        }

        public void ResetAllRouters()
        {
            m_ResetFlags |= 0x02;
        }

        internal override void WriteBody(XDHSPWriter writer)
        {
            writer.Write(m_ResetFlags);
        }
    }
}
