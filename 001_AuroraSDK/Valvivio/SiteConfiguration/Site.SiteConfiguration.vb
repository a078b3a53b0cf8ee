''' <summary>The site's groups, schedules and group access levels.</summary>
Partial Public Class Site

    ''' <summary>
    ''' Each of these caches is filled on the first read of its property and then kept for the life
    ''' of this Site, so unsaved edits made through a list stay visible on later reads.
    ''' </summary>
    Private _groups As SiteGroups
    Private _timeZones As SiteTimeZones
    Private _doorGroupAccessLevels As EntityList(Of DoorGroupAccessLevel)
    Private _elevatorGroupAccessLevels As EntityList(Of ElevatorGroupAccessLevel)
    Private _valdaViaGroupAccessLevels As EntityList(Of ValdaViaGroupAccessLevel)

    Public ReadOnly Property Groups As SiteGroups
        Get
            ' The list is made once, with the site's ID. Every later read returns the same object.
            If _groups Is Nothing Then _groups = New SiteGroups(ID)
            Return _groups
        End Get
    End Property

    Public ReadOnly Property TimeZones As SiteTimeZones
        Get
            If _timeZones Is Nothing Then _timeZones = New SiteTimeZones(ID)
            Return _timeZones
        End Get
    End Property

    Public ReadOnly Property DoorGroupAccessLevels As EntityList(Of DoorGroupAccessLevel)
        Get
            ' ForSite runs only on the first read, and the list it returns is cached.
            If _doorGroupAccessLevels Is Nothing Then _doorGroupAccessLevels = DoorGroupAccessLevel.ForSite(Me)
            Return _doorGroupAccessLevels
        End Get
    End Property

    Public ReadOnly Property ElevatorGroupAccessLevels As EntityList(Of ElevatorGroupAccessLevel)
        Get
            If _elevatorGroupAccessLevels Is Nothing Then _elevatorGroupAccessLevels = ElevatorGroupAccessLevel.ForSite(Me)
            Return _elevatorGroupAccessLevels
        End Get
    End Property

    Public ReadOnly Property ValdaViaGroupAccessLevels As EntityList(Of ValdaViaGroupAccessLevel)
        Get
            If _valdaViaGroupAccessLevels Is Nothing Then _valdaViaGroupAccessLevels = ValdaViaGroupAccessLevel.ForSite(Me)
            Return _valdaViaGroupAccessLevels
        End Get
    End Property

    ''' <summary>Validates the changed levels of one list and saves them together.</summary>
    Public Sub SaveGroupAccessLevels(levelType As Enums.GroupAccessLevelTypes)
        ' Case Else takes ValdaVia and any other value of the type. Reading the property here
        ' loads the list if it was never read.
        Select Case levelType
            Case Enums.GroupAccessLevelTypes.Door
                GroupAccessLevel.SaveAll(DoorGroupAccessLevels)
            Case Enums.GroupAccessLevelTypes.Elevator
                GroupAccessLevel.SaveAll(ElevatorGroupAccessLevels)
            Case Else
                GroupAccessLevel.SaveAll(ValdaViaGroupAccessLevels)
        End Select
    End Sub

End Class
