/*
 * Four states are numbered 0 to 3; RedCross is the default.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum VALDAVIAUpdateColors
    {
        RedCross,
        GreenCheck,
        RedDatabase,
        GreenDatabase
    }
}
