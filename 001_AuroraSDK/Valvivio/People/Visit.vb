''' <summary>A visit hosted by a person (a row of visit) and the people who attend it.</summary>
Public Class Visit
    Inherits PersonChild

    Private ReadOnly _host As Person
    ''' <summary>
    ''' Created on first read of Attendees, so a visit whose attendees are never read never queries
    ''' visit_attendee.
    ''' </summary>
    Private _attendees As VisitAttendees
    ''' <summary>
    ''' Row changes do not cover the link table, so edits to the attendee list are tracked here,
    ''' read by HasChanges and cleared by AcceptChanges and ReloadAttendees.
    ''' </summary>
    Private _attendeesChanged As Boolean

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "visit"
        End Get
    End Property

    ''' <summary>A new visit of the host, expected now.</summary>
    Friend Sub New(host As Person)
        MyBase.New()
        _host = host
        ' A new visit starts as Expected and arrives now, so the arrival check in Validate passes
        ' unless the time is cleared.
        Row("host_id") = host.ID
        Row("status") = CInt(Enums.VisitStatus.Expected)
        Row("arrival") = Date.Now
    End Sub

    Friend Sub New(host As Person, row As DataRow)
        MyBase.New(row)
        _host = host
    End Sub

    Public ReadOnly Property Host As Person
        Get
            Return _host
        End Get
    End Property

    Public Property Status As Enums.VisitStatus
        Get
            Return CType(GetValue(Of Integer)("status"), Enums.VisitStatus)
        End Get
        Set(value As Enums.VisitStatus)
            SetValue("status", CInt(value), NameOf(Status))
        End Set
    End Property

    Public Property Arrival As Date
        Get
            Return GetValue(Of Date)("arrival")
        End Get
        Set(value As Date)
            SetValue("arrival", value)
        End Set
    End Property

    Public Property Departure As Date?
        Get
            Return GetValue(Of Date?)("departure")
        End Get
        Set(value As Date?)
            SetValue("departure", value)
        End Set
    End Property

    Public Property Comment As String
        Get
            Return GetValue(Of String)("comment")
        End Get
        Set(value As String)
            SetValue("comment", value)
        End Set
    End Property

    Public ReadOnly Property Attendees As VisitAttendees
        Get
            If _attendees Is Nothing Then
                _attendees = New VisitAttendees()
                ' Loading runs before the handler is attached, so the people read from the store
                ' do not mark the list as changed.
                LoadAttendees()
                ' Any later add or remove marks the attendees changed and raises a change for
                ' Attendees.
                AddHandler _attendees.CollectionChanged, Sub()
                                                             _attendeesChanged = True
                                                             OnPropertyChanged(NameOf(Attendees))
                                                         End Sub
            End If
            Return _attendees
        End Get
    End Property

    Private Sub LoadAttendees()
        ' A visit that is not stored yet has no rows in visit_attendee to read.
        If IsNew Then Return
        ' Attendees come sorted by surname then given name; each is a new Person instance, so the
        ' duplicate check in VisitAttendees relies on Person's equality.
        For Each r As DataRow In Db.Table("SELECT p.* FROM person p JOIN visit_attendee a ON a.person_id = p.id WHERE a.visit_id = @p0 ORDER BY p.surname, p.given_name", ID).Rows
            _attendees.Add(New Person(r))
        Next
    End Sub

    Friend Overrides ReadOnly Property HasChanges As Boolean
        Get
            ' A visit whose only edit is to its attendees still counts as changed and gets saved.
            Return WasModified OrElse _attendeesChanged
        End Get
    End Property

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        ' Date.MinValue stands for no arrival; a departure equal to the arrival is allowed.
        If Arrival = Date.MinValue Then errors.Add(New ValvivioValidationError(Me, "A visit must have an arrival time.", NameOf(Arrival)))
        If Departure.HasValue AndAlso Departure.Value < Arrival Then
            errors.Add(New ValvivioValidationError(Me, "The departure cannot be before the arrival.", NameOf(Departure)))
        End If
        If Attendees.Count = 0 Then errors.Add(New ValvivioValidationError(Me, "A visit must have at least one attendee.", NameOf(Attendees)))
        ' Links are written by person ID, so every attendee must already exist in the store.
        If Attendees.Any(Function(p) p.IsNew) Then errors.Add(New ValvivioValidationError(Me, "A person must be saved before attending a visit.", NameOf(Attendees)))
    End Sub

    Protected Overrides Sub SaveChildren(conn As NpgsqlConnection)
        ' The link rows are replaced as a whole: all are deleted, then one is inserted per current
        ' attendee. When the list was never loaded the flag is False, so _attendees is never
        ' enumerated while Nothing.
        If Not _attendeesChanged Then Return
        Using cmd = Db.Command(conn, "DELETE FROM visit_attendee WHERE visit_id = @p0", ID)
            cmd.ExecuteNonQuery()
        End Using
        For Each attendee In _attendees
            Using cmd = Db.Command(conn, "INSERT INTO visit_attendee (visit_id, person_id) VALUES (@p0, @p1)", ID, attendee.ID)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Protected Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        _attendeesChanged = False
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        ' Only a changed list is reloaded, which discards the unsaved attendee edits.
        If _attendeesChanged Then ReloadAttendees()
    End Sub

    Public Overrides Sub Refresh(keepChanges As Boolean)
        MyBase.Refresh(keepChanges)
        ' A list never loaded has nothing to refresh; with keepChanges, a changed list is kept as
        ' it is.
        If _attendees IsNot Nothing AndAlso Not (keepChanges AndAlso _attendeesChanged) Then ReloadAttendees()
    End Sub

    Private Sub ReloadAttendees()
        ' A copy is enumerated because removing from the collection while enumerating it would
        ' throw.
        For Each p In _attendees.ToList()
            _attendees.Remove(p)
        Next
        LoadAttendees()
        ' Each Remove fired the handler and set the flag, so it is cleared only after the reload.
        _attendeesChanged = False
    End Sub

End Class

''' <summary>The people attending a visit; a person attends once.</summary>
Public Class VisitAttendees
    Inherits MTObservableCollection(Of Person)

    Protected Overrides Sub InsertItem(index As Integer, item As Person)
        If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
        ' A duplicate is rejected according to Person's equality, not by reference alone.
        If Contains(item) Then Throw New InvalidOperationException("Person already exists in attendees list.")
        MyBase.InsertItem(index, item)
    End Sub

End Class
