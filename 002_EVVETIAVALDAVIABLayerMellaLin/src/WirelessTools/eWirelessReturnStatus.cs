namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Result of a wireless call; None until the call returns.
    /// </summary>
    public enum eWirelessReturnStatus
    {
        None = 0
    };
}
