namespace EVVETIA.GEN.Tools
{
    /// <summary>
    /// Languages of the product string tables; SymelorResourceManager maps each to its culture.
    /// </summary>
    public enum eSymelorLanguages
    {
        English = 0
    };
}
