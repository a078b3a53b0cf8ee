/*
 * Values jump from None at 0 to 3 and 4; 1 and 2 name nothing.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum VALDAVIAUserAccessExceptions
    {
        None = 0,
        AssignedToDoor_NoDAS = 3,
        FlagToDelete = 4
    }
}
