/*
 * None at zero is the default; Success is 1 and the failures are 2 to 4.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaDialogOperationStatus
    {
        None, 
        Success,
        ParameterFailure,
        InternalFailure,
        FatalFailure
    }
}
