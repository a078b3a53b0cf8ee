/*
 * None at 0 is the default; differential programming is 1 and full programming 2.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaviaUsersProgrammingType
    {
        None = 0,
        DifferentialProgramming = 1,
        FullProgramming = 2
    }
}
