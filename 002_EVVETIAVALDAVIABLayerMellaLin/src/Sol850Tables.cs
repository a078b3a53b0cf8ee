/*
 * Table indexes run from 0 to 19, ConfigTable to PCAudit. Numbering is implicit, so inserting an
 * entry renumbers every later table.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum Sol850Tables
    {
        ConfigTable = 0,
        Sites,
        TimeZoneNames,
        TimeZones,
        Holidays,
        Vacations,
        TZAccessNames,
        PassageModes,
        DoorTZList,
        UserGroupNames,
        KeyCardsDefinitions,
        Users,
        OperatorLevels,
        Operators,
        Cards,
        ValidCards,
        Doors,
        UserGroupDoors,
        SpecialAccess,
        PCAudit
    }
}
