namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Type of a gateway or router controller; None until reported.
    /// </summary>
    public enum eControllerType
    {
        None = 0
    };
}
