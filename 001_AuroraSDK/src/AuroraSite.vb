' Wraps one Valvivio.Site and exposes its groups, optional fields, door control units, door
' groups, elevator banks, schedules and three kinds of group access levels as
' ObservableCollections of Aurora wrapper objects, each built on first read and cached in a field.
' After loading, most of these collections are kept in step by a CollectionChanged handler on the
' matching site collection, which adds or removes wrappers by ID. Groups are instead watched one
' by one, and a saved change to a group's Active flag adds or removes that group's door and
' elevator access levels. Loading, saving, refreshing and deleting first call CheckThreadUser and
' are bracketed by StartBaseClassOperation and EndBaseClassOperation on the thread's AuroraUser
' when there is one. Save, Refresh and Undo methods validate the wrappers, run the site-level
' operation, and then reconcile each wrapper's modified flag or error state, while Dispose tears
' down every loaded collection and unhooks the handlers.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Linq
Imports System.Security.Principal
Imports System.Text

''' <summary>
''' This class represents a Site in Aurora, as well as providing methods for manipulating data relevant to it
''' </summary>
Public Class AuroraSite
    Implements INotifyPropertyChanged, IDisposable, IEquatable(Of AuroraSite), IEquatable(Of Guid)

#Region "Private Member Variables"

    ''' <summary>
    ''' The wrapped site. Every property and operation reads through this field. Dispose sets it to
    ''' Nothing, and ToString is the only member here that checks for that case.
    ''' </summary>
    Private _site As Valvivio.Site
    ''' <summary>
    ''' Lazily built caches. Nothing means the collection has not been read yet, or was released by
    ''' Dispose. Several Refresh, Save and Undo methods test these fields directly rather than the
    ''' properties, so they act only on what has already been loaded and never force a load.
    ''' </summary>
    Private _groups As ObservableCollection(Of AuroraGroup)
    Private _optionalFields As ObservableCollection(Of AuroraOptionalField)
    ''' <summary>
    ''' Holds wrappers only for panels that are ACUs. Other panel kinds in the site's Panels
    ''' collection are not represented here.
    ''' </summary>
    Private _acus As ObservableCollection(Of AuroraDoorControlUnit)
    Private _valdaViaDoorGroups As ObservableCollection(Of AuroraValdaViaDoorGroup)
    Private _banks As ObservableCollection(Of AuroraElevatorBank)
    ''' <summary>
    ''' Holds only ValdaVia and Valvivio schedules, minus the built-in time zones. The filter is
    ''' applied in loadSchedules.
    ''' </summary>
    Private _schedules As ObservableCollection(Of AuroraScheduleSettingsBySite)
    Private _doorGroupAccessLevels As ObservableCollection(Of AuroraDoorGroupAccessLevel)
    Private _elevatorGroupAccessLevels As ObservableCollection(Of AuroraElevatorGroupAccessLevel)
    Private _valdaViaGroupAccessLevels As ObservableCollection(Of AuroraValdaViaGroupAccessLevel)

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' The ID of the site.
    ''' </summary>
    Public ReadOnly Property ID() As Guid
        Get
            ' Reads straight from the wrapped site, so it raises a NullReferenceException once
            ' Dispose has cleared _site. Equals and GetHashCode depend on it.
            Return _site.ID
        End Get
    End Property

    ''' <summary>
    ''' The name of the site.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return _site.Name
        End Get
    End Property

    ''' <summary>
    ''' The collection of groups belonging to this site.
    ''' </summary>
    Public ReadOnly Property Groups() As ObservableCollection(Of AuroraGroup)
        Get
            ' The first read builds the collection. Later reads return the same cached instance,
            ' which the handlers and Save/Refresh methods then update in place.
            loadGroups()
            Return _groups
        End Get
    End Property

    ''' <summary>
    ''' Builds _groups once, wrapping each site group and subscribing to its PropertyChanged so that
    ''' a change to Active can add or remove that group's access levels. No CollectionChanged
    ''' handler is attached to the site's group list, so this list holds the groups present when it
    ''' was built.
    ''' </summary>
    Private Sub loadGroups()
        If _groups Is Nothing Then
            ' CheckThreadUser runs before the principal is read. TryCast gives Nothing when the
            ' thread principal is not an AuroraUser, and the Start/End bracket is then skipped
            ' entirely.
            AuroraUser.CheckThreadUser()
            Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If u IsNot Nothing Then u.StartBaseClassOperation()
            Dim ex As Exception = Nothing
            Try
                ' The ObservableCollection constructor enumerates the query before the assignment
                ' happens. If wrapping any group throws, _groups stays Nothing and the next read
                ' of Groups tries the whole load again.
                _groups = New ObservableCollection(Of AuroraGroup)(From g As Valvivio.Group In _site.Groups
                                                                   Select New AuroraGroup(g))
                For Each grp As AuroraGroup In _groups
                    AddHandler grp.PropertyChanged, AddressOf GroupPropertyChanged
                Next
            Catch caughtEx As Exception
                ex = caughtEx
                If ex IsNot Nothing Then Throw ex
            Finally
                ' Runs whether loading succeeded or failed, so a failed load never leaves the
                ' user's operation open.
                If u IsNot Nothing Then u.EndBaseClassOperation()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The collection of optional fields belonging to this site.
    ''' </summary>
    Public ReadOnly Property OptionalFields() As ObservableCollection(Of AuroraOptionalField)
        Get
            ' Built once from the site's optional fields. From then on, the site collection's
            ' CollectionChanged events keep it current through OptionalFieldListChangedHandler.
            If _optionalFields Is Nothing Then
                AuroraUser.CheckThreadUser()
                Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
                If u IsNot Nothing Then u.StartBaseClassOperation()
                Try
                    _optionalFields = New ObservableCollection(Of AuroraOptionalField)(From optField As Valvivio.OptionalField In _site.OptionalFields
                                                                                       Select New AuroraOptionalField(optField))
                    ' The handler is attached after the snapshot is taken. Its Add branch skips
                    ' IDs that are already present, so a field that is both in the snapshot and in
                    ' a later Add event is not wrapped twice.
                    AddHandler _site.OptionalFields.CollectionChanged, AddressOf OptionalFieldListChangedHandler
                Catch ex As Exception
                    Throw ex
                Finally
                    If u IsNot Nothing Then u.EndBaseClassOperation()
                End Try
            End If
            Return _optionalFields
        End Get
    End Property

    ''' <summary>
    ''' The collection of access control units belonging to this site.
    ''' </summary>
    Public ReadOnly Property DoorControlUnits() As ObservableCollection(Of AuroraDoorControlUnit)
        Get
            loadDoorControlUnits()
            Return _acus
        End Get
    End Property

    ''' <summary>
    ''' TypeOf ... Is accepts ACU and any type derived from it. Each match is cast and wrapped with
    ''' Me as its parent site.
    ''' </summary>
    Private Sub loadDoorControlUnits()
        If _acus Is Nothing Then
            ' The principal is captured before CheckThreadUser and StartBaseClassOperation run. It
            ' is handed back to EndBaseClassOperation in the Finally block.
            Dim userPrincipal As IPrincipal = Threading.Thread.CurrentPrincipal
            AuroraUser.CheckThreadUser()
            Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If u IsNot Nothing Then u.StartBaseClassOperation()
            Try
                _acus = New ObservableCollection(Of AuroraDoorControlUnit)(From p As Valvivio.Panel In _site.Panels
                                                                           Where TypeOf p Is Valvivio.ACU
                                                                           Select New AuroraDoorControlUnit(DirectCast(p, Valvivio.ACU), Me))
                ' Panels added to or removed from the site after this point reach _acus through
                ' PanelListChangedHandler. Dispose removes this handler again.
                AddHandler _site.Panels.CollectionChanged, AddressOf PanelListChangedHandler
            Catch ex As Exception
                Throw ex
            Finally
                If u IsNot Nothing Then u.EndBaseClassOperation(userPrincipal)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The collection of ValdaVia door groups belonging to this site.
    ''' </summary>
    Public ReadOnly Property ValdaViaDoorGroups() As ObservableCollection(Of AuroraValdaViaDoorGroup)
        Get
            ' Every door group of the site is wrapped, with no filtering.
            ' DoorGroupListChangedHandler then keeps the list in step with the site's DoorGroups
            ' collection.
            If _valdaViaDoorGroups Is Nothing Then
                Dim userPrincipal As IPrincipal = Threading.Thread.CurrentPrincipal
                AuroraUser.CheckThreadUser()
                Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
                If u IsNot Nothing Then u.StartBaseClassOperation()
                Try
                    _valdaViaDoorGroups = New ObservableCollection(Of AuroraValdaViaDoorGroup)(From dg As Valvivio.DoorGroup In _site.DoorGroups
                                                                                         Select New AuroraValdaViaDoorGroup(dg, Me))
                    AddHandler _site.DoorGroups.CollectionChanged, AddressOf DoorGroupListChangedHandler
                Catch ex As Exception
                    Throw ex
                Finally
                    If u IsNot Nothing Then u.EndBaseClassOperation(userPrincipal)
                End Try
            End If
            Return _valdaViaDoorGroups
        End Get
    End Property

    Protected Friend ReadOnly Property HasLoadedValdaViaDoorGroups() As Boolean
        Get
            Return _valdaViaDoorGroups Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' The collection of banks belonging to this site.
    ''' </summary>
    Public ReadOnly Property ElevatorBanks() As ObservableCollection(Of AuroraElevatorBank)
        Get
            loadElevatorBanks()
            Return _banks
        End Get
    End Property

    ''' <summary>
    ''' Wraps each site bank with Me as parent. ElevatorGroupAccessLevels and the elevator
    ''' access-level handlers look up these wrappers to attach each level to its bank, so this list
    ''' must be loaded before they run.
    ''' </summary>
    Private Sub loadElevatorBanks()
        If _banks Is Nothing Then
            AuroraUser.CheckThreadUser()
            Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If u IsNot Nothing Then u.StartBaseClassOperation()
            Try
                _banks = New ObservableCollection(Of AuroraElevatorBank)(From b As Valvivio.Bank In _site.Banks
                                                                         Select New AuroraElevatorBank(b, Me))
                AddHandler _site.Banks.CollectionChanged, AddressOf BankListChangedHandler
            Catch ex As Exception
                Throw ex
            Finally
                If u IsNot Nothing Then u.EndBaseClassOperation()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The collection of schedules (Aurora terminology for time zones) belonging to this site.
    ''' </summary>
    Public ReadOnly Property Schedules() As ObservableCollection(Of AuroraScheduleSettingsBySite)
        Get
            loadSchedules()
            Return _schedules
        End Get
    End Property

    ''' <summary>
    ''' Example of the filter below: a site with settings for Always, AllDay, NotApplicable, one
    ''' ValdaVia schedule and one Valvivio schedule yields two wrappers. Any schedule whose TimeZone
    ''' has some other type is not exposed either.
    ''' </summary>
    Private Sub loadSchedules()
        If _schedules Is Nothing Then
            AuroraUser.CheckThreadUser()
            Dim userPrincipal As IPrincipal = Threading.Thread.CurrentPrincipal
            ' Here the user comes from GetCurrentAuroraUser rather than a TryCast of the thread
            ' principal. The Nothing check still decides whether the bracket runs.
            Dim user As AuroraUser = AuroraUser.GetCurrentAuroraUser()
            If user IsNot Nothing Then user.StartBaseClassOperation()
            Try
                ' Only ValdaVia and Valvivio schedule types are exposed. The built-in AllDay,
                ' NotApplicable and Always time zones are left out even though they pass the
                ' type test.
                _schedules = New ObservableCollection(Of AuroraScheduleSettingsBySite)(From tzSettings As Valvivio.TimeZoneSettingsBySite In _site.TimeZones
                                                                                       Where (tzSettings.TimeZone.Type = Valvivio.Enums.ScheduleTypes.ValdaViaSchedule OrElse tzSettings.TimeZone.Type = Valvivio.Enums.ScheduleTypes.ValvivioSchedule) AndAlso
                                                                                             (Not tzSettings.TimeZone.Equals(Valvivio.TimeZone.AllDay) AndAlso Not tzSettings.TimeZone.Equals(Valvivio.TimeZone.NotApplicable) AndAlso Not tzSettings.TimeZone.Equals(Valvivio.TimeZone.Always))
                                                                                       Select New AuroraScheduleSettingsBySite(tzSettings, Me))
                AddHandler _site.TimeZones.CollectionChanged, AddressOf TimeZonesListChangedHandler
            Catch ex As Exception
                Throw ex
            Finally
                If user IsNot Nothing Then user.EndBaseClassOperation(userPrincipal)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The collection of door group access levels for the site.
    ''' </summary>
    Public ReadOnly Property DoorGroupAccessLevels() As ObservableCollection(Of AuroraDoorGroupAccessLevel)
        Get
            ' Door control units, groups and schedules are brought up to date before the levels
            ' are wrapped. A collection not loaded yet is loaded for the first time. A loaded one
            ' is refreshed with keepChanges True, so its unsaved edits survive. Door control units
            ' are refreshed through _site.RefreshPanels directly rather than through
            ' RefreshAccessControlUnits.
            If _doorGroupAccessLevels Is Nothing Then
                If _acus Is Nothing Then
                    loadDoorControlUnits()
                Else
                    _site.RefreshPanels(True)
                End If
                If _groups Is Nothing Then
                    loadGroups()
                Else
                    RefreshGroups(True)
                End If
                If _schedules Is Nothing Then
                    loadSchedules()
                Else
                    RefreshSchedules(True)
                End If

                ' The load and refresh helpers above open and close their own brackets first. This
                ' bracket covers only the wrapping of the access levels.
                AuroraUser.CheckThreadUser()
                Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
                If u IsNot Nothing Then u.StartBaseClassOperation()
                Try
                    ' Only levels whose group is Active are wrapped. Example: with levels for
                    ' active group A and inactive group B, only A's levels appear. They are not
                    ' reloaded from here later; GroupActivePropertyChanged adds B's levels if B is
                    ' later saved as active.
                    _doorGroupAccessLevels = New ObservableCollection(Of AuroraDoorGroupAccessLevel)(From g As Valvivio.DoorGroupAccessLevel In _site.DoorGroupAccessLevels
                                                                                                     Where g.Group.Active
                                                                                                     Select New AuroraDoorGroupAccessLevel(Me, g))
                    AddHandler _site.DoorGroupAccessLevels.CollectionChanged, AddressOf DoorGroupAccessLevelsCollectionChangedHandler
                Catch ex As Exception
                    Throw ex
                Finally
                    If u IsNot Nothing Then u.EndBaseClassOperation()
                End Try
            End If
            Return _doorGroupAccessLevels
        End Get
    End Property

    ''' <summary>
    ''' The collection of elevator group access levels for the site.
    ''' </summary>
    Public ReadOnly Property ElevatorGroupAccessLevels() As ObservableCollection(Of AuroraElevatorGroupAccessLevel)
        Get
            ' Follows the same pattern as DoorGroupAccessLevels, but with elevator banks. Loaded
            ' banks are refreshed through _site.Banks.Refresh(True), which keeps their unsaved
            ' changes.
            If _elevatorGroupAccessLevels Is Nothing Then
                AuroraUser.CheckThreadUser()
                If _banks Is Nothing Then
                    loadElevatorBanks()
                Else
                    _site.Banks.Refresh(True)
                End If
                If _groups Is Nothing Then
                    loadGroups()
                Else
                    RefreshGroups(True)
                End If
                If _schedules Is Nothing Then
                    loadSchedules()
                Else
                    RefreshSchedules(True)
                End If
                Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
                If u IsNot Nothing Then u.StartBaseClassOperation()
                Try
                    ' Each level is paired with the bank wrapper that Equals its floor's Parent.
                    ' FirstOrDefault gives Nothing when no loaded bank matches, and the level is
                    ' then constructed with a Nothing bank.
                    _elevatorGroupAccessLevels = New ObservableCollection(Of AuroraElevatorGroupAccessLevel)(From g As Valvivio.ElevatorGroupAccessLevel In _site.ElevatorGroupAccessLevels
                                                                                                             Where g.Group.Active
                                                                                                             Select New AuroraElevatorGroupAccessLevel(ElevatorBanks.FirstOrDefault(Function(x) x.Equals(g.Floor.Parent)), g))
                    AddHandler _site.ElevatorGroupAccessLevels.CollectionChanged, AddressOf ElevatorGroupAccessLevelsCollectionChangedHandler
                Catch ex As Exception
                    Throw ex
                Finally
                    If u IsNot Nothing Then u.EndBaseClassOperation()
                End Try
            End If
            Return _elevatorGroupAccessLevels
        End Get
    End Property

    ''' <summary>
    ''' The collection of ValdaVia group access levels for the site.
    ''' </summary>
    Public ReadOnly Property ValdaViaGroupAccessLevels() As ObservableCollection(Of AuroraValdaViaGroupAccessLevel)
        Get
            ' All ValdaVia levels are wrapped, with no Active filter. Schedules and groups are not
            ' preloaded here, unlike in the door and elevator getters.
            If _valdaViaGroupAccessLevels Is Nothing Then
                AuroraUser.CheckThreadUser()
                Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
                If u IsNot Nothing Then u.StartBaseClassOperation()
                Dim ex As Exception = Nothing
                Try
                    _valdaViaGroupAccessLevels = New ObservableCollection(Of AuroraValdaViaGroupAccessLevel)(From g As Valvivio.ValdaViaGroupAccessLevel In _site.ValdaViaGroupAccessLevels
                                                                                                       Select New AuroraValdaViaGroupAccessLevel(Me, g))
                    AddHandler _site.ValdaViaGroupAccessLevels.CollectionChanged, AddressOf ValdaViaGroupAccessLevelsCollectionChangedHandler
                Catch caughtEx As Exception
                    ' The exception is held until after EndBaseClassOperation has run and is then
                    ' thrown. The effect is the same as ending the operation in a Finally block.
                    ex = caughtEx
                End Try
                If u IsNot Nothing Then u.EndBaseClassOperation()
                If ex IsNot Nothing Then Throw ex
            End If
            Return _valdaViaGroupAccessLevels
        End Get
    End Property

