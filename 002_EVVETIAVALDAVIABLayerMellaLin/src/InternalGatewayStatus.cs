/*
 * OnLine is zero, so default(InternalGatewayStatus) is OnLine, not Unknown.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum InternalGatewayStatus
    {
        OnLine = 0,
        OffLine,
        Unknown
    }
}
