namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Priority of a client notification message; None until the sender sets it.
    /// </summary>
    public enum ePriorityLevel
    {
        None = 0
    };
}
