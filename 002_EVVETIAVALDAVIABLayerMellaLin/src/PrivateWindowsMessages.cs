namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum PrivateWindowsMessages
    {
        /// <summary>
        /// The WM_USER constant is used by applications to help define private messages, 
        /// usually of the form WM_USER+X, where X is an integer value.
        /// </summary>
        WM_USER = 0x0400,

        /// <summary>
        /// Both fall in the WM_USER to 0x7FFF range, which is set aside for private window-class
        /// messages.
        /// </summary>
        WM_CHANGE_ZIGBEE_CHANNEL = WM_USER + 1,
        WM_GET_NET_STAT = WM_USER + 2
    }
}
