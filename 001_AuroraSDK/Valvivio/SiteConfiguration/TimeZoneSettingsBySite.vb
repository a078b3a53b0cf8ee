''' <summary>
''' A schedule as a site uses it: its number on the site's panels and whether it waits for the
''' first person in. Saving the settings saves their schedule in the same transaction.
''' </summary>
Public Class TimeZoneSettingsBySite
    Inherits UniqueBase

    Private _timeZone As TimeZone

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "time_zone_site"
        End Get
    End Property

    Friend Sub New(siteId As Guid, timeZone As TimeZone, number As Integer)
        MyBase.New()
        SetValue("site_id", siteId)
        SetValue("time_zone_id", timeZone.ID)
        SetValue("number", number)
        Attach(timeZone)
    End Sub

    Public Sub New(row As DataRow)
        MyBase.New(row)
        Attach(Valvivio.TimeZone.Load(GetValue(Of Guid)("time_zone_id")))
    End Sub

    Private Sub Attach(timeZone As TimeZone)
        _timeZone = timeZone
        AddHandler _timeZone.PropertyChanged, AddressOf TimeZonePropertyChanged
    End Sub

    Public ReadOnly Property SiteID As Guid
        Get
            Return GetValue(Of Guid)("site_id")
        End Get
    End Property

    Public ReadOnly Property TimeZone As TimeZone
        Get
            Return _timeZone
        End Get
    End Property

    ''' <summary>The schedule's number on the site's panels.</summary>
    Public ReadOnly Property Number As Integer
        Get
            Return GetValue(Of Integer)("number")
        End Get
    End Property

    Public ReadOnly Property HasFirstPersonIn As Boolean
        Get
            Return GetValue(Of Boolean)("has_first_person_in")
        End Get
    End Property

    ''' <summary>The settings themselves (callers compare wrappers and settings through this).</summary>
    Public Function GetTimeZoneSettingsBySite() As TimeZoneSettingsBySite
        Return Me
    End Function

    ''' <summary>Passes on the schedule's reference changes.</summary>
    Private Sub TimeZonePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = NameOf(TimeZone.References) Then OnPropertyChanged(e.PropertyName)
    End Sub

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        _timeZone.Validate(errors)
    End Sub

    Protected Overrides Sub SaveChildren(conn As NpgsqlConnection)
        _timeZone.SaveIn(conn)
    End Sub

    Protected Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        _timeZone.Saved()
    End Sub

    Public Overrides Sub Save()
        If WasDeleted Then Throw New ValvivioConcurrencyException("The schedule '" & _timeZone.Name & "' was deleted by another user. Refresh the schedules and try again.")
        MyBase.Save()
    End Sub

    Public Overrides Sub RejectChanges()
        ' New settings hold only the site, schedule and number they were made with: nothing to undo.
        If Not IsNew Then MyBase.RejectChanges()
        _timeZone.RejectChanges()
        OnPropertyChanged(NameOf(HasFirstPersonIn))
    End Sub

    Public Overrides Sub Refresh(keepChanges As Boolean)
        MyBase.Refresh(keepChanges)
        If Not WasDeleted Then _timeZone.Refresh(keepChanges)
        OnPropertyChanged(NameOf(HasFirstPersonIn))
    End Sub

    ''' <summary>Deletes the schedule (and so its settings); a schedule in use is kept.</summary>
    Public Overrides Sub Delete()
        If Not _timeZone.IsNew AndAlso _timeZone.References.Count > 0 Then
            Throw New InvalidOperationException("The schedule '" & _timeZone.Name & "' is in use and cannot be deleted: " & String.Join(", ", _timeZone.References))
        End If
        MyBase.Delete()
        If Not _timeZone.IsNew Then Db.Execute("DELETE FROM time_zone WHERE id = @p0", _timeZone.ID)
        _timeZone.WasDeleted = True
    End Sub

    Public Overrides Function ToString() As String
        Return _timeZone.Name
    End Function

End Class

''' <summary>The schedules of a site, by number.</summary>
Public Class SiteTimeZones
    Inherits EntityList(Of TimeZoneSettingsBySite)

    Private ReadOnly _siteId As Guid

    Public Sub New(siteId As Guid)
        MyBase.New(Function() Load(siteId))
        _siteId = siteId
    End Sub

    Private Shared Function Load(siteId As Guid) As IEnumerable(Of TimeZoneSettingsBySite)
        Return From r As DataRow In Db.Table("SELECT * FROM time_zone_site WHERE site_id = @p0 ORDER BY number", siteId).Rows Select New TimeZoneSettingsBySite(r)
    End Function

    ''' <summary>A new schedule of the given type on the next free number; it is stored by Save.</summary>
    Public Function Create(scheduleType As Enums.ScheduleTypes) As TimeZoneSettingsBySite
        Dim stored = Db.Scalar("SELECT max(number) FROM time_zone_site WHERE site_id = @p0", _siteId)
        Dim number = Math.Max(If(stored Is Nothing, 0, CInt(stored)), If(Count = 0, 0, Me.Max(Function(s) s.Number))) + 1
        Dim settings As New TimeZoneSettingsBySite(_siteId, New TimeZone(scheduleType), number)
        Add(settings)
        Return settings
    End Function

    Public Sub Delete(settings As TimeZoneSettingsBySite)
        settings.Delete()
        Remove(settings)
    End Sub

    Public Overrides Sub Save()
        For Each settings In Me.ToList()
            If settings.WasDeleted OrElse settings.WasModified OrElse settings.TimeZone.WasModified Then settings.Save()
        Next
    End Sub

    ''' <summary>
    ''' Reads the site's schedules again. With keepChanges, a changed schedule that another user
    ''' deleted stays in the list marked WasDeleted, so that saving it reports the deletion.
    ''' </summary>
    Public Overrides Sub Refresh(keepChanges As Boolean)
        Dim fresh = Load(_siteId).ToList()
        For Each settings In Me.ToList()
            Dim changed = settings.WasModified OrElse settings.TimeZone.WasModified
            If settings.IsNew Then
                If Not keepChanges Then Remove(settings)
                Continue For
            End If
            Dim match = fresh.FirstOrDefault(Function(f) f.ID = settings.ID)
            If match Is Nothing Then
                If keepChanges AndAlso changed Then settings.WasDeleted = True Else Remove(settings)
            Else
                settings.Refresh(keepChanges)
                fresh.Remove(match)
            End If
        Next
        For Each settings In fresh
            Add(settings)
        Next
    End Sub

    Public Overrides Sub RejectChanges()
        For Each settings In Me.ToList()
            If settings.IsNew Then Remove(settings) Else settings.RejectChanges()
        Next
    End Sub

End Class
