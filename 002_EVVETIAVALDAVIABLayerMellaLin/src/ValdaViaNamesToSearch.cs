using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// Enum listing the columns to search on when using the Search Panel
    /// </summary>
    public enum ValdaViaNamesToSearch
    {
        /// <summary>
        /// None, at 0, is the default and names no column to search.
        /// </summary>
        None = 0, 
        DGName = 1,
        DoorName = 2,
        UserName = 3,
        ScheduleName = 4,
        HolidayName = 5,
        AccessGroupName = 6,
        OperatorName = 7,
        UserGroupName = 8,
    }

}
