namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Kind of a client notification message; None until the sender sets it.
    /// </summary>
    public enum eClientMessageType
    {
        None = 0
    };
}
