/*
 * Unknown is zero and the default; the others follow from 1 to 7.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum FirmwareTypes
    {
        Unknown = 0,
        AVRMain,
        AVRBoot,
        Ember,
        LockFW,
        LockBoot,
        HubFW,
        ENCHubFW
    }
}
