' Wraps a visit object for data binding: property getters read straight from the wrapped visit,
' and setters write to it, turning any exception into a per-property message in _propertyErrors,
' which IDataErrorInfo exposes to the UI. The attendee list is a lazily built mirror of the
' wrapped visit's attendees, kept in step by a CollectionChanged handler, while changes go through
' AddAttendee and RemoveAttendee. Attendee access first runs AuroraUser.CheckThreadUser and
' brackets the underlying call with StartBaseClassOperation and EndBaseClassOperation on the
' thread's principal, calling End even when the call fails. Change notices from the wrapped visit
' are relayed only for names this class also exposes, and Dispose unhooks both handlers.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports Valvivio

''' <summary>
''' Equality and hashing are by visit ID, so two wrappers around objects with the same ID compare
''' equal.
''' </summary>
Public Class AuroraVisit
    Implements INotifyPropertyChanged
    Implements IDataErrorInfo
    Implements IEquatable(Of AuroraVisit)
    Implements IEquatable(Of Guid)
    Implements IDisposable

    ''' <summary>
    ''' The wrapped visit, set once in the constructor and read by every property getter and setter.
    ''' </summary>
    Private _visit As Valvivio.Visit
    ''' <summary>
    ''' Cache of wrappers for the wrapped visit's attendees; Nothing until Attendees is first read,
    ''' and Nothing again after Dispose.
    ''' </summary>
    Private _attendees As ObservableCollection(Of AuroraPerson)
    Public ReadOnly Property ID As Guid
        Get
            Return _visit.ID
        End Get
    End Property
    Public ReadOnly Property Attendees As ObservableCollection(Of AuroraPerson)
        Get
            AuroraUser.CheckThreadUser()

            ' The cache is rebuilt when nothing is cached or the counts differ; e.g. a cache of 2
            ' against 3 underlying attendees is replaced by 3 new wrappers. Equal counts keep the
            ' cache as it is.
            If _attendees Is Nothing OrElse _attendees.Count <> _visit.Attendees.Count Then
                Dim currentUser = TryCast(Thread.CurrentPrincipal, AuroraUser)

                If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()
                ' Any failure is held here so that EndBaseClassOperation still runs before the
                ' exception is thrown again.
                Dim ex As Exception = Nothing

                Try
                    _attendees = New ObservableCollection(Of AuroraPerson)(_visit.Attendees.Select(Function(p) New AuroraPerson(p)))

                    ' From here on, adds and removes on the underlying list are mirrored into
                    ' _attendees by AttendeesListChangedHandler.
                    AddHandler _visit.Attendees.CollectionChanged, AddressOf AttendeesListChangedHandler

                Catch ex_ As Exception
                    ex = ex_

                End Try

                If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
                If ex IsNot Nothing Then Throw ex
            End If

            Return _attendees
        End Get
    End Property
    Public Property Status As AuroraSDK.Enums.VisitStatus
        Get
            Return _visit.Status
        End Get
        Set(value As AuroraSDK.Enums.VisitStatus)
            'Clear any existing errors for this property 
            If _propertyErrors.ContainsKey("Status") Then _propertyErrors.Remove("Status")
            Try
                _visit.Status = value
            Catch ex As Exception
                'an error in the underlying keyscan object is converted in to an error for usability
                _propertyErrors.Add("Status", ex.Message)
            End Try
        End Set
    End Property
    Public Property Arrival As DateTime
        Get
            Return _visit.Arrival
        End Get
        Set(value As DateTime)
            'Clear any existing errors for this property 
            If _propertyErrors.ContainsKey("Arrival") Then _propertyErrors.Remove("Arrival")
            Try
                _visit.Arrival = value
            Catch ex As Exception
                'an error in the underlying keyscan object is converted in to an error for usability
                _propertyErrors.Add("Arrival", ex.Message)
            End Try
        End Set
    End Property
    Public Property Departure As Nullable(Of DateTime)
        Get
            Return _visit.Departure
        End Get
        Set(value As Nullable(Of DateTime))
            'Clear any existing errors for this property 
            If _propertyErrors.ContainsKey("Departure") Then _propertyErrors.Remove("Departure")
            Try
                _visit.Departure = value
            Catch ex As Exception
                'an error in the underlying keyscan object is converted in to an error for usability
                _propertyErrors.Add("Departure", ex.Message)
            End Try
        End Set
    End Property
    Public Property Comment As String
        Get
            Return _visit.Comment
        End Get
        Set(value As String)
            'Clear any existing errors for this property 
            If _propertyErrors.ContainsKey("Comment") Then _propertyErrors.Remove("Comment")
            Try
                _visit.Comment = value
            Catch ex As Exception
                'an error in the underlying keyscan object is converted in to an error for usability
                _propertyErrors.Add("Comment", ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Friend, so only code in this assembly can wrap a visit. PropertyChanged is hooked at once,
    ''' and Dispose is what unhooks it.
    ''' </summary>
    Friend Sub New(visit As Valvivio.Visit)
        _visit = visit
        AddHandler _visit.PropertyChanged, AddressOf VisitPropertyChanged
    End Sub

    ''' <summary>
    ''' A person already present, matched by AuroraPerson.Equals, is rejected with
    ''' InvalidOperationException. Reading Attendees here may also build the cache. The add goes to
    ''' the wrapped list only; its wrapper shows up in _attendees when the CollectionChanged handler
    ''' runs.
    ''' </summary>
    Public Sub AddAttendee(person As AuroraPerson)
        Dim add As Boolean = True

        If Attendees IsNot Nothing Then
            For Each ap As AuroraSDK.AuroraPerson In Attendees
                If person.Equals(ap) Then
                    add = False
                    Throw New InvalidOperationException("Person already exists in attendees list.")
                End If
            Next
        End If

        If add Then
            AuroraUser.CheckThreadUser()

            Dim currentUser = TryCast(Thread.CurrentPrincipal, AuroraUser)

            If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()

            Dim ex As Exception = Nothing

            Try
                ' GetPerson supplies the underlying person object that the wrapped list stores.
                _visit.Attendees.Add(person.GetPerson)

            Catch ex_ As Exception
                ex = ex_

            End Try

            If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()

            If ex IsNot Nothing Then Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Throws InvalidOperationException unless the person is found in Attendees. The removal goes
    ''' to the wrapped list, and the handler then drops and disposes the matching wrapper.
    ''' </summary>
    Public Sub RemoveAttendee(person As AuroraPerson)
        Dim remove As Boolean = False

        If Attendees IsNot Nothing Then
            For Each ap As AuroraSDK.AuroraPerson In Attendees
                If person.Equals(ap) Then
                    remove = True
                End If
            Next
            If Not remove Then Throw New InvalidOperationException("Person does not exist in attendees list")
        Else
            Throw New InvalidOperationException("No people in attendees list")
        End If

        If remove Then
            AuroraUser.CheckThreadUser()

            Dim currentUser = TryCast(Thread.CurrentPrincipal, AuroraUser)

            If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()

            Dim ex As Exception = Nothing

            Try
                _visit.Attendees.Remove(person.GetPerson)

            Catch ex_ As Exception
                ex = ex_

            End Try

            If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()

            If ex IsNot Nothing Then Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Builds a multi-line summary: status, arrival and departure lines, a count line, then each
    ''' attendee's name after a tab; two attendees give six CRLF-separated lines. A Departure with
    ''' no value prints as empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        If _visit Is Nothing Then Return String.Empty

        Dim s As String = $"Status: {Status} {vbCrLf}Arrival: {Arrival} {vbCrLf}Departure: {Departure}"
        s += $"{vbCrLf}Attendees({Attendees.Count}):"
        For Each p In Attendees
            s += $"{vbCrLf}{vbTab}{p.Name}"
        Next
        Return s
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name is looked up through TypeDescriptor, so a change to a property this class does not
    ''' expose is dropped. Any stored error for that name is cleared before the notice is raised
    ''' again with this object as sender.
    ''' </summary>
    Private Sub VisitPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If TypeDescriptor.GetProperties(Me)(e.PropertyName) IsNot Nothing Then
            If _propertyErrors.ContainsKey(e.PropertyName) Then _propertyErrors.Remove(e.PropertyName)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(e.PropertyName))
        End If
    End Sub

    ''' <summary>
    ''' Only Add and Remove actions are handled; other actions leave _attendees untouched until a
    ''' count difference makes Attendees rebuild it.
    ''' </summary>
    Private Sub AttendeesListChangedHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        'Update existing list with Add/Removes from syncing list

        Select Case e.Action
            Case System.Collections.Specialized.NotifyCollectionChangedAction.Add

                For Each p In e.NewItems
                    ' p is typed Object here, so its id is read by late binding.
                    Dim personId As Guid = p.id

                    ' A wrapper is added only when none already matches the id, so the mirrored
                    ' list holds no duplicates.
                    If _attendees.FirstOrDefault(Function(x) x.Equals(personId)) Is Nothing Then _attendees.Add(New AuroraSDK.AuroraPerson(CType(p, Valvivio.Person)))
                Next
            Case System.Collections.Specialized.NotifyCollectionChangedAction.Remove

                For Each p In e.OldItems
                    Dim personId As Guid = p.id
                    Dim individual As AuroraSDK.AuroraPerson = _attendees.FirstOrDefault(Function(x) x.Equals(personId))

                    If individual IsNot Nothing Then
                        _attendees.Remove(individual)
                        ' The wrapper was created by this class, so it is disposed here once it
                        ' leaves the list.
                        individual.Dispose()
                    End If
                Next
        End Select
    End Sub

    ''' <summary> 
    ''' Equals: compares underlying objects
    ''' </summary> 
    Public Overloads Function Equals(other As AuroraVisit) As Boolean Implements IEquatable(Of AuroraVisit).Equals
        ' A null other gives False.
        If other Is Nothing Then Return MyBase.Equals(other)

        ' Equal when the visit IDs match, even if the two wrappers hold different objects.
        Return Object.Equals(ID, other.ID)
    End Function

    ''' <summary> 
    ''' Equals: compares underlying keyscan object id with guid
    ''' </summary> 
    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Object.Equals(ID, other)
    End Function

    ''' <summary> 
    ''' checks objectId of multiple types
    ''' </summary> 
    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then Return MyBase.Equals(other)

        ' Only AuroraVisit and raw visit objects can be equal; anything else, including a Guid
        ' boxed as Object, gives False.
        If Not TypeOf (other) Is AuroraVisit _
        AndAlso Not TypeOf (other) Is Valvivio.Visit Then Return False

        If TypeOf (other) Is AuroraVisit Then
            ' other is typed Object, so its ID is read by late binding.
            Return Object.Equals(ID, other.ID)
        Else
            ' A raw Valvivio.Visit counts as equal when its ID matches.
            Return Object.Equals(ID, CType(other, Valvivio.Visit).ID)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashing the ID keeps GetHashCode consistent with the ID-based Equals.
        Return ID.GetHashCode()
    End Function

    ''' <summary>
    ''' Maps a property name to its current error message, with at most one message per name.
    ''' </summary>
    Private _propertyErrors As New Dictionary(Of String, String)
    Default Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Names with no stored error give an empty string, which IDataErrorInfo treats as
            ' valid.
            Return If(_propertyErrors.ContainsKey(propertyName), _propertyErrors(propertyName), String.Empty)
        End Get
    End Property

    ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            ' One line per stored error, e.g. "Status: message" plus a newline; empty when nothing
            ' is stored.
            Dim sb As New System.Text.StringBuilder
            For Each key In _propertyErrors.Keys
                sb.AppendLine(String.Format("{0}: {1}", key, _propertyErrors(key)))
            Next

            Return sb.ToString
        End Get
    End Property

    Public ReadOnly Property HasErrors As Boolean
        Get
            Return _propertyErrors.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' Check for new errors and return True if errors exist
    ''' </summary>
    ''' <param name="ex">exception to stop user/base class operation events entering an infinite loop</param> 
    ''' <returns>True if dictionary contains error(s)</returns> 
    Friend Function CheckForErrors(ex As Exception) As Boolean
        ' Starts True if errors are already stored, then runs the wrapped visit's Validate. Each
        ' reported error is recorded under each of its property names through ErrorDetected, which
        ' keeps the first message per name. The result is True if either source has errors.
        Dim ret As Boolean = _propertyErrors.Count > 0

        If _visit IsNot Nothing Then
            Dim errors As New List(Of ValvivioValidationError)

            _visit.Validate(errors)
            If errors.Count > 0 Then
                ret = True

                For Each e In errors
                    For Each pName In e.PropertyNames
                        ErrorDetected(pName, e.ErrorMessage)
                    Next
                Next
            End If
        End If

        Return ret
    End Function
    Friend Sub ErrorDetected(propertyName As String, errorMessage As String)
        ' Records only the first message for a name, only a non-blank message, and only for names
        ' this class exposes as properties; PropertyChanged is raised only when a message is
        ' actually added.
        If Not _propertyErrors.ContainsKey(propertyName) And Not String.IsNullOrWhiteSpace(errorMessage) AndAlso
                     TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing AndAlso
                     Not _propertyErrors.ContainsKey(propertyName) Then _propertyErrors.Add(propertyName, errorMessage) : RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        'Notify the UI of the change in the event of a binding otherwise the UI will not update with errors in child objects
    End Sub
    Friend Sub ClearErrors()
        ' Keys are copied before Clear so that each property that had an error can still be
        ' announced, letting a bound view drop its error display.
        Dim props = _propertyErrors.Keys.ToList
        _propertyErrors.Clear()
        For Each pName In props
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(pName))
        Next
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' Unhooks the handlers on the wrapped visit and disposes each attendee wrapper, so its events
    ''' no longer reach this object. The work runs on the first call only.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                RemoveHandler _visit.PropertyChanged, AddressOf VisitPropertyChanged
                If _attendees IsNot Nothing Then
                    ' The list handler is attached only when the cache is built, so it is detached
                    ' only when a cache exists.
                    RemoveHandler _visit.Attendees.CollectionChanged, AddressOf AttendeesListChangedHandler
                    For Each p In _attendees
                        p.Dispose()
                    Next
                    _attendees.Clear()
                    _attendees = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