#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="AuroraSite" /> class.
    ''' </summary>
    ''' <param name="site">The site.</param>
    Friend Sub New(site As Valvivio.Site)
        ' Friend, so only code in this assembly creates wrappers. The site's PropertyChanged is
        ' forwarded through SitePropertyChanged from construction on, and Dispose unhooks it.
        AuroraUser.CheckThreadUser()
        _site = site
        AddHandler _site.PropertyChanged, AddressOf SitePropertyChanged
    End Sub

#End Region

#Region "Public Static Methods"

    ''' <summary>
    ''' Gets the sites available to the current user based on the thread
    ''' </summary>
    Public Shared Function GetSites() As ObservableCollection(Of AuroraSite)
        AuroraUser.CheckThreadUser()
        ' The collection comes from the thread's AuroraUser, after CheckThreadUser has run.
        Return AuroraUser.GetCurrentAuroraUser.Sites
    End Function

#End Region

#Region "Public Instance Methods"

    ''' <summary>
    ''' Saves all changes to <see cref="Schedules"></see>
    ''' </summary>
    Public Sub SaveSchedules()
        ' Every schedule is validated, and reading Schedules loads them if needed. A schedule also
        ' counts as invalid when its underlying settings were deleted elsewhere. Only when no
        ' schedule fails does TimeZones.Save run, saving all schedules in one call.
        Dim invalid As Boolean
        AuroraUser.CheckThreadUser()
        Dim userPrincipal As IPrincipal = System.Threading.Thread.CurrentPrincipal
        Dim u As AuroraUser = AuroraUser.GetCurrentAuroraUser
        If u IsNot Nothing Then u.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            Dim sb As New StringBuilder
            For Each s As AuroraScheduleSettingsBySite In Schedules
                If s.CheckForErrors(ex) Then
                    invalid = True
                    sb.AppendLine(s.Error)
                ElseIf s.GetTimeZoneSettingsBySite.WasDeleted Then
                    invalid = True
                    sb.AppendLine("The schedule you were working with was deleted by another user. Please refresh the schedules to view updated schedules.")
                End If
            Next

            If Not invalid Then
                _site.TimeZones.Save()
            Else
                ' Example: two schedules with errors E1 and E2 produce "Could not save the
                ' schedules.", a newline, "Please correct ... try again: ", a newline, then E1 and
                ' E2 each on its own line. The Catch captures this exception, Finally ends the
                ' operation, and the Throw after the block raises it again.
                Throw New ValidationException(String.Format("Could not save the schedules. {0}Please correct the following validation errors and try again: {0}{1}", Environment.NewLine, sb))
            End If
        Catch caughtEx As Exception
            ex = caughtEx
        Finally
            u.EndBaseClassOperation(userPrincipal)
        End Try
        If ex IsNot Nothing Then Throw ex
    End Sub

    ''' <summary>
    ''' Deletes the schedule.
    ''' </summary>
    ''' <param name="scheduleToDelete">The schedule to delete.</param>
    Public Sub DeleteSchedule(scheduleToDelete As AuroraScheduleSettingsBySite)
        AuroraUser.CheckThreadUser()
        Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If u IsNot Nothing Then u.StartBaseClassOperation()
        Try
            ' The deletion goes to the site's TimeZones collection. If that collection reports the
            ' removal, TimeZonesListChangedHandler removes and disposes the matching wrapper in
            ' Schedules.
            _site.TimeZones.Delete(scheduleToDelete.GetTimeZoneSettingsBySite())
        Catch ex As Exception
            Throw ex
        Finally
            If u IsNot Nothing Then u.EndBaseClassOperation()
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new <see cref="AuroraScheduleSettingsBySite"></see> object that is not added to the collection of <see cref="Schedules"></see> until <see cref="SaveSchedules"></see> is called
    ''' </summary>
    Public Function CreateSchedule() As AuroraScheduleSettingsBySite
        ' The parameterless form creates a Valvivio schedule.
        Return CreateSchedule(Enums.ScheduleTypes.ValvivioSchedule)
    End Function

    ''' <summary>
    ''' Creates a new <see cref="AuroraScheduleSettingsBySite"></see> object that is not added to the collection of <see cref="Schedules"></see> until <see cref="SaveSchedules"></see> is called
    ''' </summary>
    Public Function CreateSchedule(type As Enums.ScheduleTypes) As AuroraScheduleSettingsBySite
        AuroraUser.CheckThreadUser()
        Dim schedule As AuroraScheduleSettingsBySite = Nothing
        Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If u IsNot Nothing Then u.StartBaseClassOperation()
        Try
            Dim scheduleType As Valvivio.Enums.ScheduleTypes
            ' Any type other than ValdaViaSchedule, including values not listed in the
            ' enumeration, becomes ValvivioSchedule.
            Select Case type
                Case Enums.ScheduleTypes.ValdaViaSchedule
                    scheduleType = Valvivio.Enums.ScheduleTypes.ValdaViaSchedule
                Case Else
                    scheduleType = Valvivio.Enums.ScheduleTypes.ValvivioSchedule
            End Select
            ' The site collection creates the settings object, and a wrapper with Me as parent
            ' goes back to the caller. The schedule appears in Schedules only if
            ' TimeZonesListChangedHandler receives an Add for it.
            schedule = New AuroraScheduleSettingsBySite(_site.TimeZones.Create(scheduleType), Me)
        Catch ex As Exception
            Throw ex
        Finally
            If u IsNot Nothing Then u.EndBaseClassOperation()
        End Try
        Return schedule
    End Function

    ''' <summary>
    ''' Refreshes <see cref="Schedules"></see>
    ''' </summary>
    Public Sub RefreshSchedules()
        ' The parameterless form discards local changes (keepChanges False).
        RefreshSchedules(False)
    End Sub

    ''' <summary>
    ''' Refreshes <see cref="Schedules"></see>
    ''' </summary>
    Public Sub RefreshSchedules(keepChanges As Boolean)
        ' Does nothing when Schedules has never been read. With keepChanges False, errors are
        ' cleared before the reload and recomputed with CheckForErrors afterwards, so each
        ' schedule's error state matches the reloaded data. With keepChanges True, error state is
        ' left as it was.
        If _schedules IsNot Nothing Then
            AuroraUser.CheckThreadUser()
            Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If u IsNot Nothing Then u.StartBaseClassOperation()
            Dim ex As Exception = Nothing
            Try
                If Not keepChanges Then
                    For Each s As AuroraScheduleSettingsBySite In Schedules
                        s.ClearErrors()
                    Next
                End If
                _site.TimeZones.Refresh(keepChanges)
                If Not keepChanges Then
                    For Each s As AuroraScheduleSettingsBySite In Schedules
                        s.CheckForErrors(ex)
                    Next
                End If
            Catch caughtEx As Exception
                ex = caughtEx
                ' Raised again at once. The Finally still ends the user's operation first.
                Throw ex
            Finally
                If u IsNot Nothing Then u.EndBaseClassOperation()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Refreshes <see cref="DoorGroupAccessLevels"></see>
    ''' </summary>
    Public Sub RefreshDoorGroupAccessLevels()
        ' Defaults to discarding local changes.
        RefreshDoorGroupAccessLevels(False)
    End Sub

    ''' <summary>
    ''' Refreshes <see cref="ElevatorGroupAccessLevels"></see>
    ''' </summary>
    Public Sub RefreshElevatorGroupAccessLevels()
        ' Defaults to discarding local changes.
        RefreshElevatorGroupAccessLevels(False)
    End Sub

    ''' <summary>
    ''' Refreshes <see cref="ValdaViaGroupAccessLevels"></see>
    ''' </summary>
    Friend Sub RefreshValdaViaGroupAccessLevels()
        ' Defaults to discarding local changes.
        RefreshValdaViaGroupAccessLevels(False)
    End Sub

    ''' <summary>
    ''' Refreshes <see cref="DoorGroupAccessLevels"></see>
    ''' </summary>
    Public Sub RefreshDoorGroupAccessLevels(keepChanges As Boolean)
        ' Does nothing unless the levels were loaded. The modified levels are copied into a List
        ' before their flags are cleared. A deferred query filtered on WasModified would be empty
        ' after the clearing, and ResolveWasModified would then reach none of them. Example: of
        ' three levels with one modified, that one is cleared, the site reloads, and it alone is
        ' resolved afterwards.
        If _doorGroupAccessLevels IsNot Nothing Then
            AuroraUser.CheckThreadUser()
            Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If u IsNot Nothing Then u.StartBaseClassOperation()
            Try
                Dim modifiedGals As List(Of AuroraDoorGroupAccessLevel) = Nothing
                If Not keepChanges Then
                    modifiedGals = New List(Of AuroraDoorGroupAccessLevel)(From gal As AuroraDoorGroupAccessLevel In _doorGroupAccessLevels
                                                                           Where gal.WasModified
                                                                           Select gal)
                    For Each mgal As AuroraDoorGroupAccessLevel In modifiedGals
                        mgal.ClearWasModified()
                    Next
                End If
                ' With keepChanges True, no flags are touched, and the site refresh keeps the
                ' pending edits.
                _site.DoorGroupAccessLevels.Refresh(keepChanges)
                If Not keepChanges AndAlso modifiedGals IsNot Nothing AndAlso modifiedGals.Count > 0 Then
                    For Each mgal As AuroraDoorGroupAccessLevel In modifiedGals
                        mgal.ResolveWasModified()
                    Next
                End If
            Catch ex As Exception
                Throw ex
            Finally
                If u IsNot Nothing Then u.EndBaseClassOperation()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Refreshes <see cref="ElevatorGroupAccessLevels"></see>
    ''' </summary>
    Public Sub RefreshElevatorGroupAccessLevels(keepChanges As Boolean)
        ' Works like RefreshDoorGroupAccessLevels: modified levels are copied to a List, their
        ' flags are cleared, the site reloads, and the copied levels are resolved.
        If _elevatorGroupAccessLevels IsNot Nothing Then
            AuroraUser.CheckThreadUser()
            Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If u IsNot Nothing Then u.StartBaseClassOperation()
            Try
                Dim modifiedEgals As List(Of AuroraElevatorGroupAccessLevel) = Nothing
                If Not keepChanges Then
                    modifiedEgals = New List(Of AuroraElevatorGroupAccessLevel)(From egal As AuroraElevatorGroupAccessLevel In _elevatorGroupAccessLevels
                                                                                Where egal.WasModified
                                                                                Select egal)
                    For Each megal As AuroraElevatorGroupAccessLevel In modifiedEgals
                        megal.ClearWasModified()
                    Next
                End If
                _site.ElevatorGroupAccessLevels.Refresh(keepChanges)
                If Not keepChanges AndAlso modifiedEgals IsNot Nothing AndAlso modifiedEgals.Count > 0 Then
                    For Each megal As AuroraElevatorGroupAccessLevel In modifiedEgals
                        megal.ResolveWasModified()
                    Next
                End If
            Catch ex As Exception
                Throw ex
            Finally
                If u IsNot Nothing Then u.EndBaseClassOperation()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Refreshes <see cref="ValdaViaGroupAccessLevels"></see>
    ''' </summary>
    Public Sub RefreshValdaViaGroupAccessLevels(keepChanges As Boolean)
        ' ValdaVia levels track error state rather than modified flags here. Errors are cleared
        ' before the reload and rechecked after it when keepChanges is False.
        If _valdaViaGroupAccessLevels IsNot Nothing Then
            AuroraUser.CheckThreadUser()
            Dim userPrincipal As IPrincipal = Threading.Thread.CurrentPrincipal
            Dim u As AuroraUser = AuroraUser.GetCurrentAuroraUser()
            If u IsNot Nothing Then u.StartBaseClassOperation()
            Dim ex As Exception = Nothing
            Try
                If Not keepChanges AndAlso _valdaViaGroupAccessLevels IsNot Nothing Then
                    For Each vgal As AuroraValdaViaGroupAccessLevel In _valdaViaGroupAccessLevels
                        vgal.ClearErrors()
                    Next
                End If
                If _valdaViaGroupAccessLevels IsNot Nothing Then
                    _site.ValdaViaGroupAccessLevels.Refresh(keepChanges)
                End If
                If Not keepChanges AndAlso _valdaViaGroupAccessLevels IsNot Nothing Then
                    For Each vgal As AuroraValdaViaGroupAccessLevel In _valdaViaGroupAccessLevels
                        vgal.CheckForErrors(ex)
                    Next
                End If
            Catch caughtEx As Exception
                ex = caughtEx
                Throw ex
            Finally
                ' Gets the principal captured before StartBaseClassOperation ran.
                If u IsNot Nothing Then u.EndBaseClassOperation(userPrincipal)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rejects all the changes to <see cref="DoorGroupAccessLevels"></see> since the last time they were saved
    ''' </summary>
    Public Sub UndoChangesToDoorGroupAccessLevels()
        ' No operation bracket is opened here. ToList fixes the set of modified levels before
        ' their flags are cleared. After the site collection's RejectChanges, only those levels
        ' get ResetMembersFromBase.
        If _doorGroupAccessLevels IsNot Nothing Then
            Dim modifiedGals As List(Of AuroraDoorGroupAccessLevel) = (From gal As AuroraDoorGroupAccessLevel In _doorGroupAccessLevels
                                                                       Where gal.WasModified
                                                                       Select gal).ToList
            For Each mgal As AuroraDoorGroupAccessLevel In modifiedGals
                mgal.ClearWasModified()
            Next
            _site.DoorGroupAccessLevels.RejectChanges()
            For Each gal As AuroraDoorGroupAccessLevel In modifiedGals
                gal.ResetMembersFromBase()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rejects all the changes to <see cref="ElevatorGroupAccessLevels"></see> since the last time they were saved
    ''' </summary>
    Public Sub UndoChangesToElevatorGroupAccessLevels()
        ' Same sequence as UndoChangesToDoorGroupAccessLevels: copy the modified levels, clear
        ' their flags, reject at the site, then reset only those wrappers.
        If _elevatorGroupAccessLevels IsNot Nothing Then
            Dim modifiedEgals As List(Of AuroraElevatorGroupAccessLevel) = (From egal As AuroraElevatorGroupAccessLevel In _elevatorGroupAccessLevels
                                                                            Where egal.WasModified
                                                                            Select egal).ToList
            For Each megal As AuroraElevatorGroupAccessLevel In modifiedEgals
                megal.ClearWasModified()
            Next
            _site.ElevatorGroupAccessLevels.RejectChanges()
            For Each egal As AuroraElevatorGroupAccessLevel In modifiedEgals
                egal.ResetMembersFromBase()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Saves changes all changes to <see cref="DoorGroupAccessLevels"></see>
    ''' </summary>
    Public Sub SaveDoorGroupAccessLevels()
        ' Does nothing except open and close the bracket when the levels were never loaded. Only
        ' modified levels are validated, and any error blocks the save with a ValidationException
        ' listing every message. The save itself is one call on the site for all door levels.
        Dim invalid As Boolean
        AuroraUser.CheckThreadUser()
        Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If u IsNot Nothing Then u.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            If _doorGroupAccessLevels IsNot Nothing AndAlso _site IsNot Nothing Then
                ' A deferred query, so each loop over modifiedGals, and the FirstOrDefault in the
                ' Catch, re-tests WasModified at that moment.
                Dim modifiedGals As IEnumerable(Of AuroraDoorGroupAccessLevel) = From gal As AuroraDoorGroupAccessLevel In _doorGroupAccessLevels
                                                                                 Where gal.WasModified
                                                                                 Select gal
                Dim sb As New StringBuilder
                For Each mgal As AuroraDoorGroupAccessLevel In modifiedGals
                    If mgal.CheckForErrors(ex) Then
                        invalid = True
                        sb.AppendLine(mgal.Error)
                    End If
                Next
                If Not invalid Then
                    Try
                        _site.SaveGroupAccessLevels(Valvivio.Enums.GroupAccessLevelTypes.Door)

                        ' Reached only when the save did not throw. Each level still has its flag
                        ' set as the query yields it, and the flag is then cleared.
                        For Each mgal As AuroraDoorGroupAccessLevel In modifiedGals
                            mgal.ClearWasModified()
                        Next
                    Catch kve As Valvivio.ValvivioValidationException
                        ' This exception is not raised again. Its errors are routed back to the
                        ' matching modified wrappers through ErrorDetected, and the method returns
                        ' normally. Only errors whose instance is exactly a DoorGroupAccessLevel
                        ' are considered. Example: an error naming properties TimeZone and Group
                        ' gives two calls, for "Schedule" and "Group".
                        For Each err As Valvivio.ValvivioValidationError In kve.InvalidPropertyErrors
                            If err.Instance.GetType = GetType(Valvivio.DoorGroupAccessLevel) Then
                                Dim errorGal As Valvivio.DoorGroupAccessLevel = CType(err.Instance, Valvivio.DoorGroupAccessLevel)
                                Dim dgal As AuroraDoorGroupAccessLevel = modifiedGals.FirstOrDefault(Function(x) x.Equals(errorGal))
                                If dgal IsNot Nothing Then
                                    For Each propName As String In err.PropertyNames
                                        ' The site names this property TimeZone, while the wrapper
                                        ' reports it as Schedule.
                                        If propName = "TimeZone" Then propName = "Schedule"
                                        dgal.ErrorDetected(propName, err.ErrorMessage)
                                    Next
                                End If
                            End If
                        Next
                    Catch keValvivioConcurrencyException As Valvivio.ValvivioConcurrencyException
                        ' Replaced with a message that tells the user to refresh. The outer Catch
                        ' raises it again after the Finally has ended the operation.
                        Throw New Valvivio.ValvivioConcurrencyException(String.Format("Could not save the group access levels. Another user has made modifications to some or all of the door group access levels that you have also modified. Please refresh the door group access levels and indicate if you want to keep your changes or take the other user's changes."))
                    Catch keValvivioDatabaseException As Valvivio.ValvivioDatabaseException
                        ' Passed on unchanged to the outer Catch.
                        Throw
                    End Try
                Else
                    ' Raised inside the outer Try, so it is caught, raised again, and the Finally
                    ' ends the operation before the caller sees it.
                    Throw New ValidationException(String.Format("Could not save the group access levels. {0}Please correct the following validation errors and try again: {0}{1}", Environment.NewLine, sb))
                End If
            End If
        Catch caughtEx As Exception
            ex = caughtEx
            Throw ex
        Finally
            If u IsNot Nothing Then u.EndBaseClassOperation()
        End Try
    End Sub

    ''' <summary>
    ''' Saves changes all changes to <see cref="ElevatorGroupAccessLevels"></see>
    ''' </summary>
    Public Sub SaveElevatorGroupAccessLevels()
        ' Mirrors SaveDoorGroupAccessLevels for elevator levels. Only modified levels are
        ' validated, the save is one site call of type Elevator, and validation errors from the
        ' site are mapped back to wrappers with TimeZone renamed to Schedule.
        Dim invalid As Boolean
        AuroraUser.CheckThreadUser()
        Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If u IsNot Nothing Then u.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            If _elevatorGroupAccessLevels IsNot Nothing AndAlso _site IsNot Nothing Then
                Dim modifiedEgals As IEnumerable(Of AuroraElevatorGroupAccessLevel) = From egal As AuroraElevatorGroupAccessLevel In _elevatorGroupAccessLevels
                                                                                      Where egal.WasModified
                                                                                      Select egal
                Dim sb As New StringBuilder
                For Each megal As AuroraElevatorGroupAccessLevel In modifiedEgals
                    If megal.CheckForErrors(ex) Then
                        invalid = True
                        sb.AppendLine(megal.Error)
                    End If
                Next
                If Not invalid Then
                    Try
                        _site.SaveGroupAccessLevels(Valvivio.Enums.GroupAccessLevelTypes.Elevator)

                        For Each megal As AuroraElevatorGroupAccessLevel In modifiedEgals
                            megal.ClearWasModified()
                        Next
                    Catch kve As Valvivio.ValvivioValidationException
                        For Each err As Valvivio.ValvivioValidationError In kve.InvalidPropertyErrors
                            ' Only errors whose instance is exactly an ElevatorGroupAccessLevel
                            ' are matched against the modified wrappers. Others are ignored.
                            If err.Instance.GetType = GetType(Valvivio.ElevatorGroupAccessLevel) Then
                                Dim errorEgal As Valvivio.ElevatorGroupAccessLevel = CType(err.Instance, Valvivio.ElevatorGroupAccessLevel)
                                Dim egal As AuroraElevatorGroupAccessLevel = modifiedEgals.FirstOrDefault(Function(x) x.Equals(errorEgal))
                                If egal IsNot Nothing Then
                                    For Each propName As String In err.PropertyNames
                                        If propName = "TimeZone" Then propName = "Schedule"
                                        egal.ErrorDetected(propName, err.ErrorMessage)
                                    Next
                                End If
                            End If
                        Next
                    Catch keValvivioConcurrencyException As Valvivio.ValvivioConcurrencyException
                        ' The concurrency failure is replaced with a message asking the user to
                        ' refresh. The outer Catch raises it again.
                        Throw New Valvivio.ValvivioConcurrencyException(String.Format("Could not save the group access levels. Another user has made modifications to some or all of the elevator group access levels that you have also modified. Please refresh the elevator group access levels and indicate if you want to keep your changes or take the other user's changes."))
                    Catch keValvivioDatabaseException As Valvivio.ValvivioDatabaseException
                        Throw
                    End Try
                Else
                    Throw New ValidationException(String.Format("Could not save the group access levels. {0}Please correct the following validation errors and try again: {0}{1}", Environment.NewLine, sb))
                End If
            End If
        Catch caughtEx As Exception
            ex = caughtEx
            Throw ex
        Finally
            If u IsNot Nothing Then u.EndBaseClassOperation()
        End Try
    End Sub

    ''' <summary>
    ''' Saves changes all changes to <see cref="ValdaViaGroupAccessLevels"></see>
    ''' </summary>
    Public Sub SaveValdaViaGroupAccessLevels()
        ' ValdaVia levels are saved with their own site call. No site validation exception is
        ' mapped back to wrappers here.
        AuroraUser.CheckThreadUser()
        Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If u IsNot Nothing Then u.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Dim sb As StringBuilder
        Dim invalid As Boolean
        Try
            sb = New StringBuilder
            If _valdaViaGroupAccessLevels IsNot Nothing AndAlso _site IsNot Nothing Then
                ' Unlike the door and elevator saves, every loaded ValdaVia level is validated,
                ' not only modified ones. No modified flags are cleared after saving.
                For Each vgal As AuroraValdaViaGroupAccessLevel In _valdaViaGroupAccessLevels
                    If vgal.CheckForErrors(ex) Then
                        invalid = True
                        sb.AppendLine(vgal.Error)
                    End If
                Next
            End If
            If Not invalid Then
                ' The save sits outside the loaded check. If ValdaViaGroupAccessLevels was never
                ' read, nothing is validated, invalid stays False, and the save still runs.
                _site.SaveGroupAccessLevels(Valvivio.Enums.GroupAccessLevelTypes.ValdaVia)
            Else
                Throw New ValidationException(String.Format("Could not save the group access levels. {0}Please correct the following validation errors and try again: {0}{1}", Environment.NewLine, sb))
            End If
        Catch caughtEx As Exception
            ex = caughtEx
            Throw ex
        Finally
            If u IsNot Nothing Then u.EndBaseClassOperation()
        End Try
    End Sub

    ''' <summary>
    ''' Rejects all the changes to <see cref="ValdaViaGroupAccessLevels"></see> since the last time they were saved
    ''' </summary>
    Public Sub UndoChangesToValdaViaGroupAccessLevels()
        ' Same sequence as the other Undo methods: the modified levels are copied to a List, their
        ' flags cleared, the site rejects changes, and then only those wrappers are reset.
        If _valdaViaGroupAccessLevels IsNot Nothing Then
            Dim modifiedVgals As List(Of AuroraValdaViaGroupAccessLevel) = (From vgal As AuroraValdaViaGroupAccessLevel In _valdaViaGroupAccessLevels
                                                                         Where vgal.WasModified
                                                                         Select vgal).ToList
            For Each mvgal As AuroraValdaViaGroupAccessLevel In modifiedVgals
                mvgal.ClearWasModified()
            Next
            _site.ValdaViaGroupAccessLevels.RejectChanges()
            For Each vgal As AuroraValdaViaGroupAccessLevel In modifiedVgals
                vgal.ResetMembersFromBase()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Refreshes <see cref="DoorControlUnits"></see>
    ''' </summary>
    Public Sub RefreshAccessControlUnits()
        ' Defaults to discarding changes and refreshing devices too.
        RefreshAccessControlUnits(False)
    End Sub

    ''' <summary>
    ''' Refreshes <see cref="DoorControlUnits"></see>
    ''' </summary>
    Friend Sub RefreshAccessControlUnits(keepChanges As Boolean)
        ' Device refresh defaults to True.
        RefreshAccessControlUnits(keepChanges, True)
    End Sub

    ''' <summary>
    ''' Refreshes <see cref="DoorControlUnits"></see>
    ''' </summary>
    ''' <param name="refreshAccessControlUnitDevices">True to refresh access control unit devices, false otherwise.</param>
    Friend Sub RefreshAccessControlUnits(keepChanges As Boolean, refreshAccessControlUnitDevices As Boolean)
        ' Runs when either door control units or elevator banks have been loaded. The whole site
        ' Panels collection is refreshed. PanelListChangedHandler then applies any added or
        ' removed ACUs to _acus.
        If _acus IsNot Nothing Or _banks IsNot Nothing Then
            AuroraUser.CheckThreadUser()
            Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If u IsNot Nothing Then u.StartBaseClassOperation()
            Try
                _site.Panels.Refresh(keepChanges, refreshAccessControlUnitDevices)
            Catch ex As Exception
                Throw ex
            Finally
                If u IsNot Nothing Then u.EndBaseClassOperation()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Deletes the door control unit.
    ''' </summary>
    ''' <param name="doorControlUnitToDelete">The door control unit to delete.</param>
    Friend Sub DeleteDoorControlUnit(doorControlUnitToDelete As Valvivio.ACU)
        ' Takes the raw ACU rather than its wrapper. If the Panels collection reports the removal,
        ' PanelListChangedHandler removes and disposes the matching wrapper.
        AuroraUser.CheckThreadUser()
        Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If u IsNot Nothing Then u.StartBaseClassOperation()
        Try
            _site.Panels.Delete(doorControlUnitToDelete)
        Catch ex As Exception
            Throw ex
        Finally
            If u IsNot Nothing Then u.EndBaseClassOperation()
        End Try
    End Sub

    ''' <summary>
    ''' Saves changes all changes to <see cref="Groups"></see>
    ''' </summary>
    Public Sub SaveGroups()
        ' Every group is validated, not only modified ones, and reading Groups loads them if
        ' needed. A concurrency failure is replaced with a message asking the user to refresh. The
        ' cleanup loop after the Try runs only when no exception escaped.
        Dim invalid As Boolean
        AuroraUser.CheckThreadUser()
        Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If u IsNot Nothing Then u.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            Dim sb As New StringBuilder
            For Each grp As AuroraGroup In Groups
                If grp.CheckForErrors(ex) Then
                    invalid = True
                    sb.AppendLine(grp.Error)
                End If
            Next
            If Not invalid Then
                _site.Groups.Save()
            Else
                Throw New ValidationException(String.Format("Could not save the groups. {0}Please correct the following validation errors and try again: {0}{1}", Environment.NewLine, sb))
            End If
        Catch keValvivioConcurrencyException As Valvivio.ValvivioConcurrencyException
            Throw New Valvivio.ValvivioConcurrencyException(String.Format("Could not save the groups. Another user has made modifications to some or all of the groups that you have also modified. Please refresh the groups and indicate if you want to keep your changes or take the other user's changes."))
        Catch caughtEx As Exception
            ex = caughtEx
            Throw ex
        Finally
            If u IsNot Nothing Then u.EndBaseClassOperation()
        End Try
        ' WasModified is cleared before GroupActivePropertyChanged is called, because that method
        ' ignores groups that are still marked modified. This is where a saved Active change takes
        ' effect. The call is harmless for groups whose Active did not change: it adds levels only
        ' when none exist for the group and removes them only when some exist. Example: saving
        ' group G as inactive removes and disposes G's door and elevator level wrappers.
        For Each grp As AuroraGroup In _groups
            If grp.WasModified Then
                grp.ClearWasModified()
                GroupActivePropertyChanged(grp)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Refreshes <see cref="Groups"></see>
    ''' </summary>
    Public Sub RefreshGroups()
        RefreshGroups(False)
    End Sub

    ''' <summary>
    ''' Refreshes <see cref="Groups"></see>
    ''' </summary>
    Public Sub RefreshGroups(keepChanges As Boolean)
        ' Has no loaded guard, so reading Groups here loads the groups if needed. With keepChanges
        ' False, every group's flag is cleared before the reload and ResolveWasModified runs on
        ' every group afterwards, not just the previously modified ones.
        AuroraUser.CheckThreadUser()
        Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If u IsNot Nothing Then u.StartBaseClassOperation()
        Try
            If Not keepChanges Then
                For Each grp As AuroraGroup In Groups
                    grp.ClearWasModified()
                Next
            End If
            _site.Groups.Refresh(keepChanges)
            If Not keepChanges Then
                For Each grp As AuroraGroup In Groups
                    grp.ResolveWasModified()
                Next
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If u IsNot Nothing Then u.EndBaseClassOperation()
        End Try
    End Sub

    ''' <summary>
    ''' Rejects all the changes to <see cref="Groups"></see> since the last time they were saved
    ''' </summary>
    Public Sub UndoChangesToGroups()
        ' Same sequence as the other Undo methods: the modified groups are copied to a List, their
        ' flags cleared, the site rejects changes, and only those groups are reset. Groups whose
        ' Active flag reverts are not passed to GroupActivePropertyChanged here.
        If _groups IsNot Nothing Then
            Dim modifiedGroups As List(Of AuroraGroup) = (From grp As AuroraGroup In _groups
                                                          Where grp.WasModified
                                                          Select grp).ToList
            For Each grp As AuroraGroup In modifiedGroups
                grp.ClearWasModified()
            Next
            _site.Groups.RejectChanges()
            For Each grp As AuroraGroup In modifiedGroups
                grp.ResetMembersFromBase()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Creates a new <see cref="AuroraElevatorBank"></see> for the specified number of floors
    ''' </summary>
    ''' <param name="numberOfFloors">The number of floors.</param>
    Public Function CreateBank(numberOfFloors As Integer) As AuroraElevatorBank
        AuroraUser.CheckThreadUser()
        ' Only a count of zero is rejected here, before any operation is opened. Other values go
        ' straight to Banks.Create.
        If numberOfFloors = 0 Then Throw New ArgumentException("You must supply a number of floors", "NumberOfFloors")
        Dim bc As AuroraElevatorBank = Nothing
        Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If u IsNot Nothing Then u.StartBaseClassOperation()
        Try
            Dim bank As Valvivio.Bank = _site.Banks.Create(numberOfFloors)
            ' Unlike schedules, a new bank is saved immediately after creation. The returned
            ' wrapper has Me as its parent.
            bank.Save(Nothing)
            bc = New AuroraElevatorBank(bank, Me)
        Catch ex As Exception
            Throw ex
        Finally
            If u IsNot Nothing Then u.EndBaseClassOperation()
        End Try
        Return bc
    End Function

    ''' <summary>
    ''' Refreshes <see cref="ElevatorBanks"></see>
    ''' </summary>
    Public Sub RefreshBanks()
        RefreshBanks(False)
    End Sub

    ''' <summary>
    ''' Refreshes <see cref="ElevatorBanks"></see>
    ''' </summary>
    Public Sub RefreshBanks(keepChanges As Boolean)
        ' Does nothing unless the banks were loaded. With keepChanges False, bank errors are
        ' cleared before the reload and rechecked after it.
        If _banks IsNot Nothing Then
            AuroraUser.CheckThreadUser()
            Dim u As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If u IsNot Nothing Then u.StartBaseClassOperation()
            Dim ex As Exception = Nothing
            Try
                If Not keepChanges Then
                    For Each bank As AuroraElevatorBank In _banks
                        bank.ClearErrors()
                    Next
                End If
                _site.Banks.Refresh(keepChanges)
                If Not keepChanges Then
                    For Each bank As AuroraElevatorBank In _banks
                        bank.CheckForErrors(ex)
                    Next
                End If
            Catch caughtEx As Exception
                ex = caughtEx
                Throw ex
            Finally
                If u IsNot Nothing Then u.EndBaseClassOperation()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns a string that represents the current object.
    ''' </summary>
    ''' <returns>
    ''' A string that represents the current object.
    ''' </returns>
    Public Overrides Function ToString() As String
        ' The only member that tolerates a disposed wrapper: it returns an empty string instead of
        ' reading _site.
        If _site Is Nothing Then Return String.Empty

        Return _site.Name
    End Function

