/*
 * Five kinds are numbered 0 to 4; Info is the default.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaMessageTypes
    {
        Info,
        Warning,
        Error,
        DoSavingQuestion,
        QuitSavingQuestion
    }

}
