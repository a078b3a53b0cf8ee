using System;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// 0x0024: events read over the air from a lock. Own fields: lock ID (2), error status (1),
    /// then the event bytes to the end of the message (they start at position 3 of the own
    /// fields).
    /// </summary>
    [Serializable]
    public class XDHSP_LockEvent : XDHSP
    {
        public ushort LockID { get; set; }
        public byte LockErrorStatus { get; set; }
        public byte[] OTALockEvents { get; set; } = new byte[0];

        internal override eLegacyMessageClass MessageClass
        {
            get { return eLegacyMessageClass.XDHSP_Cmd_LockEvent; }
        }

        internal override void WriteBody(XDHSPWriter writer)
        {
            writer.Write(LockID);
            writer.Write(LockErrorStatus);
            if (OTALockEvents != null)
                writer.Write(OTALockEvents, OTALockEvents.Length);
        }
    }
}