#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' Gives assembly code the wrapped site object. Returns Nothing after Dispose.
    ''' </summary>
    Friend Function GetSite() As Valvivio.Site
        Return _site
    End Function

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Occurs when a property value changes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Re-raises a site property change only when this class has a property of the same name.
    ''' Example: a change to "Name" is forwarded, and listeners reading Name get the new value from
    ''' _site. A site property with no counterpart here is dropped.
    ''' </summary>
    Private Sub SitePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If Not TypeDescriptor.GetProperties(Me)(e.PropertyName) Is Nothing Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
        End If
    End Sub

    ''' <summary>
    ''' Only Active changes matter. Other group property changes are ignored here.
    ''' </summary>
    Private Sub GroupPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "Active" Then
            GroupActivePropertyChanged(DirectCast(sender, AuroraGroup))
        End If
    End Sub

    ''' <summary>
    ''' Acts only on groups without unsaved changes, and only on access-level collections that are
    ''' already loaded. When a group becomes active and has no wrappers yet, every site level for
    ''' that group is wrapped and added. When it becomes inactive, all of its wrappers are removed
    ''' and disposed. A group that already has at least one wrapper gets none added.
    ''' </summary>
    Private Sub GroupActivePropertyChanged(changedGrp As AuroraGroup)
        If changedGrp IsNot Nothing AndAlso Not changedGrp.WasModified Then
            'Make sure the EGAL is loaded correctly
            If _elevatorGroupAccessLevels IsNot Nothing Then
                If changedGrp.Active Then
                    If _elevatorGroupAccessLevels.FirstOrDefault(Function(egal) egal.Group.Equals(changedGrp)) Is Nothing Then
                        ' Site levels are matched against the raw group through GetGroup. Each
                        ' level is paired with its bank the same way the ElevatorGroupAccessLevels
                        ' getter does it.
                        Dim gals As List(Of AuroraElevatorGroupAccessLevel) = (From gal As Valvivio.ElevatorGroupAccessLevel In _site.ElevatorGroupAccessLevels
                                                                               Where gal.Group.Equals(changedGrp.GetGroup)
                                                                               Select New AuroraElevatorGroupAccessLevel(ElevatorBanks.FirstOrDefault(Function(x) x.Equals(gal.Floor.Parent)), gal)).ToList
                        For Each egal As AuroraElevatorGroupAccessLevel In gals
                            _elevatorGroupAccessLevels.Add(egal)
                        Next
                    End If
                Else
                    If _elevatorGroupAccessLevels.FirstOrDefault(Function(egal) egal.Group.Equals(changedGrp)) IsNot Nothing Then
                        ' The matches are copied to a List first, because removing items from an
                        ' ObservableCollection while enumerating it raises an
                        ' InvalidOperationException.
                        Dim egals As List(Of AuroraElevatorGroupAccessLevel) = (From g As AuroraElevatorGroupAccessLevel In _elevatorGroupAccessLevels
                                                                                Where g.Group.Equals(changedGrp)
                                                                                Select g).ToList
                        For Each egal As AuroraElevatorGroupAccessLevel In egals
                            _elevatorGroupAccessLevels.Remove(egal)
                            egal.Dispose()
                        Next
                    End If
                End If
            End If

            'Make sure the DGAL is loaded correctly
            If _doorGroupAccessLevels IsNot Nothing Then
                If changedGrp.Active Then
                    If _doorGroupAccessLevels.FirstOrDefault(Function(dgal) dgal.Group.Equals(changedGrp)) Is Nothing Then
                        Dim gals As List(Of AuroraDoorGroupAccessLevel) = (From gal As Valvivio.DoorGroupAccessLevel In _site.DoorGroupAccessLevels
                                                                           Where gal.Group.Equals(changedGrp.GetGroup)
                                                                           Select New AuroraDoorGroupAccessLevel(Me, gal)).ToList
                        For Each dgal As AuroraDoorGroupAccessLevel In gals
                            _doorGroupAccessLevels.Add(dgal)
                        Next
                    End If
                Else
                    If _doorGroupAccessLevels.FirstOrDefault(Function(gal) gal.Group.Equals(changedGrp)) IsNot Nothing Then
                        ' Copied to a List before removal for the same enumeration reason as the
                        ' elevator branch above.
                        Dim dgals As List(Of AuroraDoorGroupAccessLevel) = (From g As AuroraDoorGroupAccessLevel In _doorGroupAccessLevels
                                                                            Where g.Group.Equals(changedGrp)
                                                                            Select g).ToList
                        For Each dgal As AuroraDoorGroupAccessLevel In dgals
                            _doorGroupAccessLevels.Remove(dgal)
                            dgal.Dispose()
                        Next
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only Add and Remove actions are handled. Reset, Replace and Move change nothing here.
    ''' Wrappers are matched to site fields by ID, and an Add for an ID already present is ignored.
    ''' </summary>
    Private Sub OptionalFieldListChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each optField As Valvivio.OptionalField In e.NewItems
                    Dim optID As Guid = optField.ID
                    If _optionalFields.FirstOrDefault(Function(x) x.Equals(optID)) Is Nothing Then
                        _optionalFields.Add(New AuroraOptionalField(optField))
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each optField As Valvivio.OptionalField In e.OldItems
                    Dim optID As Guid = optField.ID
                    Dim field As AuroraOptionalField = _optionalFields.FirstOrDefault(Function(x) x.Equals(optID))
                    If field IsNot Nothing Then
                        _optionalFields.Remove(field)
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Panels are matched by exact runtime type. ECU and ICU panels fall into empty cases, and any
    ''' other type matches no case at all, so only ACUs change _acus. A removed ACU's wrapper is
    ''' also disposed.
    ''' </summary>
    Private Sub PanelListChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each p In e.NewItems
                    Select Case p.GetType
                        Case GetType(Valvivio.ACU)
                            Dim newAcu As Valvivio.ACU = CType(p, Valvivio.ACU)
                            Dim acuId As Guid = newAcu.ID
                            If _acus.FirstOrDefault(Function(x) x.Equals(acuId)) Is Nothing Then
                                _acus.Add(New AuroraDoorControlUnit(newAcu, Me))
                            End If
                        Case GetType(Valvivio.ECU)

                        Case GetType(Valvivio.ICU)

                    End Select
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each p In e.OldItems
                    Select Case p.GetType
                        Case GetType(Valvivio.ACU)
                            ' p is typed Object, so id is resolved late-bound at run time.
                            Dim rdAcuId As Guid = p.id
                            Dim acu As AuroraDoorControlUnit = _acus.FirstOrDefault(Function(x) x.Equals(rdAcuId))
                            If acu IsNot Nothing Then
                                _acus.Remove(acu)
                                acu.Dispose()
                            End If
                        Case GetType(Valvivio.ECU)

                        Case GetType(Valvivio.ICU)

                    End Select
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Door groups are matched by exact type and by ID. An Add for an ID already present is
    ''' skipped, so a group is never wrapped twice.
    ''' </summary>
    Private Sub DoorGroupListChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each p In e.NewItems
                    If p.GetType = GetType(Valvivio.DoorGroup) Then
                        Dim newDG As Valvivio.DoorGroup = CType(p, Valvivio.DoorGroup)
                        Dim dgID As Guid = newDG.ID
                        If _valdaViaDoorGroups.FirstOrDefault(Function(x) x.Equals(dgID)) Is Nothing Then
                            _valdaViaDoorGroups.Add(New AuroraValdaViaDoorGroup(newDG, Me))
                        End If
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each p In e.OldItems
                    If p.GetType = GetType(Valvivio.DoorGroup) Then
                        Dim rdDGID As Guid = p.id
                        Dim dg As AuroraValdaViaDoorGroup = _valdaViaDoorGroups.FirstOrDefault(Function(x) x.Equals(rdDGID))
                        If dg IsNot Nothing Then
                            _valdaViaDoorGroups.Remove(dg)
                        End If
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Banks are matched by exact type and by ID. An Add for an ID already present is skipped.
    ''' </summary>
    Private Sub BankListChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each p In e.NewItems
                    If p.GetType = GetType(Valvivio.Bank) Then
                        Dim newBank As Valvivio.Bank = CType(p, Valvivio.Bank)
                        Dim bankID As Guid = newBank.ID
                        If _banks.FirstOrDefault(Function(x) x.Equals(bankID)) Is Nothing Then
                            _banks.Add(New AuroraElevatorBank(newBank, Me))
                        End If
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each p In e.OldItems
                    If p.GetType = GetType(Valvivio.Bank) Then
                        Dim rdBankID As Guid = p.id
                        Dim bank As AuroraElevatorBank = _banks.FirstOrDefault(Function(x) x.Equals(rdBankID))
                        If bank IsNot Nothing Then
                            _banks.Remove(bank)
                        End If
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Wrappers are compared directly with the site's settings objects. Added settings are wrapped
    ''' without the type and built-in filter that loadSchedules applies. A removed schedule's
    ''' wrapper is also disposed.
    ''' </summary>
    Private Sub TimeZonesListChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each tz As Valvivio.TimeZoneSettingsBySite In e.NewItems
                    If _schedules.FirstOrDefault(Function(x) x.Equals(tz)) Is Nothing Then
                        _schedules.Add(New AuroraScheduleSettingsBySite(tz, Me))
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each tz As Valvivio.TimeZoneSettingsBySite In e.OldItems
                    Dim tze As AuroraScheduleSettingsBySite = _schedules.FirstOrDefault(Function(x) x.Equals(tz))
                    If tze IsNot Nothing Then
                        _schedules.Remove(tze)
                        tze.Dispose()
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Added levels are wrapped by ID without the Active filter that the DoorGroupAccessLevels
    ''' getter applies. Removal finds the wrapper by ID.
    ''' </summary>
    Private Sub DoorGroupAccessLevelsCollectionChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each item As Object In e.NewItems
                    If item.GetType = GetType(Valvivio.DoorGroupAccessLevel) Then
                        Dim dgl As Valvivio.DoorGroupAccessLevel = CType(item, Valvivio.DoorGroupAccessLevel)
                        Dim dglID As Guid = dgl.ID
                        If _doorGroupAccessLevels.FirstOrDefault(Function(x) x.Equals(dglID)) Is Nothing Then
                            _doorGroupAccessLevels.Add(New AuroraDoorGroupAccessLevel(Me, dgl))
                        End If
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each item As Object In e.OldItems
                    If item.GetType = GetType(Valvivio.DoorGroupAccessLevel) Then
                        Dim dgl As Valvivio.DoorGroupAccessLevel = CType(item, Valvivio.DoorGroupAccessLevel)
                        Dim dglID As Guid = dgl.ID
                        Dim dglToRemove As AuroraDoorGroupAccessLevel = _doorGroupAccessLevels.FirstOrDefault(Function(x) x.Equals(dglID))
                        If dglToRemove IsNot Nothing Then _doorGroupAccessLevels.Remove(dglToRemove)
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Each added level needs its bank wrapper. When none matches, the site banks are refreshed
    ''' with keepChanges False, which discards unsaved bank edits and can raise Add events that
    ''' BankListChangedHandler turns into new wrappers, and the lookup runs again. If there is still
    ''' no bank, the level is skipped.
    ''' </summary>
    Private Sub ElevatorGroupAccessLevelsCollectionChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each item As Object In e.NewItems
                    If item.GetType = GetType(Valvivio.ElevatorGroupAccessLevel) Then
                        Dim egl As Valvivio.ElevatorGroupAccessLevel = CType(item, Valvivio.ElevatorGroupAccessLevel)
                        Dim eglID As Guid = egl.ID
                        ' Reading ElevatorBanks loads the banks if they have not been loaded yet.
                        Dim bank As AuroraElevatorBank = ElevatorBanks.FirstOrDefault(Function(b) b.Equals(egl.Parent))
                        If bank Is Nothing Then
                            _site.Banks.Refresh(False)
                            bank = ElevatorBanks.FirstOrDefault(Function(b) b.Equals(egl.Parent))
                        End If
                        If bank IsNot Nothing AndAlso _elevatorGroupAccessLevels.FirstOrDefault(Function(x) x.Equals(eglID)) Is Nothing Then
                            _elevatorGroupAccessLevels.Add(New AuroraElevatorGroupAccessLevel(bank, egl))
                        End If
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each item As Object In e.OldItems
                    If item.GetType = GetType(Valvivio.ElevatorGroupAccessLevel) Then
                        Dim egl As Valvivio.ElevatorGroupAccessLevel = CType(item, Valvivio.ElevatorGroupAccessLevel)
                        Dim eglID As Guid = egl.ID
                        Dim eglToRemove As AuroraElevatorGroupAccessLevel = _elevatorGroupAccessLevels.FirstOrDefault(Function(x) x.Equals(eglID))
                        If eglToRemove IsNot Nothing Then
                            _elevatorGroupAccessLevels.Remove(eglToRemove)
                            eglToRemove.Dispose()
                        End If
                    End If
                Next
        End Select
    End Sub


    ''' <summary>
    ''' ValdaVia levels are added and removed by ID, with no Active filter. Removed wrappers are
    ''' taken out of the list only.
    ''' </summary>
    Private Sub ValdaViaGroupAccessLevelsCollectionChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each item As Object In e.NewItems
                    If item.GetType = GetType(Valvivio.ValdaViaGroupAccessLevel) Then
                        Dim vgl As Valvivio.ValdaViaGroupAccessLevel = CType(item, Valvivio.ValdaViaGroupAccessLevel)
                        Dim vglID As Guid = vgl.ID
                        If _valdaViaGroupAccessLevels.FirstOrDefault(Function(x) x.Equals(vglID)) Is Nothing Then
                            _valdaViaGroupAccessLevels.Add(New AuroraValdaViaGroupAccessLevel(Me, vgl))
                        End If
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each item As Object In e.OldItems
                    If item.GetType = GetType(Valvivio.ValdaViaGroupAccessLevel) Then
                        Dim vgl As Valvivio.ValdaViaGroupAccessLevel = CType(item, Valvivio.ValdaViaGroupAccessLevel)
                        Dim vglID As Guid = vgl.ID
                        Dim vglToRemove As AuroraValdaViaGroupAccessLevel = _valdaViaGroupAccessLevels.FirstOrDefault(Function(x) x.Equals(vglID))
                        If vglToRemove IsNot Nothing Then _valdaViaGroupAccessLevels.Remove(vglToRemove)
                    End If
                Next
        End Select
    End Sub

