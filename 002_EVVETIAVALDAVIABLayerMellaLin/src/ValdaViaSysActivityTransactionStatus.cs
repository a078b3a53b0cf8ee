/*
 * Success is 1 and Error 2; zero, the default, names neither.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaSysActivityTransactionStatus
    {
        Success = 1,
        Error
    }
}
