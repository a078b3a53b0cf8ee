namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Event viewer entry kind of a door event; None until set.
    /// </summary>
    public enum eEventViewerItems
    {
        None = 0
    };
}
