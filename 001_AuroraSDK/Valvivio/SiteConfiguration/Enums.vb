Namespace Enums

    ''' <summary>The kind of a schedule: one for the panels, or one for ValdaVia doors.</summary>
    Public Enum ScheduleTypes
        ValvivioSchedule
        ValdaViaSchedule
    End Enum

    ''' <summary>The three lists of group access levels a site keeps.</summary>
    Public Enum GroupAccessLevelTypes
        Door
        Elevator
        ValdaVia
    End Enum

End Namespace
