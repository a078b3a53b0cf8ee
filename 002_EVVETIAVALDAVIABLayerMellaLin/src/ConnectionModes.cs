/*
 * Two connection modes; Bootstrapper is zero and so the default value.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ConnectionModes
    {
        Bootstrapper,
        Firmware
    }
}
