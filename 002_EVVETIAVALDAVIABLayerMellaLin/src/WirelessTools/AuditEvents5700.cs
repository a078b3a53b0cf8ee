namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Event of a 5700-family audit record. The value is the event byte of the record;
    /// MasterCardFirstCard is an extended-audit event, and any byte without a member is Unknown.
    /// </summary>
    public enum AuditEvents5700
    {
        Unknown = 0,
        MasterCardFirstCard = 1
    };
}
