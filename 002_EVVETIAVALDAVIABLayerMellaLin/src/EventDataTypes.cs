/*
 * Three event data kinds; ACS_UID is zero and the default.
 */
using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum EventDataTypes
    {
        ACS_UID, 
        CardData, 
        Unknown
    };
}
