using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// Service values 0 to 3 follow the ValdaViaPassageModeTypes order, and MUnit is 4, as it is in
    /// ValdaViaUserTypes.
    /// </summary>
    public enum ValdaViaSpecialUsers
    {
        [StringValue("Service - Card - No Passage")]
        ServiceNone = 0,
        [StringValue("Service - Card - Auto Passage")]
        ServiceAuto = 1,
        [StringValue("Service - Card - First Authorized Passage")]
        ServiceFirstAuth = 2,
        [StringValue("Service - Card - Manual Passage")]
        ServiceManual = 3,
        [StringValue("M-Unit - Card - No Passage")]
        MUnit = 4,
    }

}
