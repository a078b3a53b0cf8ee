/*
 * Lists four credential modes. CardOnly is the first member, at zero, so it is the default.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum AccessCredentialType
    {
        CardOnly,
        PINAndCard,
        PINOnly,
        Unknown
    }
}
