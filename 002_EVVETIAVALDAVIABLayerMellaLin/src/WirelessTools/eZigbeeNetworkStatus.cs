namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// State of a controller's ZigBee network as shown to clients; None until reported.
    /// </summary>
    public enum eZigbeeNetworkStatus
    {
        None = 0
    };
}
