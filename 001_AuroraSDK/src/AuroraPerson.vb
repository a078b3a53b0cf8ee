' Presents one Valvivio person as a bindable object that reports per-property errors through
' IDataErrorInfo. Setters store a value locally, forward it to the inner person and keep any
' exception message under the property's name. PersonPropertyChanged and the collection handlers
' pull inner changes back into the local fields and child collections. Most work on the inner
' object is bracketed by StartBaseClassOperation and EndBaseClassOperation on the current
' AuroraUser, and any exception is held until the caller's principal is restored and then
' rethrown. Save, Refresh, HasErrors and Error pass validation results to this wrapper and its
' child wrappers, while the Shared "Direct" members act on stored people by ID through
' Valvivio.PersonPool.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Security
Imports System.Security.Principal
Imports System.Text
Imports System.Threading
Imports AuroraSDK.Enums
Imports Valvivio.HelperClasses

''' <summary>
''' Wraps one inner Valvivio.Person for data binding. Scalar values are copied into local fields, so
''' a value the inner object rejects stays visible next to its error. Child collections are built on
''' first access and then kept in step through collection-changed handlers on the inner lists.
''' Almost every public member first calls AuroraUser.CheckThreadUser and throws
''' ObjectDisposedException once Dispose has run.
''' </summary>
Public Class AuroraPerson
    Implements INotifyPropertyChanged, IEquatable(Of AuroraPerson), System.IEquatable(Of Guid), IDataErrorInfo, IDisposable
    ''' <summary>
    ''' The inner record that every member reads or writes. The constructor subscribes to its
    ''' PropertyChanged and Disposed events. Dispose unsubscribes, hands it to
    ''' PersonPool.DisposeAndRemoveFromPool when an AuroraUser is current, and then sets it to
    ''' Nothing.
    ''' </summary>
    Private _person As Valvivio.Person
    ''' <summary>
    ''' Pending error messages keyed by property name. While a key is present, PersonPropertyChanged
    ''' leaves the matching local field alone. Item and Error read this dictionary, and Save,
    ''' ClearErrors and Refresh(False) empty it.
    ''' </summary>
    Private _propertyErrors As New Dictionary(Of String, String)
    ''' <summary>
    ''' Built on the first read of Type from the inner person's type. PersonPropertyChanged replaces
    ''' it only when it already exists, and Dispose sets it back to Nothing.
    ''' </summary>
    Private _personType As AuroraPersonType
    ''' <summary>
    ''' The child collections stay Nothing until their property is first read. Undo, ClearErrors,
    ''' Error, CheckForErrors and Dispose test for Nothing and skip an unloaded collection. Loading
    ''' a collection is therefore what brings it under synchronization and validation.
    ''' </summary>
    Private _photos As ObservableCollection(Of AuroraImage)
    Private _credentials As ObservableCollection(Of AuroraCredential)
    ''' <summary>
    ''' Holds settings only for enrolled sites that the current AuroraUser can see. The getter fills
    ''' it once, and ResetEnrolledSites rebuilds it when the inner person reports an EnrolledSites
    ''' change.
    ''' </summary>
    Private _enrolledSites As ObservableCollection(Of AuroraPersonSettingsBySite)
    Private _commonOptionalFields As ObservableCollection(Of AuroraPersonOptionalField)
    Private _visits As ObservableCollection(Of AuroraVisit)
    ''' <summary>
    ''' Assigned once in the constructor and never again, so identity, Equals and GetHashCode keep
    ''' their values for the life of the wrapper, including after Dispose.
    ''' </summary>
    Private _ID As Guid
    Private _customUniqueIdentifier As String
    ''' <summary>
    ''' Mirrors the inner Accessibility flag. The setter, the validation routing, ErrorDetected and
    ''' the Direct members translate between the two names.
    ''' </summary>
    Private _extendedEntry As Boolean
    Private _defaultPhoto As AuroraImage
    Private _givenName As String
    Private _isActive As Boolean
    Private _isNew As Boolean
    Private _middleName As String
    Private _surname As String
    Private _comment As String
    Private _email As String
    Private _isDeleted As Boolean
    ''' <summary>
    ''' The constructor does not seed this field, so it starts as Nothing. It changes only through
    ''' the private SID setter or an SID change reported by the inner person.
    ''' </summary>
    Private _SID As String
    Private _ADlink As Boolean
    ''' <summary>
    ''' The inner person's ToString text. It is taken in the constructor and refreshed when the
    ''' inner person reports a Name change.
    ''' </summary>
    Private _name As String
    ''' <summary>
    ''' Set to True by most setters, by AddPhoto, RemovePhoto, SetDefaultPhoto and by
    ''' PhotosListChangedHandler. Save and Undo reset it to False. Refresh and the inner
    ''' notifications copy it from the inner person's WasModified.
    ''' </summary>
    Private _wasModified As Boolean
    Private _lastRefreshed As Date?
    Private _lastUpdate As Date?
    ''' <summary>
    ''' Copied in the constructor and afterwards changed only by the SecurityLevel case of
    ''' PersonPropertyChanged. This class has no public property for it.
    ''' </summary>
    Private _securityLevel As Integer


    ''' <summary>
    ''' Unlike the other members, this getter does not check disposedValue. Equals, GetHashCode and
    ''' lookups by ID therefore keep working on a disposed wrapper.
    ''' </summary>
    Public ReadOnly Property ID As Guid
        Get
            Return _ID
        End Get
    End Property

    ''' <summary>
    ''' Follows the same store, forward and record flow as the other setters. A non-empty value is
    ''' refused outright when custom identifiers are switched off in the application settings, while
    ''' Nothing or an empty string passes that check. This setter raises its own property name and
    ''' leaves _wasModified unchanged.
    ''' </summary>
    Public Property CustomUniqueIdentifier As String
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            Return _customUniqueIdentifier
        End Get
        Set(value As String)
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            If Not String.IsNullOrEmpty(value) AndAlso Not Valvivio.ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled Then
                Throw New ArgumentException("You must configure your application to use custom person identifiers before you can provide a custom unique identifier for people.")
            End If

            ' The old message is removed first, so a value the inner person now accepts leaves no
            ' error behind. For example, a rejected value records the inner exception's message.
            ' The next assignment that the inner setter accepts clears the key, and
            ' PropertyChanged lets bindings read Item again.
            If _propertyErrors.ContainsKey(NameOf(CustomUniqueIdentifier)) Then
                _propertyErrors.Remove(NameOf(CustomUniqueIdentifier))
            End If
            ' The local field takes the value before the inner assignment, so the getter returns
            ' even a value that the inner setter rejects.
            _customUniqueIdentifier = value
            Try
                _person.CustomUniqueIdentifier = value
            Catch ex As Exception
                ' The exception is swallowed here. The caller learns of the rejection only through
                ' Item, Error, HasErrors or a later Save.
                If _propertyErrors.ContainsKey(NameOf(CustomUniqueIdentifier)) Then
                    _propertyErrors(NameOf(CustomUniqueIdentifier)) = ex.Message
                Else
                    _propertyErrors.Add(NameOf(CustomUniqueIdentifier), ex.Message)
                End If
            End Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CustomUniqueIdentifier)))
        End Set
    End Property

    ''' <summary>
    ''' Exposes the inner person's Accessibility value under another name, using the same store,
    ''' forward and record pattern as the other setters.
    ''' </summary>
    Public Property ExtendedEntry As Boolean
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            Return _extendedEntry
        End Get
        Set(value As Boolean)
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            If _propertyErrors.ContainsKey(NameOf(ExtendedEntry)) Then
                _propertyErrors.Remove(NameOf(ExtendedEntry))
            End If
            _extendedEntry = value
            Try
                _person.Accessibility = value
            Catch ex As Exception
                If _propertyErrors.ContainsKey(NameOf(ExtendedEntry)) Then
                    _propertyErrors(NameOf(ExtendedEntry)) = ex.Message
                Else
                    _propertyErrors.Add(NameOf(ExtendedEntry), ex.Message)
                End If
            End Try
            ' The modified flag is raised even when the inner assignment failed. WasModified can
            ' therefore be True while the inner person still holds its old value.
            _wasModified = True
            ' PersonPropertyChanged compares the inner value with the local field, which already
            ' holds the new value, so it normally finds no difference for this assignment.
            ' WasModified is the only name this setter raises.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    ''' <summary>
    ''' Calls loadPhotos first because _defaultPhoto is filled only while photos are loaded, or when
    ''' a DefaultPhoto change arrives after they are loaded.
    ''' </summary>
    Public ReadOnly Property DefaultPhoto As AuroraImage
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            loadPhotos()
            Return _defaultPhoto
        End Get
    End Property

    ''' <summary>
    ''' Uses the same pattern as ExtendedEntry. The local field keeps the last assigned value until
    ''' the inner person reports a different one, and an exception from the inner setter becomes the
    ''' GivenName error.
    ''' </summary>
    Public Property GivenName As String
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            Return _givenName
        End Get
        Set(value As String)
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            If _propertyErrors.ContainsKey(NameOf(GivenName)) Then
                _propertyErrors.Remove(NameOf(GivenName))
            End If
            _givenName = value
            Try
                _person.GivenName = value
            Catch ex As Exception
                If _propertyErrors.ContainsKey(NameOf(GivenName)) Then
                    _propertyErrors(NameOf(GivenName)) = ex.Message
                Else
                    _propertyErrors.Add(NameOf(GivenName), ex.Message)
                End If
            End Try
            _wasModified = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the inner IsActive. A rejection is recorded under IsActive, and the local
    ''' Boolean still shows the assigned value.
    ''' </summary>
    Public Property IsActive As Boolean
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            Return _isActive
        End Get
        Set(value As Boolean)
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            If _propertyErrors.ContainsKey(NameOf(IsActive)) Then
                _propertyErrors.Remove(NameOf(IsActive))
            End If
            _isActive = value
            Try
                _person.IsActive = value
            Catch ex As Exception
                If _propertyErrors.ContainsKey(NameOf(IsActive)) Then
                    _propertyErrors(NameOf(IsActive)) = ex.Message
                Else
                    _propertyErrors.Add(NameOf(IsActive), ex.Message)
                End If
            End Try
            _wasModified = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    ''' <summary>
    ''' Throws InvalidOperationException before touching any state when middle names are disabled in
    ''' the application settings. This applies even to Nothing or an empty value, unlike
    ''' CustomUniqueIdentifier, which lets empty values through.
    ''' </summary>
    Public Property MiddleName As String
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            Return _middleName
        End Get
        Set(value As String)
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            If Not Valvivio.ApplicationSettings.AppSettings.MiddleNameEnabled Then
                Throw New InvalidOperationException("The system is not configured to use middle name")
            End If

            If _propertyErrors.ContainsKey(NameOf(MiddleName)) Then
                _propertyErrors.Remove(NameOf(MiddleName))
            End If
            _middleName = value
            Try
                _person.MiddleName = value
            Catch ex As Exception
                If _propertyErrors.ContainsKey(NameOf(MiddleName)) Then
                    _propertyErrors(NameOf(MiddleName)) = ex.Message
                Else
                    _propertyErrors.Add(NameOf(MiddleName), ex.Message)
                End If
            End Try
            _wasModified = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    ''' <summary>
    ''' Uses the same store, forward and record sequence as GivenName, keyed under Surname.
    ''' </summary>
    Public Property Surname As String
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            Return _surname
        End Get
        Set(value As String)
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            If _propertyErrors.ContainsKey(NameOf(Surname)) Then
                _propertyErrors.Remove(NameOf(Surname))
            End If
            _surname = value
            Try
                _person.Surname = value
            Catch ex As Exception
                If _propertyErrors.ContainsKey(NameOf(Surname)) Then
                    _propertyErrors(NameOf(Surname)) = ex.Message
                Else
                    _propertyErrors.Add(NameOf(Surname), ex.Message)
                End If
            End Try
            _wasModified = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    ''' <summary>
    ''' The getter wraps the inner type lazily. The setter stores the given wrapper object itself
    ''' and forwards its inner type.
    ''' </summary>
    Public Property Type As AuroraPersonType
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            If _personType Is Nothing Then
                _personType = New AuroraPersonType(_person.Type)
            End If
            Return _personType
        End Get
        Set(value As AuroraPersonType)
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            If _propertyErrors.ContainsKey(NameOf(Type)) Then
                _propertyErrors.Remove(NameOf(Type))
            End If
            _personType = value
            Try
                ' If value is Nothing, _personType is already Nothing when GetPersonType raises a
                ' NullReferenceException. The catch records that exception as the Type error, and
                ' the next read rebuilds the wrapper from the inner type.
                _person.Type = value.GetPersonType
            Catch ex As Exception
                If _propertyErrors.ContainsKey(NameOf(Type)) Then
                    _propertyErrors(NameOf(Type)) = ex.Message
                Else
                    _propertyErrors.Add(NameOf(Type), ex.Message)
                End If
            End Try
            _wasModified = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    Public Property Comment As String
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            Return _comment
        End Get
        Set(value As String)
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            If _propertyErrors.ContainsKey(NameOf(Comment)) Then
                _propertyErrors.Remove(NameOf(Comment))
            End If
            _comment = value
            Try
                _person.Comment = value
            Catch ex As Exception
                If _propertyErrors.ContainsKey(NameOf(Comment)) Then
                    _propertyErrors(NameOf(Comment)) = ex.Message
                Else
                    _propertyErrors.Add(NameOf(Comment), ex.Message)
                End If
            End Try
            _wasModified = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    ''' <summary>
    ''' This wrapper adds no format check of its own. The inner Email setter decides whether the
    ''' value is accepted, and its exception message becomes the Email error.
    ''' </summary>
    Public Property Email As String
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            Return _email
        End Get
        Set(value As String)
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            If _propertyErrors.ContainsKey(NameOf(Email)) Then
                _propertyErrors.Remove(NameOf(Email))
            End If
            _email = value
            Try
                _person.Email = value
            Catch ex As Exception
                If _propertyErrors.ContainsKey(NameOf(Email)) Then
                    _propertyErrors(NameOf(Email)) = ex.Message
                Else
                    _propertyErrors.Add(NameOf(Email), ex.Message)
                End If
            End Try
            _wasModified = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    ''' <summary>
    ''' Read-only. Save copies it from the inner person after a successful save, and
    ''' PersonPropertyChanged updates it when the inner person reports IsDeleted.
    ''' </summary>
    Public ReadOnly Property IsDeleted As Boolean
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            Return _isDeleted
        End Get
    End Property

    ''' <summary>
    ''' Private, and guarded before any state changes: both accessors throw
    ''' InvalidOperationException while the current thread principal reports the ActiveDirectory
    ''' role. Otherwise the setter follows the same store, forward and record pattern.
    ''' </summary>
    Private Property SID As String
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            If Thread.CurrentPrincipal.IsInRole("ActiveDirectory") Then
                Throw New InvalidOperationException("You must register an active directory license before using this feature")
            End If
            Return _SID
        End Get
        Set(value As String)
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            If Thread.CurrentPrincipal.IsInRole("ActiveDirectory") Then
                Throw New InvalidOperationException("You must register an active directory license before using this feature")
            End If
            If _propertyErrors.ContainsKey(NameOf(SID)) Then
                _propertyErrors.Remove(NameOf(SID))
            End If
            _SID = value
            Try
                _person.SID = value
            Catch ex As Exception
                If _propertyErrors.ContainsKey(NameOf(SID)) Then
                    _propertyErrors(NameOf(SID)) = ex.Message
                Else
                    _propertyErrors.Add(NameOf(SID), ex.Message)
                End If
            End Try
            _wasModified = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    ''' <summary>
    ''' Uses the same role guard and setter pattern as SID, forwarding to the inner ADlink flag.
    ''' </summary>
    Private Property ADlink As Boolean
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            If Thread.CurrentPrincipal.IsInRole("ActiveDirectory") Then
                Throw New InvalidOperationException("You must register an active directory license before using this feature")
            End If
            Return _ADlink
        End Get
        Set(value As Boolean)
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            If Thread.CurrentPrincipal.IsInRole("ActiveDirectory") Then
                Throw New InvalidOperationException("You must register an active directory license before using this feature")
            End If
            If _propertyErrors.ContainsKey(NameOf(ADlink)) Then
                _propertyErrors.Remove(NameOf(ADlink))
            End If
            _ADlink = value
            Try
                _person.ADlink = value
            Catch ex As Exception
                If _propertyErrors.ContainsKey(NameOf(ADlink)) Then
                    _propertyErrors(NameOf(ADlink)) = ex.Message
                Else
                    _propertyErrors.Add(NameOf(ADlink), ex.Message)
                End If
            End Try
            _wasModified = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    ''' <summary>
    ''' A read-only display name taken from the inner person's ToString. It changes only when the
    ''' inner person reports a Name change.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            Return _name
        End Get
    End Property

    ''' <summary>
    ''' Builds the collection once. Later additions and removals arrive through
    ''' PersonOptionalFieldsChangedHandler, so the same instance is returned until Dispose.
    ''' </summary>
    Public ReadOnly Property CommonOptionalFields As ObservableCollection(Of AuroraPersonOptionalField)
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            AuroraUser.CheckThreadUser()
            If _commonOptionalFields Is Nothing Then
                ' The principal is captured before StartBaseClassOperation so that
                ' EndBaseClassOperation can restore the caller's identity. The same capture,
                ' start, try, end and rethrow shape recurs throughout the class.
                Dim principal = Thread.CurrentPrincipal
                Dim user = AuroraUser.GetCurrentAuroraUser()
                Dim ex As Exception = Nothing
                ' With no current AuroraUser, the null-conditional calls do nothing. The inner
                ' collection is then read under whatever principal the thread already has.
                user?.StartBaseClassOperation()
                Try
                    _commonOptionalFields = New ObservableCollection(Of AuroraPersonOptionalField)(From optField In _person.CommonFields Select New AuroraPersonOptionalField(Me, optField))
                    ' The cast assumes the inner list is an MTObservableCollection. The handler is
                    ' attached inside the Nothing check, so it is attached once per load, and
                    ' Dispose removes it.
                    AddHandler CType(_person.CommonFields, MTObservableCollection(Of Valvivio.PersonOptionalField)).CollectionChanged, AddressOf PersonOptionalFieldsChangedHandler
                Catch keyEx As Exception
                    ex = keyEx
                End Try
                user?.EndBaseClassOperation(principal)

                ' The exception is held and rethrown only after the principal is restored, so a
                ' failure in the query does not leave the thread under the base-class identity.
                If ex IsNot Nothing Then
                    Throw ex
                End If
            End If
            Return _commonOptionalFields
        End Get
    End Property

    Public ReadOnly Property Credentials As ObservableCollection(Of AuroraCredential)
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            AuroraUser.CheckThreadUser()
            ' Besides first access, the collection is rebuilt whenever its count differs from the
            ' inner list. For example, if the inner list holds 3 credentials and the wrapper holds
            ' 2, a new collection of 3 fresh wrappers replaces the old one. A caller still holding
            ' the earlier instance keeps the old contents.
            If _credentials Is Nothing OrElse _credentials.Count <> _person.Credentials.Count Then
                Dim principal = Thread.CurrentPrincipal
                Dim user = AuroraUser.GetCurrentAuroraUser()
                user?.StartBaseClassOperation()
                Dim ex As Exception = Nothing
                Try
                    ' Each credential wrapper receives this person as its parent.
                    _credentials = New ObservableCollection(Of AuroraCredential)(From c In _person.Credentials Select New AuroraCredential(c, Me))
                    AddHandler CType(_person.Credentials, MTObservableCollection(Of Valvivio.Credential)).CollectionChanged, AddressOf CredentialListChangedHandler
                Catch keyEx As Exception
                    ex = keyEx
                End Try
                user?.EndBaseClassOperation(principal)
                If ex IsNot Nothing Then
                    Throw ex
                End If
            End If
            Return _credentials
        End Get
    End Property

    ''' <summary>
    ''' Reading this without a current AuroraUser leaves the field Nothing and returns Nothing. The
    ''' next read then tries again.
    ''' </summary>
    Public ReadOnly Property EnrolledSites As ObservableCollection(Of AuroraPersonSettingsBySite)
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            AuroraUser.CheckThreadUser()
            If _enrolledSites Is Nothing Then
                Dim principal = Thread.CurrentPrincipal
                Dim user = AuroraUser.GetCurrentAuroraUser()
                user?.StartBaseClassOperation()
                Dim ex As Exception = Nothing
                Try
                    If user IsNot Nothing Then
                        ' The user's site list is copied once before the loop, so every inner site
                        ' is matched against the same snapshot.
                        Dim auroraSites = (From s In user.Sites Select s).ToList
                        _enrolledSites = New ObservableCollection(Of AuroraPersonSettingsBySite)
                        For ii = 0 To _person.EnrolledSites.Count - 1
                            ' Re-enters the base-class operation whenever the thread principal is
                            ' no longer a ValvivioPrincipal, so each indexer and Site read runs
                            ' under it.
                            If TypeOf Thread.CurrentPrincipal IsNot Valvivio.ValvivioPrincipal Then
                                user.StartBaseClassOperation()
                            End If
                            ' Sites the user cannot see are skipped, so the collection can be
                            ' shorter than the inner list. A person enrolled at three sites, two
                            ' of them visible to the user, yields two entries.
                            Dim kSettings = _person.EnrolledSites(ii)
                            Dim kSite As Valvivio.Site = kSettings.Site
                            If kSite IsNot Nothing Then
                                ' The match relies on AuroraSite.Equals accepting an inner Site.
                                Dim auroraSite = (From s In auroraSites Where s.Equals(kSite)).FirstOrDefault
                                If auroraSite IsNot Nothing Then
                                    _enrolledSites.Add(New AuroraPersonSettingsBySite(Me, auroraSite, kSettings))
                                End If
                            End If
                        Next
                    End If
                Catch keyEx As Exception
                    ' The Throw inside the Catch still runs the Finally first, so the principal is
                    ' restored before the exception leaves the getter. _enrolledSites was already
                    ' assigned before the loop, so later reads return whatever was added before
                    ' the failure.
                    ex = keyEx
                    If ex IsNot Nothing Then
                        Throw ex
                    End If
                Finally
                    user?.EndBaseClassOperation(principal)
                End Try
            End If

            Return _enrolledSites
        End Get
    End Property

    ''' <summary>
    ''' Loads through loadPhotos on first access, then returns the same collection, which
    ''' PhotosListChangedHandler keeps in step.
    ''' </summary>
    Public ReadOnly Property Photos As ObservableCollection(Of AuroraImage)
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            loadPhotos()
            Return _photos
        End Get
    End Property

    ''' <summary>
    ''' Fills _photos and _defaultPhoto together, so callers invoke it before reading either one.
    ''' The default is the loaded wrapper equal to the inner default, or Nothing when the inner
    ''' person has no default or no wrapper matches.
    ''' </summary>
    Private Sub loadPhotos()
        AuroraUser.CheckThreadUser()
        If _photos Is Nothing Then
            Dim principal = Thread.CurrentPrincipal
            Dim user = AuroraUser.GetCurrentAuroraUser()
            user?.StartBaseClassOperation()
            Dim ex As Exception = Nothing
            Try

                _photos = New ObservableCollection(Of AuroraImage)(From photo In _person.Photos Select New AuroraImage(photo))
                If _person.DefaultPhoto IsNot Nothing Then
                    _defaultPhoto = _photos.FirstOrDefault(Function(aurImage) aurImage.Equals(_person.DefaultPhoto))
                End If
                ' Attached after the initial copy. From then on, inner Add and Remove events keep
                ' _photos in step.
                AddHandler CType(_person.Photos, MTObservableCollection(Of Valvivio.ValvivioImage)).CollectionChanged, AddressOf PhotosListChangedHandler
            Catch keyEx As Exception
                ex = keyEx
            End Try
            user?.EndBaseClassOperation(principal)
            If ex IsNot Nothing Then
                Throw ex
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike credential and optional-field wrappers, visit wrappers are created without a
    ''' reference back to this person.
    ''' </summary>
    Public ReadOnly Property Visits As ObservableCollection(Of AuroraVisit)
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            AuroraUser.CheckThreadUser()
            If _visits Is Nothing Then
                Dim principal = Thread.CurrentPrincipal
                Dim user = AuroraUser.GetCurrentAuroraUser()
                user?.StartBaseClassOperation()
                Dim ex As Exception = Nothing
                Try

                    _visits = New ObservableCollection(Of AuroraVisit)(From v In _person.Visits Select New AuroraVisit(v))
                    AddHandler CType(_person.Visits, MTObservableCollection(Of Valvivio.Visit)).CollectionChanged, AddressOf VisitListChangedHandler
                Catch keyEx As Exception
                    ex = keyEx
                End Try
                user?.EndBaseClassOperation(principal)
                If ex IsNot Nothing Then
                    Throw ex
                End If
            End If
            Return _visits
        End Get
    End Property


    Public ReadOnly Property WasModified As Boolean
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' Set by the constructor and by the inner LastRefreshed notification. Refresh itself does not
    ''' copy it.
    ''' </summary>
    Public ReadOnly Property LastRefreshed As Date?
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            Return _lastRefreshed
        End Get
    End Property

    ''' <summary>
    ''' Refresh and the inner LastUpdate notification keep this current. Any other tracked change
    ''' that reaches the final block of PersonPropertyChanged also copies it.
    ''' </summary>
    Public ReadOnly Property LastUpdate As Date?
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
            Return _lastUpdate
        End Get
    End Property

    ''' <summary>
    ''' A Friend constructor that wraps an existing inner person, as CreatePerson does. The handlers
    ''' are attached before the values are copied. The collections, _SID and _personType are not
    ''' filled here.
    ''' </summary>
    Friend Sub New(ByVal p As Valvivio.Person)
        AuroraUser.CheckThreadUser()
        _person = p
        ' Wiring Disposed means that disposing the inner person also disposes this wrapper. After
        ' that, every member that checks disposedValue throws ObjectDisposedException.
        AddHandler _person.PropertyChanged, AddressOf PersonPropertyChanged
        AddHandler _person.Disposed, AddressOf PersonResourceDisposed
        _ID = p.ID
        _extendedEntry = p.Accessibility
        _ADlink = p.ADlink
        _comment = p.Comment
        _email = p.Email
        _givenName = p.GivenName
        _isActive = p.IsActive
        _isDeleted = p.IsDeleted
        _isNew = p.IsNew
        _lastRefreshed = p.LastRefreshed
        _lastUpdate = p.LastUpdate
        _middleName = p.MiddleName
        _name = p.ToString
        _securityLevel = p.SecurityLevel
        _surname = p.Surname
        _customUniqueIdentifier = p.CustomUniqueIdentifier
        _wasModified = p.WasModified
    End Sub

    ''' <summary>
    ''' Adds a photo without making it the default.
    ''' </summary>
    Public Function AddPhoto(imageContent As Byte(), imageType As Enums.ImageExtension) As AuroraImage
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        Return AddPhoto(imageContent, imageType, False)
    End Function

    Public Function AddPhoto(imageContent As Byte(), imageType As Enums.ImageExtension, setAsDefault As Boolean) As AuroraImage
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        AuroraUser.CheckThreadUser()
        ' Photos are loaded before this method opens its own base-class operation, because
        ' loadPhotos opens and closes one of its own.
        If _photos Is Nothing Then
            loadPhotos()
        End If
        Dim newImage As AuroraImage = Nothing
        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            ' The image is created in the inner Photos list. The fixed image type and the flag are
            ' passed unchanged.
            Dim kImage As Valvivio.ValvivioImage = _person.Photos.Create(imageContent, Valvivio.Enums.ImageType.Normal, imageType, True)
            If kImage IsNot Nothing Then
                newImage = New AuroraImage(kImage)
                If newImage IsNot Nothing Then
                    ' Creating the image may already have raised the inner list's Add event, in
                    ' which case PhotosListChangedHandler has added a wrapper. The Equals check
                    ' prevents a second entry for the same image.
                    If _photos.FirstOrDefault(Function(x) x.Equals(newImage)) Is Nothing Then
                        _photos.Add(newImage)
                    End If
                    _wasModified = True
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))

                    ' The default is set after the image is in _photos. The DefaultPhoto case of
                    ' PersonPropertyChanged then finds the existing wrapper instead of creating
                    ' another one.
                    If setAsDefault Then
                        _person.DefaultPhoto = newImage.GetValvivioImage
                    End If

                End If
            End If
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
        Return newImage
    End Function

    ''' <summary>
    ''' Marks the person modified and raises WasModified before delegating to the image wrapper's
    ''' Delete. The wrapper leaves _photos through PhotosListChangedHandler when the inner list
    ''' reports the removal. No base-class operation is opened here.
    ''' </summary>
    Public Sub RemovePhoto(photoToRemove As AuroraImage)
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        _wasModified = True
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        photoToRemove.Delete()
    End Sub

    ''' <summary>
    ''' Uses the same order as RemovePhoto: the flag and notification come first, then the image
    ''' wrapper makes itself the default. _defaultPhoto follows through the DefaultPhoto case of
    ''' PersonPropertyChanged.
    ''' </summary>
    Public Sub SetDefaultPhoto(newDefaultPhoto As AuroraImage)
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        _wasModified = True
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        newDefaultPhoto.SetAsDefault()
    End Sub

    ''' <summary>
    ''' The credential is created on the inner list. The returned wrapper is then looked up by ID
    ''' through Credentials.
    ''' </summary>
    Public Function AddCredential(type As Enums.CredentialType, cardNumber As String) As AuroraCredential
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        AuroraUser.CheckThreadUser()
        Dim kCred As Valvivio.Credential = Nothing
        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            kCred = _person.Credentials.Create(type, cardNumber)
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
        Dim newCred As AuroraCredential = Nothing
        If kCred IsNot Nothing Then
            ' The Credentials getter runs after this method's base-class operation has ended, and
            ' it opens its own. Because it rebuilds when the counts differ, the new credential is
            ' found whether or not CredentialListChangedHandler has already added it. Nothing is
            ' returned when creation yields Nothing or no wrapper has the ID.
            newCred = Credentials.FirstOrDefault(Function(x) x.ID = kCred.ID)
        End If
        Return newCred
    End Function

    ''' <summary>
    ''' The batch and number are upper-cased and joined with a hyphen: cardBatch "ab" and cardNumber
    ''' "12c" give "AB-12C". A Nothing argument fails inside the Try and is rethrown after the
    ''' principal is restored.
    ''' </summary>
    Public Function AddCredential(type As Enums.CredentialType, cardBatch As String, cardNumber As String) As AuroraCredential
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        AuroraUser.CheckThreadUser()
        Dim kCred As Valvivio.Credential = Nothing
        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            kCred = _person.Credentials.Create(type, $"{cardBatch.ToUpper}-{cardNumber.ToUpper}")
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
        Dim newCred As AuroraCredential = Nothing
        If kCred IsNot Nothing Then
            newCred = Credentials.FirstOrDefault(Function(x) x.ID = kCred.ID)
        End If
        Return newCred
    End Function

    ''' <summary>
    ''' Three checks run in a fixed order before any operation starts: the system RSA key, the
    ''' credential type, and then a non-empty file.
    ''' </summary>
    Public Function AddCredential(type As Enums.CredentialType, mobileCredentialFile As Byte()) As AuroraCredential
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        AuroraUser.CheckThreadUser()

        If Not Valvivio.ApplicationSettings.AppSettings.RSAKeyExists Then
            Throw New InvalidOperationException("No RSA key exists in the system.")
        End If

        If type <> CredentialType.MobileBLE Then
            Throw New ArgumentException("This method only supports Mobile BLE credential types.", NameOf(type))
        End If

        If mobileCredentialFile Is Nothing OrElse mobileCredentialFile.Length = 0 Then
            Throw New ArgumentException("Please provide the mobile credential file", NameOf(mobileCredentialFile))
        End If

        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        Dim kCred As Valvivio.Credential = Nothing
        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        If Valvivio.ApplicationSettings.AppSettings.RSAKeyExists AndAlso type = CredentialType.MobileBLE AndAlso mobileCredentialFile IsNot Nothing Then
            Dim fileCreds As Valvivio.MobileBLECredentialFile = Nothing
            Try
                ' A file in the wrong format is reported as an ArgumentException that names the
                ' file parameter. Any other decryption error is rethrown unchanged.
                fileCreds = Valvivio.MobileBLECredentialFile.DecryptMobileBLECredentialFile(mobileCredentialFile)
            Catch invalEx As IO.InvalidDataException
                ex = New ArgumentException("Invalid mobile credential file: the file is not the correct format.", NameOf(mobileCredentialFile))
            Catch keyEx As Exception
                ex = keyEx
            End Try
            If fileCreds IsNot Nothing Then
                ' Only the first credential in the file whose Exists is False is used. If every
                ' credential in the file already exists, an ArgumentException results. If
                ' decryption failed, fileCreds is Nothing, this step is skipped and ex keeps the
                ' decryption error.
                Dim newFileCred = fileCreds.Credentials.FirstOrDefault(Function(x) Not x.Exists)
                If newFileCred IsNot Nothing Then
                    Try
                        ' The file entry's OEM information and registration key are passed to the
                        ' inner Create, with Nothing as the third argument.
                        kCred = _person.Credentials.Create(type, newFileCred.OemInfo, Nothing, newFileCred.RegistrationKey)
                    Catch keyEx As Exception
                        ex = keyEx
                    End Try
                Else
                    ex = New ArgumentException("You must have new mobile credentials available in your encrypted file.", NameOf(mobileCredentialFile))
                End If
            End If

        End If
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
        Dim newCred As AuroraCredential = Nothing
        If kCred IsNot Nothing Then
            newCred = Credentials.FirstOrDefault(Function(x) x.ID = kCred.ID)
        End If
        Return newCred
    End Function


    ''' <summary>
    ''' Site scope is checked before the operation opens. An AuroraUser with a non-empty
    ''' CurrentSites list must include the site, while an empty list allows any site.
    ''' </summary>
    Public Sub RemovePersonFromSite(site As AuroraSite)
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        AuroraUser.CheckThreadUser()
        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        If user IsNot Nothing Then
            If user.CurrentSites.Count > 0 Then
                If Not user.CurrentSites.Contains(site) Then
                    Throw New ArgumentException("You cannot remove a person from a site that you are not working with. The site must be in your CurrentSites.", NameOf(site))
                End If
            End If
        Else
            ' With no AuroraUser, the thread principal must be a ValvivioPrincipal, and the site
            ' is checked against its Sites instead.
            Dim kUser = CType(Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal)
            ' CType raises InvalidCastException if the principal is some other type, and this
            ' happens before anything is changed.
            If Not kUser.Sites.Contains(site.GetSite) Then
                Throw New ArgumentException("You cannot add a person to a site that you are not working with. The site must be in your CurrentSites.", NameOf(site))
            End If
        End If

        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            ' The local EnrolledSites collection is rebuilt only when the inner person reports an
            ' EnrolledSites change, which PersonPropertyChanged turns into a call to
            ' ResetEnrolledSites.
            _person.RemoveFromSite(site.GetSite)
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Applies the same site-scope rules as RemovePersonFromSite. An AuroraUser with an empty
    ''' CurrentSites list may enrol the person at any site.
    ''' </summary>
    Public Sub AddPersonToSite(site As AuroraSite)
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        AuroraUser.CheckThreadUser()
        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        If user IsNot Nothing Then
            If user.CurrentSites.Count > 0 Then
                If Not user.CurrentSites.Contains(site) Then
                    Throw New ArgumentException("You cannot add a person to a site that you are not working with. The site must be in your CurrentSites.", NameOf(site))
                End If
            End If

        Else
            Dim kUser = CType(Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal)
            If Not kUser.Sites.Contains(site.GetSite) Then
                Throw New ArgumentException("You cannot add a person to a site that you are not working with. The site must be in your CurrentSites.", NameOf(site))
            End If
        End If

        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            ' As with removal, the local EnrolledSites collection follows through
            ' PersonPropertyChanged rather than being updated here.
            _person.EnrollInSite(site.GetSite)
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Adds a common optional field to the inner person and returns nothing. The new wrapper
    ''' appears in a loaded CommonOptionalFields through PersonOptionalFieldsChangedHandler.
    ''' </summary>
    Public Sub AddPersonOptionalField(optField As AuroraOptionalField)
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        AuroraUser.CheckThreadUser()
        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            _person.CommonFields.Create(optField.GetOptionalField)
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Validation runs first through CheckForErrors. Only a person without errors reaches the inner
    ''' Save, after which the errors are cleared and the flags are copied back.
    ''' </summary>
    Public Sub Save()
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        AuroraUser.CheckThreadUser()
        If _person IsNot Nothing Then
            Dim principal = Thread.CurrentPrincipal
            Dim user = AuroraUser.GetCurrentAuroraUser()
            user?.StartBaseClassOperation()
            Dim ex As Exception = Nothing
            Try
                ' CheckForErrors throws any exception it catches itself, so the ex passed in is
                ' still Nothing here.
                If Not CheckForErrors(ex) Then


                    ' A person with photos but no default gets the first photo as default. With
                    ' two photos and none chosen, Photos(0) becomes the default before the save.
                    If _person.DefaultPhoto Is Nothing AndAlso _person.Photos.Count > 0 Then
                        _person.DefaultPhoto = _person.Photos(0)
                    End If
                    _person.Save()
                    ' The dictionary is emptied without per-property notifications, unlike
                    ' ClearErrors.
                    _propertyErrors.Clear()
                    _wasModified = False
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
                    ' IsNew and IsDeleted are read from the inner person after its save.
                    _isNew = _person.IsNew
                    _isDeleted = _person.IsDeleted
                Else
                    ' A ValidationException is not a ValvivioValidationException, so it falls to
                    ' the last Catch. It is rethrown, carrying the Error text, after the principal
                    ' is restored.
                    Throw New ValidationException("Could not save the person. " & Environment.NewLine & "Please correct the following validation errors and try again: " & Environment.NewLine & [Error])
                End If
            Catch valEx As Valvivio.ValvivioValidationException
                'validate all properties
                For Each err As Valvivio.ValvivioValidationError In valEx.InvalidPropertyErrors
                    ' Errors from the inner save are distributed by instance type to this wrapper
                    ' or the child wrapper they belong to. This exception is not rethrown, so Save
                    ' returns normally and the errors are visible through Item, Error and the
                    ' children.
                    Dim tp = err.Instance.GetType
                    If tp Is GetType(Valvivio.Person) Then
                        For Each prop In err.PropertyNames
                            Dim propertyName As String = prop
                            ' Accessibility errors are stored under ExtendedEntry, the name that
                            ' bindings on this wrapper use.
                            If prop = NameOf(Valvivio.Person.Accessibility) Then
                                propertyName = NameOf(ExtendedEntry)
                            End If
                            ' Unlike CheckForErrors, this path overwrites an existing message and
                            ' also stores names that are not properties of this wrapper.
                            If _propertyErrors.ContainsKey(propertyName) Then
                                _propertyErrors(propertyName) = err.ErrorMessage
                            Else
                                _propertyErrors.Add(propertyName, err.ErrorMessage)
                            End If
                            ' The notification carries the inner name. An Accessibility error is
                            ' therefore announced as Accessibility, although it is stored under
                            ' ExtendedEntry.
                            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
                        Next
                    ElseIf tp Is GetType(Valvivio.Credential) Then
                        Dim kCred = CType(err.Instance, Valvivio.Credential)
                        ' Reading Credentials here can rebuild that collection if the counts
                        ' differ.
                        Dim auroraCred As AuroraCredential = (From c In Credentials Where c.Equals(kCred)).FirstOrDefault
                        If auroraCred IsNot Nothing Then
                            For Each propName In err.PropertyNames
                                auroraCred.ErrorDetected(propName, err.ErrorMessage)
                            Next
                        End If
                    ElseIf tp Is GetType(Valvivio.CredentialSettingsBySite) Then
                        Dim kCredSbs = CType(err.Instance, Valvivio.CredentialSettingsBySite)
                        Dim auroraCred As AuroraCredential = (From c In Credentials Where c.Equals(kCredSbs.Credential)).FirstOrDefault
                        If auroraCred IsNot Nothing Then
                            Dim credSbs As AuroraCredentialSettingsBySite = (From s In auroraCred.SettingsBySite Where s.Equals(kCredSbs)).FirstOrDefault
                            If credSbs IsNot Nothing Then
                                For Each propName In err.PropertyNames
                                    credSbs.ErrorDetected(propName, err.ErrorMessage)
                                Next
                            End If
                        End If
                    ElseIf tp Is GetType(Valvivio.PersonOptionalField) Then
                        Dim kOptField = CType(err.Instance, Valvivio.PersonOptionalField)

                        Dim optField As AuroraPersonOptionalField = Nothing


                        ' Optional fields without a site are common fields. Site fields are found
                        ' through the enrolled-site wrapper whose site equals the field's site,
                        ' and the error is dropped when no matching wrapper exists.
                        If kOptField.Site Is Nothing Then
                            optField = CommonOptionalFields.FirstOrDefault(Function(x) x.Equals(kOptField))
                        Else
                            Dim settingsBySite As AuroraPersonSettingsBySite = EnrolledSites.FirstOrDefault(Function(x) x.Equals(kOptField.Site))
                            If settingsBySite IsNot Nothing Then
                                optField = settingsBySite.SiteOptionalFields.FirstOrDefault(Function(x) x.Equals(kOptField))
                            End If
                        End If

                        If optField IsNot Nothing Then
                            For Each propName In err.PropertyNames
                                optField.ErrorDetected(propName, err.ErrorMessage)
                            Next
                        End If
                    ElseIf tp Is GetType(Valvivio.PersonSettingsBySite) Then
                        ' nothing to do -> catch-all
                    ElseIf tp Is GetType(Valvivio.Visit) Then
                        Dim kVisit = CType(err.Instance, Valvivio.Visit)
                        Dim auroraVisit = Visits.FirstOrDefault(Function(x) x.Equals(kVisit))
                        If auroraVisit IsNot Nothing Then
                            For Each propName In err.PropertyNames
                                auroraVisit.ErrorDetected(propName, err.ErrorMessage)
                            Next
                        End If
                    Else
                        ' nothing to do -> catch-all
                    End If
                Next
            Catch keyEx As Exception
                ex = keyEx
            End Try
            user?.EndBaseClassOperation(principal)
            If ex IsNot Nothing Then
                Throw ex
            End If
        End If
    End Sub

    ''' <summary>
    ''' The inner person is deleted through the principal's People collection. The wrapper is
    ''' disposed only when that call reports success.
    ''' </summary>
    Public Sub Delete()
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        AuroraUser.CheckThreadUser()
        If _person IsNot Nothing Then
            Dim principal = Thread.CurrentPrincipal
            Dim user As AuroraUser = AuroraUser.GetCurrentAuroraUser()
            user?.StartBaseClassOperation()
            Dim ex As Exception = Nothing
            Dim delOk As Boolean
            Try
                ' The thread principal must be a ValvivioPrincipal during the base-class
                ' operation.
                Dim keyUser = CType(Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal)
                delOk = keyUser.People.Delete(_person)
            Catch keyEx As Exception
                ex = keyEx
            Finally
                user?.EndBaseClassOperation(principal)
                ' The exception is rethrown from the Finally after the principal is restored, so
                ' Dispose is not reached on failure.
                If ex IsNot Nothing Then
                    Throw ex
                End If
            End Try
            If delOk Then
                ' After this, every member that checks disposedValue throws
                ' ObjectDisposedException.
                Dispose()
            End If
        End If
    End Sub

    Public Sub Undo()
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        AuroraUser.CheckThreadUser()
        If _person IsNot Nothing Then
            Dim principal = Thread.CurrentPrincipal
            Dim user = AuroraUser.GetCurrentAuroraUser()
            user?.StartBaseClassOperation()
            Dim ex As Exception = Nothing
            Try
                ' Errors are cleared first: they described the rejected values, and a property with
                ' an error would not take the restored value. The inner object is rolled back next
                ' so each wrapper's Synchronize reads the restored values.
                ClearErrors()
                _person.RejectChanges()
                ' Only collections that are already loaded are resynchronized. Unloaded ones will
                ' be built from the restored inner data on their first read.
                If _credentials IsNot Nothing Then
                    For Each cred In _credentials
                        cred.Synchronize()
                    Next
                End If
                If _commonOptionalFields IsNot Nothing Then
                    For Each optField In _commonOptionalFields
                        optField.Synchronize()
                    Next
                End If
                If _enrolledSites IsNot Nothing Then
                    For Each settingsBySite In _enrolledSites
                        settingsBySite.Synchronize()
                    Next
                End If
                If _photos IsNot Nothing Then
                    ' Photos get a rollback of the inner list instead of a per-wrapper
                    ' Synchronize. Any Add or Remove events that result reach
                    ' PhotosListChangedHandler.
                    _person.Photos.RejectChanges()
                End If
                ' The flag is reset locally rather than copied from the inner person.
                _wasModified = False
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
            Catch keyEx As Exception
                ex = keyEx
            End Try
            user?.EndBaseClassOperation(principal)
            If ex IsNot Nothing Then
                Throw ex
            End If
        End If
    End Sub

    ''' <summary>
    ''' The parameterless form discards local changes.
    ''' </summary>
    Public Sub Refresh()
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        Refresh(False)
    End Sub

    ''' <summary>
    ''' With keepChanges False, errors are cleared, the person is reloaded, and validation runs
    ''' again so that errors still valid for the fresh values reappear. With True, the errors and
    ''' the inner changes are kept and validation is skipped.
    ''' </summary>
    Public Sub Refresh(keepChanges As Boolean)
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        AuroraUser.CheckThreadUser()
        If _person IsNot Nothing Then
            Dim principal = Thread.CurrentPrincipal
            Dim user = AuroraUser.GetCurrentAuroraUser()
            user?.StartBaseClassOperation()
            Dim ex As Exception = Nothing
            Try
                If Not keepChanges Then
                    ClearErrors()
                End If
                _person.Refresh(keepChanges)
                ' The comparison happens before the field is overwritten, so LastUpdate is
                ' announced only when the reload changed it, for example from Nothing to a date or
                ' from one date to another.
                If Not _lastUpdate.Equals(_person.LastUpdate) Then
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LastUpdate)))
                End If
                _lastUpdate = _person.LastUpdate
                ' WasModified is copied from the inner person and announced on each completed
                ' refresh, whether or not it changed.
                _wasModified = _person.WasModified
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))

                If Not keepChanges Then
                    ' The Boolean result is ignored. Any errors found go into _propertyErrors and
                    ' the child wrappers. A validation exception is thrown by CheckForErrors
                    ' itself, caught below and rethrown after the principal is restored.
                    CheckForErrors(ex)
                End If
            Catch keyEx As Exception
                ex = keyEx
            End Try
            user?.EndBaseClassOperation(principal)
            If ex IsNot Nothing Then
                Throw ex
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates an unsaved inner person through the principal's People collection and wraps it.
    ''' </summary>
    Public Shared Function CreatePerson() As AuroraPerson
        AuroraUser.CheckThreadUser()
        Dim newPerson As AuroraPerson = Nothing
        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            ' The principal is read after StartBaseClassOperation, so it is whatever that call
            ' left on the thread. A principal of any other type leads to a SecurityException.
            Dim kPrincipal = TryCast(Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal)
            If kPrincipal IsNot Nothing Then
                Dim kPerson = kPrincipal.People.Create
                newPerson = New AuroraPerson(kPerson)
            Else
                Throw New SecurityException("You must be logged in before you can use this feature")
            End If
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
        Return newPerson
    End Function

    ''' <summary>
    ''' The names are checked with IsNullOrEmpty before any operation opens, so a whitespace-only
    ''' name passes here, while CreatePersonDirect rejects it.
    ''' </summary>
    Public Shared Function CreatePerson(givenName As String, surname As String) As AuroraPerson
        AuroraUser.CheckThreadUser()
        If String.IsNullOrEmpty(givenName) Then
            Throw New ArgumentException("You must supply a given name", NameOf(givenName))
        End If
        If String.IsNullOrEmpty(surname) Then
            Throw New ArgumentException("You must supply a surname", NameOf(surname))
        End If
        Dim newPerson As AuroraPerson = Nothing
        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try


            ' CType is used rather than TryCast. A principal of another type raises
            ' InvalidCastException, which is caught and rethrown, so the SecurityException branch
            ' is reached only when the principal is Nothing.
            Dim kPrincipal = CType(Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal)
            If kPrincipal IsNot Nothing Then
                Dim kPerson = kPrincipal.People.Create
                ' The names are set on the inner person before wrapping, so the constructor copies
                ' them into the local fields.
                kPerson.GivenName = givenName
                kPerson.Surname = surname
                newPerson = New AuroraPerson(kPerson)
            Else
                Throw New SecurityException("You must be logged in before you can use this feature")
            End If
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)

        If ex IsNot Nothing Then
            Throw ex
        End If
        Return newPerson
    End Function

    ''' <summary>
    ''' Friend access to the inner person. It does not check disposedValue and returns Nothing after
    ''' Dispose.
    ''' </summary>
    Friend Function GetPerson() As Valvivio.Person
        Return _person
    End Function

    ''' <summary>
    ''' The new visit reaches a loaded Visits collection through VisitListChangedHandler when the
    ''' inner Visits list reports it.
    ''' </summary>
    Public Sub ScheduleVisit()
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPerson))
        AuroraUser.CheckThreadUser()
        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            _person.ScheduleVisit()
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' A Nothing argument becomes a default criteria object. The principal is cast straight to
    ''' AuroraUser and no base-class operation is opened, so the search runs under the AuroraUser
    ''' itself.
    ''' </summary>
    Public Shared Function FindPeople(searchCriteria As AuroraPersonSearchCriteria) As IEnumerable(Of AuroraPerson)
        AuroraUser.CheckThreadUser()
        If searchCriteria Is Nothing Then
            searchCriteria = New AuroraPersonSearchCriteria()
        End If
        Return CType(Thread.CurrentPrincipal, AuroraUser).FindPeople(searchCriteria)
    End Function

    ''' <summary>
    ''' Unlike FindPeople, Nothing criteria throw ArgumentException. Only IDs come back from the
    ''' person pool, and no wrappers are built.
    ''' </summary>
    Public Shared Function FindPeopleIDs(criteria As AuroraPersonSearchCriteria) As List(Of Guid)
        AuroraUser.CheckThreadUser()
        If criteria Is Nothing Then
            Throw New ArgumentException("Please provide a search criteria", NameOf(criteria))
        End If
        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        Dim IdList As List(Of Guid) = Nothing
        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            IdList = Valvivio.PersonPool.GetPeopleIDs(criteria.GetPersonSearchCriteria)
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
        Return IdList
    End Function

    ''' <summary>
    ''' Passes Nothing for sites, which skips the site-scope check and sends an empty site array.
    ''' </summary>
    Public Shared Function CreatePersonDirect(givenName As String,
                                              surname As String,
                                              personType As AuroraPersonType,
                                              Optional middleName As String = Nothing,
                                              Optional email As String = Nothing,
                                              Optional active As Boolean = True,
                                              Optional extendedEntry As Boolean = False,
                                              Optional comment As String = Nothing,
                                              Optional customUniqueIdentifier As String = Nothing,
                                              Optional image As Byte() = Nothing,
                                              Optional imageType As Enums.ImageExtension = Enums.ImageExtension.jpg) As Guid
        Return CreatePersonDirect(givenName, surname, personType, Nothing, middleName, email, active, extendedEntry, comment, customUniqueIdentifier, image, imageType)
    End Function


    ''' <summary>
    ''' Creates and stores a person through PersonPool and returns its ID without building a
    ''' wrapper. The names must not be blank, and a person type is required.
    ''' </summary>
    Public Shared Function CreatePersonDirect(givenName As String,
                                              surname As String,
                                              personType As AuroraPersonType,
                                              sites As List(Of AuroraSite),
                                              Optional middleName As String = Nothing,
                                              Optional email As String = Nothing,
                                              Optional active As Boolean = True,
                                              Optional extendedEntry As Boolean = False,
                                              Optional comment As String = Nothing,
                                              Optional customUniqueIdentifier As String = Nothing,
                                              Optional image As Byte() = Nothing,
                                              Optional imageType As Enums.ImageExtension = Enums.ImageExtension.jpg) As Guid

        AuroraUser.CheckThreadUser()
        If String.IsNullOrWhiteSpace(givenName) Then
            Throw New ArgumentException("Please provide a given name.", NameOf(GivenName))
        End If

        If String.IsNullOrWhiteSpace(surname) Then
            Throw New ArgumentException("Please provide a surname.", NameOf(Surname))
        End If

        If personType Is Nothing Then
            Throw New ArgumentException("Please provide a person type", NameOf(PersonType))
        End If

        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        If sites IsNot Nothing Then
            Dim areUserSitesValid = True
            For Each site In sites
                ' An empty CurrentSites list allows any site; otherwise every listed site must be
                ' among them. With no AuroraUser, every site must be among the principal's Sites.
                If (user IsNot Nothing AndAlso user.CurrentSites.Count > 0 AndAlso Not user.CurrentSites.Contains(site)) OrElse
                    (user Is Nothing AndAlso Not CType(Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal).Sites.Contains(site.GetSite)) Then
                    areUserSitesValid = False
                    Exit For
                End If
            Next
            If Not areUserSitesValid Then
                Throw New ArgumentException("You must be working with all of the sites that you are adding the person to.", NameOf(sites))
            End If
        End If

        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Dim personID As Guid
        Try
            ' Each AuroraSite is converted to its inner site. A Nothing list gives an empty array.
            Dim kSites As New List(Of Valvivio.Site)
            If sites IsNot Nothing Then
                For Each site In sites
                    kSites.Add(site.GetSite)
                Next
            End If
            ' The pool method takes its arguments in a different order from this method's
            ' parameters: active and extendedEntry come before email and middleName, and sites
            ' come before image. A new parameter must be placed by position in both lists.
            personID = Valvivio.PersonPool.CreatePersonDirect(givenName, surname, personType.GetPersonType, active, extendedEntry, email, middleName, comment, customUniqueIdentifier, kSites.ToArray, image, imageType)
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
        Return personID
    End Function

    ''' <summary>
    ''' Rewrites the caller's dictionary in place before handing it to the pool. For example,
    ''' {"type": aType, "ExtendedEntry": True} becomes {"type": aType.GetPersonType,
    ''' "Accessibility": True}.
    ''' </summary>
    Public Shared Sub UpdatePersonDirect(personID As Guid, properties As Dictionary(Of String, Object))
        AuroraUser.CheckThreadUser()

        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        If personID = Guid.Empty Then
            Throw New ArgumentException("Please provide a personID", NameOf(personID))
        End If

        If properties Is Nothing OrElse properties.Count = 0 Then
            Throw New ArgumentException("Please provide properties to update.", NameOf(properties))
        End If
        ' Looping over a ToList copy lets the loop remove and add keys in the original dictionary.
        For Each prop In properties.ToList
            If String.Compare(prop.Key, NameOf(AuroraPerson.Type), True) = 0 Then
                ' A Type value that is not an AuroraPersonType is left as given. The key keeps the
                ' caller's spelling, because the names are compared case-insensitively.
                Dim value = TryCast(properties(prop.Key), AuroraPersonType)
                If value IsNot Nothing Then
                    properties(prop.Key) = value.GetPersonType
                End If
            End If
            If String.Compare(prop.Key, NameOf(AuroraPerson.ExtendedEntry), True) = 0 Then
                Dim value = properties(prop.Key)

                ' Removing and re-adding moves the value under the inner property name.
                properties.Remove(prop.Key)
                properties(NameOf(Valvivio.Person.Accessibility)) = value
            End If
        Next

        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            Valvivio.PersonPool.UpdatePersonDirect(personID, properties)
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Deletes a stored person by ID. Guid.Empty is refused before any operation opens.
    ''' </summary>
    Public Shared Sub DeletePersonDirect(personID As Guid)
        AuroraUser.CheckThreadUser()
        If personID = Guid.Empty Then
            Throw New ArgumentException("Person ID cannot be nothing.")
        End If
        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            Valvivio.PersonPool.DeletePersonDirect(personID)
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Hands the caller's ID list to the pool's bulk delete inside a base-class operation.
    ''' </summary>
    Public Shared Sub DeletePeopleDirect(peopleIDs As List(Of Guid))
        AuroraUser.CheckThreadUser()
        If Object.Equals(peopleIDs, Guid.Empty) Then
            Throw New ArgumentException("Person ID cannot be nothing.")
        End If
        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            Valvivio.PersonPool.DeletePeopleDirect(peopleIDs)
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Same as the one-argument form, with the extra flag passed to the pool unchanged.
    ''' </summary>
    Public Shared Sub DeletePeopleDirect(peopleIDs As List(Of Guid), AllCredentialUpload As Boolean)
        AuroraUser.CheckThreadUser()
        If Object.Equals(peopleIDs, Guid.Empty) Then
            Throw New ArgumentException("Person ID cannot be nothing.")
        End If
        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            Valvivio.PersonPool.DeletePeopleDirect(peopleIDs, AllCredentialUpload)
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Enrols a stored person by ID under the same site-scope rules as AddPersonToSite, without
    ''' loading a wrapper.
    ''' </summary>
    Public Shared Sub EnrollPersonInSiteDirect(personID As Guid, site As AuroraSite)

        AuroraUser.CheckThreadUser()
        If personID = Guid.Empty Then
            Throw New ArgumentException("Person ID cannot be nothing.", NameOf(personID))
        End If
        If site Is Nothing Then
            Throw New ArgumentException("You must provide a site", NameOf(site))
        End If
        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        If user IsNot Nothing Then
            If user.CurrentSites.Count > 0 Then
                If Not user.CurrentSites.Contains(site) Then
                    Throw New ArgumentException("You cannot add a person to a site that you are not working with. The site must be in your CurrentSites.", NameOf(site))
                End If
            End If

        Else
            Dim kUser = CType(Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal)
            If Not kUser.Sites.Contains(site.GetSite) Then
                Throw New ArgumentException("You cannot add a person to a site that you are not working with. The site must be in your CurrentSites.", NameOf(site))
            End If
        End If
        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            If site IsNot Nothing Then
                Valvivio.PersonPool.EnrollInSiteDirect(personID, site.GetSite)
            End If
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Removes a stored person from a site by ID, with the same scope rules as
    ''' RemovePersonFromSite.
    ''' </summary>
    Public Shared Sub RemovePersonFromSiteDirect(personID As Guid, site As AuroraSite)
        AuroraUser.CheckThreadUser()
        If personID = Guid.Empty Then
            Throw New ArgumentException("Person ID cannot be nothing.", NameOf(personID))
        End If
        If site Is Nothing Then
            Throw New ArgumentException("You must provide a site", NameOf(site))
        End If
        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        If user IsNot Nothing Then
            If user.CurrentSites.Count > 0 Then
                If Not user.CurrentSites.Contains(site) Then
                    Throw New ArgumentException("You cannot remove a person from a site that you are not working with. The site must be in your CurrentSites.", NameOf(site))
                End If
            End If
        Else
            Dim kUser = CType(Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal)
            If Not kUser.Sites.Contains(site.GetSite) Then
                Throw New ArgumentException("You cannot remove a person from a site that you are not working with. The site must be in your CurrentSites.", NameOf(site))
            End If
        End If

        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            Valvivio.PersonPool.RemoveFromSiteDirect(personID, site.GetSite)
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Updates a common optional field for a stored person, passing Nothing as the site. The
    ''' principal type is checked inside the operation, so a principal that is not a
    ''' ValvivioPrincipal gets a SecurityException after the principal is restored.
    ''' </summary>
    Public Shared Sub UpdatePersonOptionalFieldDirect(personID As Guid, optionalField As AuroraOptionalField, value As String)
        AuroraUser.CheckThreadUser()
        If personID = Guid.Empty Then
            Throw New ArgumentException("Person ID cannot be nothing.", NameOf(personID))
        End If
        If optionalField Is Nothing Then
            Throw New ArgumentException("You must provide an optional field", NameOf(optionalField))
        End If

        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            If TypeOf Thread.CurrentPrincipal Is Valvivio.ValvivioPrincipal Then
                Valvivio.PersonPool.UpdatePersonOptionalFieldDirect(personID, optionalField.GetOptionalField, Nothing, value)
            Else
                Throw New SecurityException("You must be logged in before you can use this feature")
            End If
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)

        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' The checks run in order: the ID, the site, the field, whether the field is among the site's
    ''' own optional fields, and finally the current user's site scope.
    ''' </summary>
    Public Shared Sub UpdatePersonSiteOptionalFieldDirect(personID As Guid, optionalField As AuroraOptionalField, site As AuroraSite, value As String)
        AuroraUser.CheckThreadUser()
        If personID = Guid.Empty Then
            Throw New ArgumentException("You must provide a person ID", NameOf(personID))
        End If

        If site Is Nothing Then
            Throw New ArgumentException("You must provide a site.", NameOf(site))
        End If

        If optionalField Is Nothing Then
            Throw New ArgumentException("You must provide an optional field", NameOf(optionalField))
        End If

        ' Membership is tested with AuroraOptionalField.Equals over the site's OptionalFields
        ' list.
        If (From opt In site.OptionalFields Where opt.Equals(optionalField)).FirstOrDefault Is Nothing Then
            Throw New ArgumentException("The optional field must belong to the site.", NameOf(optionalField))
        End If

        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        If user IsNot Nothing Then
            If user.CurrentSites.Count > 0 Then
                If Not user.CurrentSites.Contains(site) Then
                    Throw New ArgumentException("You cannot update a person's optional field information for a site that you are not working with. The site must be in your CurrentSites.", NameOf(site))
                End If
            End If
        Else
            Dim kPrincipal = CType(Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal)
            If Not kPrincipal.Sites.Contains(site.GetSite) Then
                Throw New ArgumentException("You cannot update a person's optional field information for a site that you are not working with. The site must be in your CurrentSites.", NameOf(site))
            End If
        End If

        user?.StartBaseClassOperation()
        Dim ex As Exception = Nothing
        Try
            If TypeOf Thread.CurrentPrincipal Is Valvivio.ValvivioPrincipal Then
                Valvivio.PersonPool.UpdatePersonOptionalFieldDirect(personID, optionalField.GetOptionalField, site.GetSite, value)
            Else
                Throw New SecurityException("You must be logged in before you can use this feature")
            End If
        Catch keyEx As Exception
            ex = keyEx
        End Try
        user?.EndBaseClassOperation(principal)
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Reads selected properties of a stored person by name. ExtendedEntry in the request is
    ''' swapped for Accessibility in the caller's list, and the Accessibility value in the result is
    ''' renamed back as a Boolean.
    ''' </summary>
    Public Shared Function GetPersonInformationDirect(personID As Guid, properties As List(Of String)) As Dictionary(Of String, Object)
        AuroraUser.CheckThreadUser()
        If personID = Guid.Empty Then
            Throw New ArgumentException("Please provide a personID", NameOf(personID))
        End If

        If properties Is Nothing OrElse properties.Count = 0 Then
            Throw New ArgumentException("Please provide properties to update.", NameOf(properties))
        End If

        ' For example, ["GivenName", "extendedEntry"] becomes ["GivenName", "Accessibility"]. A
        ' result {"GivenName": ..., "Accessibility": True} is then returned as {"GivenName": ...,
        ' "ExtendedEntry": True}.
        For Each prop In properties.ToList
            If String.Compare(prop, NameOf(AuroraPerson.ExtendedEntry), True) = 0 Then
                properties.Remove(prop)
                properties.Add(NameOf(Valvivio.Person.Accessibility))
            End If
        Next

        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        user?.StartBaseClassOperation()
        Try
            Dim props As Dictionary(Of String, Object) = Valvivio.PersonPool.GetPersonInformationDirect(personID, properties)

            If props IsNot Nothing Then
                For Each prop In properties
                    If String.Compare(prop, NameOf(Valvivio.Person.Accessibility), True) = 0 Then
                        Dim value As Boolean = CBool(props(prop))
                        props.Remove(prop)
                        props.Add(NameOf(AuroraPerson.ExtendedEntry), value)
                    End If
                Next
            End If

            ' The Finally restores the principal both when the dictionary is returned and when the
            ' exception is rethrown.
            Return props
        Catch ex As Exception
            Throw ex
        Finally
            user?.EndBaseClassOperation(principal)
        End Try
    End Function

    ''' <summary>
    ''' Reads optional-field values for a stored person. A site of Nothing passes Nothing to the
    ''' pool.
    ''' </summary>
    Public Shared Function GetPersonOptionalFieldInformationDirect(personID As Guid, optionalFields As List(Of AuroraOptionalField), site As AuroraSite) As Dictionary(Of AuroraOptionalField, Object)
        AuroraUser.CheckThreadUser()
        If personID = Guid.Empty Then
            Throw New ArgumentException("Please provide a personID", NameOf(personID))
        End If

        If optionalFields Is Nothing OrElse optionalFields.Count = 0 Then
            Throw New ArgumentException("Please provide optionalFields to fetch.", NameOf(optionalFields))
        End If

        Dim principal = Thread.CurrentPrincipal
        Dim user = AuroraUser.GetCurrentAuroraUser()
        user?.StartBaseClassOperation()
        Try
            Dim kOptFields As New List(Of Valvivio.OptionalField)(From opt In optionalFields Select opt.GetOptionalField)
            Dim props As Dictionary(Of Guid, Object) = Valvivio.PersonPool.GetPersonOptionalFieldDirect(personID, kOptFields, site?.GetSite)
            Dim returnVal As Dictionary(Of AuroraOptionalField, Object) = Nothing
            If props IsNot Nothing Then
                returnVal = New Dictionary(Of AuroraOptionalField, Object)
                ' Results come back keyed by field ID and are re-keyed by the caller's own
                ' AuroraOptionalField objects. IDs that match no requested field are dropped, and
                ' a Nothing result gives Nothing.
                For Each propKey In props.Keys
                    Dim optField = optionalFields.FirstOrDefault(Function(x) x.ID = propKey)
                    If optField IsNot Nothing Then
                        returnVal.Add(optField, props(propKey))
                    End If
                Next
            End If
            Return returnVal
        Catch ex As Exception
            Throw ex
        Finally
            user?.EndBaseClassOperation(principal)
        End Try

    End Function

    ''' <summary>
    ''' Raised mostly with this wrapper's property names, and with WasModified and LastUpdate after
    ''' tracked changes. The Save error path and ClearErrors raise the names held in the error
    ''' dictionary.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Calls Dispose(True) directly. disposedValue is then set, so later calls to members that
    ''' check it throw.
    ''' </summary>
    Private Sub PersonResourceDisposed()
        Dispose(True)
    End Sub

    ''' <summary>
    ''' Copies each reported inner change into the matching local field unless that property has a
    ''' pending error. hasChanged marks a real change. The shared block at the end then removes the
    ''' error, copies WasModified and LastUpdate, and announces those two names and the changed one.
    ''' </summary>
    Private Sub PersonPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim hasChanged As Boolean = False
        Select Case e.PropertyName
            Case NameOf(Valvivio.Person.Accessibility)
                If Not _propertyErrors.ContainsKey(NameOf(Valvivio.Person.Accessibility)) Then
                    If _extendedEntry <> _person.Accessibility Then
                        hasChanged = True
                        _extendedEntry = _person.Accessibility
                        ' This case raises ExtendedEntry itself, because the final block looks up
                        ' the inner name and this wrapper has no public property called
                        ' Accessibility.
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ExtendedEntry)))
                    End If
                End If
            ' SID and ADlink are private, and TypeDescriptor lists only public properties. These
            ' cases therefore update the fields without any notification.
            Case NameOf(Valvivio.Person.ADlink)
                If Not _propertyErrors.ContainsKey(NameOf(Valvivio.Person.ADlink)) Then
                    If _ADlink <> _person.ADlink Then
                        hasChanged = True
                        _ADlink = _person.ADlink
                    End If
                End If
            Case NameOf(Valvivio.Person.SID)
                If Not _propertyErrors.ContainsKey(NameOf(Valvivio.Person.SID)) Then
                    If _SID <> _person.SID Then
                        hasChanged = True
                        _SID = _person.SID
                    End If
                End If
            Case NameOf(Valvivio.Person.Comment)
                If Not _propertyErrors.ContainsKey(NameOf(Valvivio.Person.Comment)) Then
                    If _comment <> _person.Comment Then
                        hasChanged = True
                        _comment = _person.Comment
                    End If
                End If
            Case NameOf(Valvivio.Person.CustomUniqueIdentifier)
                If Not _propertyErrors.ContainsKey(NameOf(Valvivio.Person.CustomUniqueIdentifier)) Then
                    If _customUniqueIdentifier <> _person.CustomUniqueIdentifier Then
                        hasChanged = True
                        _customUniqueIdentifier = _person.CustomUniqueIdentifier
                    End If
                End If
            Case NameOf(Valvivio.Person.DefaultPhoto)
                If _photos IsNot Nothing Then
                    ' The default counts as changed when exactly one side is Nothing, or when both
                    ' exist with different IDs.
                    If (_defaultPhoto IsNot Nothing And _person.DefaultPhoto Is Nothing) OrElse (_defaultPhoto Is Nothing And _person.DefaultPhoto IsNot Nothing) OrElse (_defaultPhoto IsNot Nothing AndAlso _person.DefaultPhoto IsNot Nothing AndAlso Not Object.Equals(_defaultPhoto.ID, _person.DefaultPhoto.ID)) Then


                        If _person.DefaultPhoto Is Nothing Then
                            _defaultPhoto = Nothing
                        Else
                            ' A new default that is not yet in _photos gets a wrapper, which is
                            ' added to the collection so that the default is one of the loaded
                            ' photos.
                            _defaultPhoto = _photos.FirstOrDefault(Function(x) x.Equals(_person.DefaultPhoto))

                            If _defaultPhoto Is Nothing And _person.DefaultPhoto IsNot Nothing Then
                                _defaultPhoto = New AuroraImage(_person.DefaultPhoto)
                                _photos.Add(_defaultPhoto)
                            End If
                        End If
                        hasChanged = True
                    End If
                End If
            Case NameOf(Valvivio.Person.Email)
                If Not _propertyErrors.ContainsKey(NameOf(Valvivio.Person.Email)) Then
                    If _email <> _person.Email Then
                        hasChanged = True
                        _email = _person.Email
                    End If
                End If
            Case NameOf(Valvivio.Person.GivenName)
                If Not _propertyErrors.ContainsKey(NameOf(Valvivio.Person.GivenName)) Then
                    If _givenName <> _person.GivenName Then
                        hasChanged = True
                        _givenName = _person.GivenName
                    End If
                End If
            Case NameOf(Valvivio.Person.Surname)
                If Not _propertyErrors.ContainsKey(NameOf(Valvivio.Person.Surname)) Then
                    If _surname <> _person.Surname Then
                        hasChanged = True
                        _surname = _person.Surname
                    End If
                End If
            Case NameOf(Valvivio.Person.MiddleName)
                If Not _propertyErrors.ContainsKey(NameOf(Valvivio.Person.MiddleName)) Then
                    If _middleName <> _person.MiddleName Then
                        hasChanged = True
                        _middleName = _person.MiddleName
                    End If
                End If
            ' No error check is needed here, because Name has no setter.
            Case NameOf(Valvivio.Person.Name)
                If _name <> _person.ToString Then
                    hasChanged = True
                    _name = _person.ToString
                End If
            Case NameOf(Valvivio.Person.IsActive)
                If Not _propertyErrors.ContainsKey(NameOf(Valvivio.Person.IsActive)) Then
                    If _isActive <> _person.IsActive Then
                        hasChanged = True
                        _isActive = _person.IsActive
                    End If
                End If
            Case NameOf(Valvivio.Person.IsDeleted)
                If Not _propertyErrors.ContainsKey(NameOf(Valvivio.Person.IsDeleted)) Then
                    If _isDeleted <> _person.IsDeleted Then
                        hasChanged = True
                        _isDeleted = _person.IsDeleted
                    End If
                End If
            ' IsNew and SecurityLevel have no public property, so these cases update the fields
            ' silently.
            Case NameOf(Valvivio.Person.IsNew)
                If Not _propertyErrors.ContainsKey(NameOf(Valvivio.Person.IsNew)) Then
                    If _isNew <> _person.IsNew Then
                        hasChanged = True
                        _isNew = _person.IsNew
                    End If
                End If
            Case NameOf(Valvivio.Person.LastRefreshed)
                ' Nullable.Equals treats two Nothings as equal and treats Nothing against a date
                ' as different.
                If Not Nullable.Equals(_lastRefreshed, _person.LastRefreshed) Then
                    hasChanged = True
                    _lastRefreshed = _person.LastRefreshed
                End If
            Case NameOf(Valvivio.Person.LastUpdate)
                If Not _lastUpdate.Equals(_person.LastUpdate) Then
                    hasChanged = True
                    _lastUpdate = _person.LastUpdate
                End If
            Case NameOf(Valvivio.Person.SecurityLevel)
                If Not _propertyErrors.ContainsKey(NameOf(Valvivio.Person.SecurityLevel)) Then
                    If _securityLevel <> _person.SecurityLevel Then
                        hasChanged = True
                        _securityLevel = _person.SecurityLevel
                    End If
                End If
            Case NameOf(Valvivio.Person.Type)
                ' The type wrapper is replaced only if one was already built. Otherwise the getter
                ' builds a current one on its first read.
                If _personType IsNot Nothing AndAlso Not _propertyErrors.ContainsKey(NameOf(Valvivio.Person.Type)) AndAlso Not _personType.Equals(_person.Type) Then
                    hasChanged = True
                    _personType = New AuroraPersonType(_person.Type)
                End If
            Case NameOf(Valvivio.Person.WasModified)
                ' WasModified is copied and announced on each notification of it, even while
                ' errors are pending.
                _wasModified = _person.WasModified
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
            Case NameOf(Valvivio.Person.EnrolledSites)
                hasChanged = True
                ' Reading EnrolledSites here builds the collection if it was still Nothing, and
                ' the reset then rebuilds it. Without an AuroraUser the getter returns Nothing and
                ' no reset happens.
                If EnrolledSites IsNot Nothing Then
                    ResetEnrolledSites()
                End If

        End Select
        ' Only inner names that are also public properties of this wrapper pass. For example, an
        ' inner Email change passes and raises WasModified, LastUpdate and Email, while an IsNew
        ' change fails the lookup.
        Dim localProp = TypeDescriptor.GetProperties(Me)(e.PropertyName)
        If hasChanged AndAlso localProp IsNot Nothing Then
            ' Most cases reach this point only when no error is pending. For the cases that skip
            ' that check, any error under the name is dropped.
            If _propertyErrors.ContainsKey(e.PropertyName) Then
                _propertyErrors.Remove(e.PropertyName)
            End If
            _wasModified = _person.WasModified
            _lastUpdate = _person.LastUpdate
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LastUpdate)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
        End If
    End Sub

    ''' <summary>
    ''' Keeps _credentials in step with Add and Remove events on the inner list, matching by
    ''' credential ID. Other actions, such as Reset, are ignored. Removed wrappers leave the
    ''' collection without being disposed here.
    ''' </summary>
    Private Sub CredentialListChangedHandler(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each cred In e.NewItems
                    Dim newCredentialID As Guid = cred.id
                    ' The ID check prevents a duplicate when AddCredential or a Credentials
                    ' rebuild has already produced the wrapper.
                    Dim existingCred = (From c In _credentials Where c.Equals(newCredentialID)).FirstOrDefault
                    If existingCred Is Nothing Then
                        _credentials.Add(New AuroraCredential(CType(cred, Valvivio.Credential), Me))
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each cred In e.OldItems
                    Dim oldCredentialID As Guid = cred.id
                    Dim existingCred = (From c In _credentials Where c.Equals(oldCredentialID)).FirstOrDefault
                    If existingCred IsNot Nothing Then
                        _credentials.Remove(existingCred)
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Disposes the current wrappers and refills the same collection instance, so bindings on it
    ''' see a clear followed by adds. Sites are looked up in CurrentSites when that list is
    ''' non-empty, and otherwise in all of the user's Sites. With CurrentSites {A} and enrolments at
    ''' A and B, only A is listed.
    ''' </summary>
    Private Sub ResetEnrolledSites()
        ' A current AuroraUser is required here. This method is reached only after the
        ' EnrolledSites getter returns a collection, which it builds only when an AuroraUser
        ' exists.
        Dim user = AuroraUser.GetCurrentAuroraUser()
        For Each settingsBySite In _enrolledSites
            settingsBySite.Dispose()
        Next
        _enrolledSites.Clear()

        For ii = 0 To _person.EnrolledSites.Count - 1
            Dim kSettings = _person.EnrolledSites(ii)
            Dim kSite As Valvivio.Site = kSettings.Site
            If kSite IsNot Nothing Then
                Dim auroraSite As AuroraSite
                If user.CurrentSites.Count > 0 Then
                    auroraSite = (From s In user.CurrentSites Where s.Equals(kSite)).FirstOrDefault
                Else
                    auroraSite = (From s In user.Sites Where s.Equals(kSite)).FirstOrDefault
                End If
                If auroraSite IsNot Nothing Then
                    _enrolledSites.Add(New AuroraPersonSettingsBySite(Me, auroraSite, kSettings))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Mirrors additions and removals by ID, as the credential handler does. Wrappers for removed
    ''' fields are disposed after they leave the collection.
    ''' </summary>
    Private Sub PersonOptionalFieldsChangedHandler(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each optField As Valvivio.PersonOptionalField In e.NewItems
                    Dim identifier As Guid = optField.ID
                    Dim existingOptField As AuroraPersonOptionalField = _commonOptionalFields.FirstOrDefault(Function(x) x.Equals(identifier))
                    If existingOptField Is Nothing Then
                        _commonOptionalFields.Add(New AuroraPersonOptionalField(Me, optField))
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each optField As Valvivio.PersonOptionalField In e.OldItems
                    Dim identifier As Guid = optField.ID
                    Dim existingOptField As AuroraPersonOptionalField = _commonOptionalFields.FirstOrDefault(Function(x) x.Equals(identifier))
                    If existingOptField IsNot Nothing Then
                        _commonOptionalFields.Remove(existingOptField)
                        existingOptField.Dispose()
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Mirrors visit additions and removals by ID. Other actions are ignored.
    ''' </summary>
    Private Sub VisitListChangedHandler(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each visit In e.NewItems
                    Dim identifier As Guid = visit.id
                    Dim existingVisit = (From v In _visits Where v.Equals(identifier)).FirstOrDefault
                    If existingVisit Is Nothing Then
                        _visits.Add(New AuroraVisit(CType(visit, Valvivio.Visit)))
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each visit In e.OldItems
                    Dim identifier As Guid = visit.id
                    Dim existingVisit As AuroraVisit = (From v In _visits Where v.Equals(identifier)).FirstOrDefault
                    If existingVisit IsNot Nothing Then
                        _visits.Remove(existingVisit)
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Mirrors photo additions and removals by ID and disposes removed wrappers. After each item,
    ''' WasModified is raised if the inner person reports a change that the local flag has not yet
    ''' recorded.
    ''' </summary>
    Private Sub PhotosListChangedHandler(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each photo As Valvivio.ValvivioImage In e.NewItems
                    Dim identifier As Guid = photo.ID
                    Dim existingImage As AuroraImage = _photos.FirstOrDefault(Function(img) img.Equals(identifier))
                    If existingImage Is Nothing Then
                        _photos.Add(New AuroraImage(photo))

                    End If
                    If _person.WasModified And Not _wasModified Then
                        _wasModified = True
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each photo As Valvivio.ValvivioImage In e.OldItems
                    Dim identifier As Guid = photo.ID
                    Dim existingImage As AuroraImage = _photos.FirstOrDefault(Function(img) img.Equals(identifier))
                    If existingImage IsNot Nothing Then
                        _photos.Remove(existingImage)
                        existingImage.Dispose()
                    End If
                    If _person.WasModified And Not _wasModified Then
                        _wasModified = True
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
                    End If

                Next
        End Select
    End Sub

    ''' <summary>
    ''' Two wrappers around the same person are equal by ID alone. A Nothing argument falls through
    ''' to the base comparison, which returns False.
    ''' </summary>
    Public Overloads Function Equals(other As AuroraPerson) As Boolean Implements IEquatable(Of AuroraPerson).Equals
        If other Is Nothing Then
            Return MyBase.Equals(other)
        End If

        Return Me.ID = other.ID
    End Function

    ''' <summary>
    ''' Lets lookups compare a wrapper directly with a person ID.
    ''' </summary>
    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Me.ID.Equals(other)
    End Function

    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then
            Return MyBase.Equals(other)
        End If

        ' Any object that is not an AuroraPerson is unequal, including a Guid passed as Object.
        If Not TypeOf other Is AuroraPerson Then
            Return False
        End If

        Return Object.Equals(Me.ID, other.ID)
    End Function

    ''' <summary>
    ''' Hashes the ID, so hashing agrees with Equals.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode()
    End Function

    ''' <summary>
    ''' Builds one line per own error as "name: message", then appends the non-blank errors of each
    ''' loaded child collection. With {"GivenName": "required"} and no child errors, the result is
    ''' "GivenName: required" followed by a newline. Credential and enrolled-site errors are read
    ''' inside a base-class operation and are left out when no AuroraUser is current.
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Dim principal = Thread.CurrentPrincipal
            Dim user = AuroraUser.GetCurrentAuroraUser()
            Dim stringBuilder As New StringBuilder
            For Each key In _propertyErrors.Keys
                stringBuilder.AppendLine(String.Format("{0}: {1}", key, _propertyErrors(key)))
            Next
            If _credentials IsNot Nothing AndAlso user IsNot Nothing Then
                user.StartBaseClassOperation()
                ' Reading through Credentials may rebuild the collection if its count differs from
                ' the inner list.
                For Each cred In Credentials
                    Dim credError = cred.Error
                    If Not String.IsNullOrWhiteSpace(credError) Then
                        stringBuilder.AppendLine(credError)
                    End If
                Next
                user.EndBaseClassOperation(principal)
            End If
            If _commonOptionalFields IsNot Nothing Then
                For Each optField In CommonOptionalFields
                    Dim optFieldError = optField.Error
                    If Not String.IsNullOrWhiteSpace(optFieldError) Then
                        stringBuilder.AppendLine(optFieldError)
                    End If
                Next
            End If
            If _enrolledSites IsNot Nothing AndAlso user IsNot Nothing Then
                user.StartBaseClassOperation()
                For Each settings In _enrolledSites
                    Dim settingsError = settings.Error
                    If Not String.IsNullOrWhiteSpace(settingsError) Then
                        stringBuilder.AppendLine(settingsError)
                    End If
                Next
                user.EndBaseClassOperation(principal)
            End If
            If _visits IsNot Nothing Then
                For Each visit In _visits
                    Dim visitError = visit.Error
                    If Not String.IsNullOrWhiteSpace(visitError) Then
                        stringBuilder.AppendLine(visitError)
                    End If
                Next
            End If

            Return stringBuilder.ToString
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string for a property with no error, which IDataErrorInfo consumers treat
    ''' as valid.
    ''' </summary>
    Default Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors(propertyName)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property HasErrors As Boolean
        Get
            ' This getter does not check disposedValue. After Dispose, CheckForErrors only reports
            ' whether the error dictionary is non-empty.
            AuroraUser.CheckThreadUser()
            Dim principal = Thread.CurrentPrincipal
            Dim user = AuroraUser.GetCurrentAuroraUser()
            user?.StartBaseClassOperation()
            Dim ex As Exception = Nothing
            ' This is not a pure read. Validation may add errors and raise PropertyChanged, and an
            ' exception from validation leaves CheckForErrors itself; the Finally restores the
            ' principal before it propagates.
            Dim hasErr As Boolean
            Try
                hasErr = CheckForErrors(ex)
            Finally
                user?.EndBaseClassOperation(principal)
            End Try
            If ex IsNot Nothing Then
                Throw ex
            End If
            Return hasErr
        End Get
    End Property

    ''' <summary>
    ''' Returns True when the error dictionary is non-empty or validation finds anything. The inner
    ''' person is validated first. Children are checked only when the person has no errors, in the
    ''' order credentials, common optional fields, enrolled sites, visits, and checking stops at the
    ''' first child with errors. Each error in the list is then routed to its wrapper.
    ''' </summary>
    Friend Function CheckForErrors(caughtEx As Exception) As Boolean
        Dim hasErrors = _propertyErrors.Count > 0
        If _person IsNot Nothing Then
            'check for errors
            Try
                Dim errList As New List(Of Valvivio.ValvivioValidationError)
                ' For example, a person without errors who has two credentials, the first invalid,
                ' returns True after one credential check. Optional fields, sites and visits are
                ' not checked on that call.
                _person.Validate(errList)
                If errList.Count > 0 Then
                    'person has errors
                    hasErrors = True
                Else
                    'credentials
                    If _credentials IsNot Nothing Then
                        ' Only loaded collections are checked, but reading through the property
                        ' can rebuild Credentials when the counts differ.
                        For Each cred In Credentials
                            If cred.CheckForErrors(caughtEx) Then
                                hasErrors = True
                                Exit For
                            End If
                        Next
                    End If

                    If Not hasErrors Then
                        If _commonOptionalFields IsNot Nothing Then
                            For Each optionalField In CommonOptionalFields
                                If optionalField.CheckForErrors(caughtEx) Then
                                    hasErrors = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    If Not hasErrors Then
                        If _enrolledSites IsNot Nothing Then
                            For Each settingsBySite In EnrolledSites
                                If settingsBySite.CheckForErrors(caughtEx) Then
                                    hasErrors = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    If Not hasErrors Then
                        If _visits IsNot Nothing Then
                            For Each visit In Visits
                                If visit.CheckForErrors(caughtEx) Then
                                    hasErrors = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If

                'validate all properties
                For Each err As Valvivio.ValvivioValidationError In errList
                    Dim tp = err.Instance.GetType
                    If tp Is GetType(Valvivio.Person) Then
                        For Each prop In err.PropertyNames
                            Dim propertyName As String = prop
                            If prop = NameOf(Valvivio.Person.Accessibility) Then
                                propertyName = NameOf(ExtendedEntry)
                            End If
                            ' Only names that are public properties of this wrapper are stored,
                            ' and an existing message is kept. A notification goes out only for a
                            ' newly added key.
                            If TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing Then
                                If Not _propertyErrors.ContainsKey(propertyName) Then
                                    _propertyErrors.Add(propertyName, err.ErrorMessage)
                                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
                                End If
                            End If
                        Next
                    ElseIf tp Is GetType(Valvivio.Credential) Then
                        Dim kCred = CType(err.Instance, Valvivio.Credential)
                        Dim auroraCred As AuroraCredential = (From c In Credentials Where c.Equals(kCred)).FirstOrDefault
                        If auroraCred IsNot Nothing Then
                            For Each propName In err.PropertyNames
                                auroraCred.ErrorDetected(propName, err.ErrorMessage)
                            Next
                        End If
                    ElseIf tp Is GetType(Valvivio.CredentialSettingsBySite) Then
                        ' Credential-settings lookups run inside their own base-class operation,
                        ' while the other branches run under the caller's principal.
                        AuroraUser.CheckThreadUser()
                        Dim principal = Thread.CurrentPrincipal
                        Dim user = AuroraUser.GetCurrentAuroraUser
                        user?.StartBaseClassOperation()
                        Dim kCredSbs = CType(err.Instance, Valvivio.CredentialSettingsBySite)
                        Dim auroraCred As AuroraCredential = (From c In Credentials Where c.Equals(kCredSbs.Credential)).FirstOrDefault
                        If auroraCred IsNot Nothing Then
                            Dim credSbs As AuroraCredentialSettingsBySite = (From s In auroraCred.SettingsBySite Where s.Equals(kCredSbs)).FirstOrDefault
                            If credSbs IsNot Nothing Then
                                For Each propName In err.PropertyNames
                                    credSbs.ErrorDetected(propName, err.ErrorMessage)
                                Next
                            End If
                        End If
                        user?.EndBaseClassOperation(principal)
                    ElseIf tp Is GetType(Valvivio.PersonOptionalField) Then
                        Dim kOptField = CType(err.Instance, Valvivio.PersonOptionalField)

                        Dim optField As AuroraPersonOptionalField = Nothing

                        If kOptField.Site Is Nothing Then
                            optField = CommonOptionalFields.FirstOrDefault(Function(x) x.Equals(kOptField))
                        Else
                            Dim settingsBySite As AuroraPersonSettingsBySite = EnrolledSites.FirstOrDefault(Function(x) x.Equals(kOptField.Site))
                            If settingsBySite IsNot Nothing Then
                                optField = settingsBySite.SiteOptionalFields.FirstOrDefault(Function(x) x.Equals(kOptField))
                            End If
                        End If

                        If optField IsNot Nothing Then
                            For Each propName In err.PropertyNames
                                optField.ErrorDetected(propName, err.ErrorMessage)
                            Next
                        End If
                    ElseIf tp Is GetType(Valvivio.PersonSettingsBySite) Then
                        ' nothing to do -> catch-all
                    ElseIf tp Is GetType(Valvivio.Visit) Then
                        Dim kVisit = CType(err.Instance, Valvivio.Visit)
                        Dim auroraVisit = Visits.FirstOrDefault(Function(x) x.Equals(kVisit))
                        If auroraVisit IsNot Nothing Then
                            For Each propName In err.PropertyNames
                                auroraVisit.ErrorDetected(propName, err.ErrorMessage)
                            Next
                        End If
                    Else
                        ' nothing to do -> catch-all
                    End If
                Next
            Catch ex As Exception
                ' caughtEx starts as the caller's argument, so a non-Nothing value passed in is
                ' also thrown here, even when validation itself succeeded.
                caughtEx = ex
            End Try

            If caughtEx IsNot Nothing Then
                Throw caughtEx
            End If
        End If

        Return hasErrors
    End Function

    ''' <summary>
    ''' Records an error reported for this person by name, mapping Accessibility to ExtendedEntry
    ''' regardless of case. Blank messages, names that already hold an error and names that are not
    ''' public properties are ignored, so the first message for a property wins.
    ''' </summary>
    Friend Sub ErrorDetected(propertyName As String, errorMessage As String)
        If String.Compare(propertyName, NameOf(Valvivio.Person.Accessibility), True) = 0 Then
            propertyName = NameOf(Me.ExtendedEntry)
        End If

        If Not _propertyErrors.ContainsKey(propertyName) And Not String.IsNullOrWhiteSpace(errorMessage) Then
            If TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing Then
                If Not _propertyErrors.ContainsKey(propertyName) Then
                    _propertyErrors.Add(propertyName, errorMessage)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
                End If
            End If

        End If
    End Sub

    Friend Sub ClearErrors()
        ' The keys are copied before the dictionary is cleared. When each notification goes out,
        ' Item already returns empty for that property.
        Dim propList As New List(Of String)(_propertyErrors.Keys)
        _propertyErrors.Clear()
        For Each propName In propList
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        Next

        ' Child errors are cleared only in collections that are already loaded.
        If _credentials IsNot Nothing Then
            For Each cred In Credentials
                cred.ClearErrors()
            Next
        End If

        If _commonOptionalFields IsNot Nothing Then
            For Each optionalField In _commonOptionalFields
                optionalField.ClearErrors()
            Next
        End If

        If _enrolledSites IsNot Nothing Then
            For Each settingsBySite In _enrolledSites
                settingsBySite.ClearErrors()
            Next
        End If

        If _visits IsNot Nothing Then
            For Each visit In _visits
                visit.ClearErrors()
            Next
        End If
    End Sub
#Region "IDisposable Support"
    ''' <summary>
    ''' Set at the end of Dispose(Boolean) whether or not cleanup ran. Most public members check it.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Unhooks and disposes the loaded child wrappers, then detaches from the inner person and
    ''' hands it to the pool. Cleanup runs only on the first call and only when disposing is True.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

                If _credentials IsNot Nothing Then
                    ' The handler is removed before the wrappers are disposed, so events on the
                    ' inner list no longer reach this wrapper during teardown.
                    RemoveHandler CType(_person.Credentials, MTObservableCollection(Of Valvivio.Credential)).CollectionChanged, AddressOf CredentialListChangedHandler
                    For Each cred In _credentials
                        cred.Dispose()
                    Next
                    _credentials.Clear()
                    _credentials = Nothing
                End If

                If _enrolledSites IsNot Nothing Then
                    Dim principal = Thread.CurrentPrincipal
                    Dim user = AuroraUser.GetCurrentAuroraUser()
                    For Each settingsBySite In _enrolledSites
                        ' Each site-settings wrapper is disposed inside a base-class operation.
                        ' When no AuroraUser is current, they are only cleared from the
                        ' collection.
                        If user IsNot Nothing Then
                            user.StartBaseClassOperation()
                            settingsBySite.Dispose()
                            user.EndBaseClassOperation(principal)
                        End If
                    Next
                    _enrolledSites.Clear()
                    _enrolledSites = Nothing
                End If

                If _commonOptionalFields IsNot Nothing Then
                    RemoveHandler CType(_person.CommonFields, MTObservableCollection(Of Valvivio.PersonOptionalField)).CollectionChanged, AddressOf PersonOptionalFieldsChangedHandler
                    ' Reading CommonOptionalFields is allowed here because disposedValue is set
                    ' only at the end of this method.
                    For Each optField In CommonOptionalFields
                        optField.Dispose()
                    Next
                    _commonOptionalFields.Clear()
                    _commonOptionalFields = Nothing
                End If

                If _visits IsNot Nothing Then
                    RemoveHandler CType(_person.Visits, MTObservableCollection(Of Valvivio.Visit)).CollectionChanged, AddressOf VisitListChangedHandler
                    For Each visit In _visits
                        visit.Dispose()
                    Next
                    _visits.Clear()
                    _visits = Nothing
                End If

                If _photos IsNot Nothing Then
                    RemoveHandler CType(_person.Photos, MTObservableCollection(Of Valvivio.ValvivioImage)).CollectionChanged, AddressOf PhotosListChangedHandler
                    For Each photo In _photos
                        photo.Dispose()
                    Next
                    _photos.Clear()
                    _photos = Nothing
                End If

                If _defaultPhoto IsNot Nothing Then
                    _defaultPhoto.Dispose()
                    _defaultPhoto = Nothing
                End If

                If _personType IsNot Nothing Then
                    _personType = Nothing
                End If

                If _person IsNot Nothing Then
                    ' Both handlers are removed before the pool disposes the inner person, so its
                    ' Disposed event cannot call back into this method while it is running.
                    RemoveHandler _person.PropertyChanged, AddressOf PersonPropertyChanged
                    RemoveHandler _person.Disposed, AddressOf PersonResourceDisposed

                    Dim principal = Thread.CurrentPrincipal
                    Dim user = AuroraUser.GetCurrentAuroraUser()
                    If user IsNot Nothing Then
                        user.StartBaseClassOperation()
                        ' The inner person is handed back to the pool only when an AuroraUser is
                        ' current. In either case, the reference is dropped below.
                        Valvivio.PersonPool.DisposeAndRemoveFromPool(_person)
                        user.EndBaseClassOperation(principal)
                    End If

                    _person = Nothing
                End If

            End If


        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' The public entry point. SuppressFinalize tells the runtime that no finalization is needed
    ''' after explicit disposal.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
