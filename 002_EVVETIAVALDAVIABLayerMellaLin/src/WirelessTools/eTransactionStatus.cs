namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// State of a wireless transaction; NoAction until it starts.
    /// </summary>
    public enum eTransactionStatus
    {
        NoAction = 0
    };
}
