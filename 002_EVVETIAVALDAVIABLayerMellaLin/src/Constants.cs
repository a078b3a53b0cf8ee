/*
 * Holds shared string keys, a reserved transaction id, Solitaire vacation and holiday limits, a
 * mag-card buffer length and the message separator character.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public static class Constants
    {
        public const string HubManagerServicesServer2HMS = "objHubManagerServicesServer2HMS";
        public const string HubManagerServicesHMS2Server = "objHubManagerServicesHMS2Server";
        public const string WirelessWebServiceAPI = "objWirelessWebServiceAPI";

        /// <summary>
        /// 0xFFFFFFFF is uint.MaxValue, with all 32 bits set.
        /// </summary>
        public const uint InternalClientTransID = 0xFFFFFFFF;

        public const int MaxNumberOfSolitaireVacations = 4;
        public const int MaxNumberOfSolitaireHolidays = 18;

        public const int MagCardBufferLength = 42;
        public const char MessageSeparator = '^';
    }
}
