/*
 * The only member is DoorMonitoring at 1; zero names nothing.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum Functionality
    {
        DoorMonitoring = 1
    }
}
