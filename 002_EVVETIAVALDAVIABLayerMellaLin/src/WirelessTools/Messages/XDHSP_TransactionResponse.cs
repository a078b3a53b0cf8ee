/*
 * Serializes a transaction outcome as one status byte after the common header.
 */
using System;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// 0x0028: outcome of a transaction. Own field: status (1).
    /// </summary>
    [Serializable]
    public class XDHSP_TransactionResponse : XDHSP
    {
        /// <summary>
        /// Nested type with members counting from 0: Timeout 0, Success 1, up to UnknownID 7. It is
        /// separate from the namespace-level eTransactionStatus, which has NoAction.
        /// </summary>
        public enum eTransactionStatus : byte
        {
            Timeout,
            Success,
            LockBroadcast,
            BatteryNormalNoData,
            BatteryFlatToBeTreated,
            BatteryFlatNoData,
            InProgrammingMode,
            UnknownID
        };

        public eTransactionStatus TransactionStatus { get; set; }

        internal override eLegacyMessageClass MessageClass
        {
            get { return eLegacyMessageClass.XDHSP_Cmd_TransactionResponse; }
        }

        internal override void WriteBody(XDHSPWriter writer)
        {
            writer.Write((byte)TransactionStatus);
        }
    }
}
