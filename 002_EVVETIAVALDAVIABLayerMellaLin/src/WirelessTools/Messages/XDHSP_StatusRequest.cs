/*
 * Serializes a status request as two bitmask bytes after the common header. The first says which
 * devices should answer and the second says what information is wanted. The flags can be combined
 * with |.
 */
using System;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// 0x0003: asks for status of the selected devices. Own fields: device mask (1), request mask
    /// (1).
    /// </summary>
    [Serializable]
    public class XDHSP_StatusRequest : XDHSP
    {
        /// <summary>
        /// All, 0x0F, is the OR of the four device bits. For example, Gateway | Lock writes 0x03.
        /// </summary>
        public enum eRequestTypeMasks : byte
        {
            Gateway = 0x01,
            Lock = 0x02,
            ActiveControllers = 0x04,
            PassiveControllers = 0x08,
            All = 0x0F
        };

        /// <summary>
        /// All, 0x1F, is the OR of the five request bits. For example, LockStatus |
        /// ControllerStatus writes 0x18.
        /// </summary>
        public enum eStatusRequestAttributes : byte
        {
            ZigbeeNetworkStatus = 0x01,
            NetworkTopology = 0x02,
            ProductStatus = 0x04,
            LockStatus = 0x08,
            ControllerStatus = 0x10,
            All = 0x1F
        };

        /// <summary>
        /// Both properties start at 0, so no bit is set until they are assigned.
        /// </summary>
        public eRequestTypeMasks SelectedDevices { get; set; }
        public eStatusRequestAttributes SelectedRequest { get; set; }

        internal override eLegacyMessageClass MessageClass
        {
            get { return eLegacyMessageClass.XDHSP_Cmd_StatusRequest; }
        }

        internal override void WriteBody(XDHSPWriter writer)
        {
            writer.Write((byte)SelectedDevices);
            writer.Write((byte)SelectedRequest);
        }
    }
}
