/*
 * Holds the message codes. Each message class returns one through MessageClass, and XDHSP.ToBytes
 * writes it big-endian as the first two bytes.
 */
namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// The XDHSP messages; each value is the message code that leads the serialized message.
    /// </summary>
    public enum eLegacyMessageClass : ushort
    {
        XDHSP_Cmd_ZigBeeNetworkControl = 0x0002,
        XDHSP_Cmd_StatusRequest = 0x0003,
        XDHSP_Cmd_ZigbeeMiscControl = 0x0004,
        XDHSP_Cmd_LockControl = 0x0011,
        XDHSP_Cmd_GatewayRouterIdentification = 0x0020,
        XDHSP_Cmd_GatewayRouterStatus = 0x0021,
        XDHSP_Cmd_ZigbeeNetworkTopology = 0x0022,
        XDHSP_Cmd_LockIdentification = 0x0023,
        XDHSP_Cmd_LockEvent = 0x0024,
        /// <summary>
        /// Returned by XDHSP_LockUpdateProgress. No member has 0x0025.
        /// </summary>
        XDHSP_Cmd_LockUpdate = 0x0026,
        XDHSP_Cmd_MiscellaneousRequest = 0x0027,
        XDHSP_Cmd_TransactionResponse = 0x0028,
        XDHSP_Cmd_LockRFState = 0x0029,
        /// <summary>
        /// The codes are hex, so 0x0030 follows 0x0029 with six unused codes between them.
        /// </summary>
        XDHSP_Cmd_LockStatus = 0x0030,
        XDHSP_Cmd_ZACRequest = 0x0031
    };
}
