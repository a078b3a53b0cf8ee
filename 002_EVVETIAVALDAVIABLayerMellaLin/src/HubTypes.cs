/*
 * Gateway is zero and the default; Unknown is last at 3.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum HubTypes
    {
        Gateway,
        Router,
        Lock,
        Unknown
    }
}