#End Region


#Region "Equality and Disposal"

    Public Overloads Overrides Function Equals(other As Object) As Boolean
        ' Comparing with Nothing falls back to Object.Equals, which returns False.
        If other Is Nothing Then Return MyBase.Equals(other)
        ' A wrapper and a raw Valvivio.Site compare equal when their IDs match. other.ID is
        ' resolved late-bound, since other is typed Object.
        If TypeOf other Is AuroraSite OrElse TypeOf other Is Valvivio.Site Then
            ' Example: a wrapper compared with a raw Site of the same ID gives True. A Guid passed
            ' as Object gives False, because it is neither type; use the Guid overload for that.
            Return Object.Equals(ID, other.ID)
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Based only on ID, so two wrappers that are equal by ID share a hash code.
        Return ID.GetHashCode()
    End Function

    Public Overloads Function Equals(other As AuroraSite) As Boolean Implements IEquatable(Of AuroraSDK.AuroraSite).Equals
        ' Falls back to Object.Equals for Nothing, which gives False.
        If other Is Nothing Then Return MyBase.Equals(other)
        Return Object.Equals(ID, other.ID)
    End Function

    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of System.Guid).Equals
        ' Lets collections of wrappers be searched by site ID directly.
        Return Object.Equals(ID, other)
    End Function

    ''' <summary>
    ''' Set after the first Dispose so that later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' Each loaded collection is torn down the same way: dispose its wrappers, clear it, set the
    ''' field to Nothing, then unhook the matching site handler. Handlers exist only for loaded
    ''' collections, so unloaded ones are skipped. Group handlers are removed item by item, and
    ''' _site is cleared last because the unhook steps above read its collections.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If _groups IsNot Nothing Then
                    For Each grp As AuroraGroup In _groups
                        RemoveHandler grp.PropertyChanged, AddressOf GroupPropertyChanged
                        grp.Dispose()
                    Next
                    _groups.Clear()
                    _groups = Nothing
                End If

                If _optionalFields IsNot Nothing Then
                    For Each opt As AuroraOptionalField In _optionalFields
                        opt.Dispose()
                    Next
                    _optionalFields.Clear()
                    _optionalFields = Nothing

                    If _site IsNot Nothing Then
                        RemoveHandler _site.OptionalFields.CollectionChanged, AddressOf OptionalFieldListChangedHandler
                    End If
                End If

                If _acus IsNot Nothing Then
                    For Each acu As AuroraDoorControlUnit In _acus
                        acu.Dispose()
                    Next
                    _acus.Clear()
                    _acus = Nothing

                    If _site IsNot Nothing Then
                        RemoveHandler _site.Panels.CollectionChanged, AddressOf PanelListChangedHandler
                    End If
                End If

                If _banks IsNot Nothing Then
                    For Each d As AuroraElevatorBank In _banks
                        d.Dispose()
                    Next
                    _banks.Clear()
                    _banks = Nothing

                    If _site IsNot Nothing Then
                        RemoveHandler _site.Banks.CollectionChanged, AddressOf BankListChangedHandler
                    End If
                End If

                If _valdaViaDoorGroups IsNot Nothing Then
                    For Each d As AuroraValdaViaDoorGroup In _valdaViaDoorGroups
                        d.Dispose()
                    Next
                    _valdaViaDoorGroups.Clear()
                    _valdaViaDoorGroups = Nothing

                    If _site IsNot Nothing Then
                        RemoveHandler _site.DoorGroups.CollectionChanged, AddressOf DoorGroupListChangedHandler
                    End If
                End If

                If _schedules IsNot Nothing Then
                    For Each d As AuroraScheduleSettingsBySite In _schedules
                        d.Dispose()
                    Next
                    _schedules.Clear()
                    _schedules = Nothing

                    If _site IsNot Nothing Then
                        RemoveHandler _site.TimeZones.CollectionChanged, AddressOf TimeZonesListChangedHandler
                    End If
                End If

                If _doorGroupAccessLevels IsNot Nothing Then
                    For Each dgal As AuroraDoorGroupAccessLevel In _doorGroupAccessLevels
                        dgal.Dispose()
                    Next
                    AuroraDoorGroupAccessLevel.GCCollect()
                    _doorGroupAccessLevels.Clear()
                    _doorGroupAccessLevels = Nothing

                    If _site IsNot Nothing Then
                        RemoveHandler _site.DoorGroupAccessLevels.CollectionChanged, AddressOf DoorGroupAccessLevelsCollectionChangedHandler
                    End If
                End If

                If _elevatorGroupAccessLevels IsNot Nothing Then
                    For Each egal As AuroraElevatorGroupAccessLevel In _elevatorGroupAccessLevels
                        egal.Dispose()
                    Next
                    AuroraElevatorGroupAccessLevel.GCCollect()
                    _elevatorGroupAccessLevels.Clear()
                    _elevatorGroupAccessLevels = Nothing

                    If _site IsNot Nothing Then
                        RemoveHandler _site.ElevatorGroupAccessLevels.CollectionChanged, AddressOf ElevatorGroupAccessLevelsCollectionChangedHandler
                    End If
                End If

                If _valdaViaGroupAccessLevels IsNot Nothing Then
                    For Each vgal As AuroraValdaViaGroupAccessLevel In _valdaViaGroupAccessLevels
                        vgal.Dispose()
                    Next
                    _valdaViaGroupAccessLevels.Clear()
                    _valdaViaGroupAccessLevels = Nothing

                    If _site IsNot Nothing Then
                        RemoveHandler _site.ValdaViaGroupAccessLevels.CollectionChanged, AddressOf ValdaViaGroupAccessLevelsCollectionChangedHandler
                    End If
                End If

                If _site IsNot Nothing Then
                    RemoveHandler _site.PropertyChanged, AddressOf SitePropertyChanged
                    _site = Nothing
                End If

            End If
        End If
        ' Set even when disposing is False, so a later Dispose(True) also does nothing.
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
