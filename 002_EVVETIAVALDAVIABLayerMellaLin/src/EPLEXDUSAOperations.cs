namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// Used when saving Door Users Special Access
    /// </summary>
    public enum EPLEXDUSAOperations
    {
        /// <summary>
        /// Values are implicit, 0 to 2, so StandardAssignment is the default.
        /// </summary>
        StandardAssignment, // for the DUSA done in the gridview or via other forms
        AddedFromUnassigned,
        AssignedFromDAS
    }
}
