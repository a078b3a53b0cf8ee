/*
 * File kinds run from SystemFile at zero to Unknown at five.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum FileTypes
    {
        SystemFile = 0,
        RecordFile,
        CircularFile,
        AVLFile,
        DeletedFile,
        Unknown
    }
}
