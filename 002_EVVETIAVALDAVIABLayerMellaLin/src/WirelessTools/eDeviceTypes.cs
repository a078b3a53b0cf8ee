namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Kind of wireless device; the values follow the device-type combo of the message maker.
    /// </summary>
    public enum eDeviceTypes
    {
        Gateway = 0,
        Lock = 1,
        Remote = 2,
        Unknown = 3
    };
}
