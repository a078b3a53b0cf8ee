namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Kind of a miscellaneous gateway message.
    /// </summary>
    public enum eMiscMessage
    {
        TimeSynch = 0
    };
}
