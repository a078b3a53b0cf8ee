using System;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Holds one new message of the given class: the caller fills it through GetMessage and then
    /// takes its bytes from Serialize.
    /// </summary>
    public class M_XDHSP
    {
        private readonly XDHSP m_Message;

        public M_XDHSP(eLegacyMessageClass messageClass)
        {
            switch (messageClass)
            {
                case eLegacyMessageClass.XDHSP_Cmd_ZigBeeNetworkControl: m_Message = new XDHSP_ZigBeeNetworkControl(); break;
                case eLegacyMessageClass.XDHSP_Cmd_StatusRequest: m_Message = new XDHSP_StatusRequest(); break;
                case eLegacyMessageClass.XDHSP_Cmd_ZigbeeMiscControl: m_Message = new XDHSP_ZigbeeMiscControl(); break;
                case eLegacyMessageClass.XDHSP_Cmd_LockControl: m_Message = new XDHSP_LockControl(); break;
                case eLegacyMessageClass.XDHSP_Cmd_GatewayRouterIdentification: m_Message = new XDHSP_GatewayRouterIdentification(); break;
                case eLegacyMessageClass.XDHSP_Cmd_GatewayRouterStatus: m_Message = new XDHSP_GatewayRouterStatus(); break;
                case eLegacyMessageClass.XDHSP_Cmd_ZigbeeNetworkTopology: m_Message = new XDHSP_ZigbeeNetworkTopology(); break;
                case eLegacyMessageClass.XDHSP_Cmd_LockIdentification: m_Message = new XDHSP_LockIdentification(); break;
                case eLegacyMessageClass.XDHSP_Cmd_LockEvent: m_Message = new XDHSP_LockEvent(); break;
                case eLegacyMessageClass.XDHSP_Cmd_LockUpdate: m_Message = new XDHSP_LockUpdateProgress(); break;
                case eLegacyMessageClass.XDHSP_Cmd_MiscellaneousRequest: m_Message = new XDHSP_MiscellaneousRequest(); break;
                case eLegacyMessageClass.XDHSP_Cmd_TransactionResponse: m_Message = new XDHSP_TransactionResponse(); break;
                case eLegacyMessageClass.XDHSP_Cmd_LockRFState: m_Message = new XDHSP_LockRFState(); break;
                case eLegacyMessageClass.XDHSP_Cmd_LockStatus: m_Message = new XDHSP_LockStatus(); break;
                case eLegacyMessageClass.XDHSP_Cmd_ZACRequest: m_Message = new XDHSP_ZACRequest(); break;
                default: throw new ArgumentOutOfRangeException("messageClass", messageClass, "Not an XDHSP message class.");
            }
        }

        /// <summary>
        /// The message itself, of the XDHSP_* class that the constructor's message class names.
        /// </summary>
        public XDHSP GetMessage()
        {
            return m_Message;
        }

        /// <summary>
        /// The message as it stands now, header and own fields (layout on XDHSP). There is no key
        /// in this layer, so an encrypted message cannot be made: encrypt true throws
        /// NotSupportedException.
        /// </summary>
        public byte[] Serialize(bool encrypt)
        {
            if (encrypt)
                throw new NotSupportedException("No XDHSP encryption key is available.");
            return m_Message.ToBytes();
        }
    }
}
