/*
 * None at 0 is the default, then Success 1 and Failed 2.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaOperationsStatus
    {
        None,
        Success,
        Failed
    }
}
