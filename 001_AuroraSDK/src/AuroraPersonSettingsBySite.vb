Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Text

''' <summary>
''' Wraps a person's enrolment in one site and the person's values of the site's optional fields.
''' It compares equal to another wrapper of the same person and site, to the inner enrolment, and
''' to the site (wrapper or inner).
''' </summary>
Public Class AuroraPersonSettingsBySite
    Implements INotifyPropertyChanged, IDataErrorInfo, IEquatable(Of AuroraPersonSettingsBySite), IDisposable

    Private _person As AuroraPerson
    Private _site As AuroraSite
    Private _settings As Valvivio.PersonSettingsBySite
    ''' <summary>
    ''' Built on first read of SiteOptionalFields and Nothing until then. Synchronize, Error,
    ''' CheckForErrors, ClearErrors and Dispose all skip it while it is Nothing.
    ''' </summary>
    Private _siteOptionalFields As ObservableCollection(Of AuroraPersonOptionalField)
    ''' <summary>
    ''' Keyed by property names of this wrapper. ErrorDetected keeps the first message per name, and
    ''' ClearErrors empties it.
    ''' </summary>
    Private _propertyErrors As New Dictionary(Of String, String)

    Friend Sub New(person As AuroraPerson, auroraSite As AuroraSite, kSettings As Valvivio.PersonSettingsBySite)
        AuroraUser.CheckThreadUser()
        _person = person
        _site = auroraSite
        _settings = kSettings
        ' Dispose removes this handler. The handler on the inner optional-field list is added only
        ' when SiteOptionalFields is first built.
        AddHandler _settings.PropertyChanged, AddressOf SettingsPropertyChanged
    End Sub

    Public ReadOnly Property Person As AuroraPerson
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPersonSettingsBySite))
            Return _person
        End Get
    End Property

    Public ReadOnly Property Site As AuroraSite
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPersonSettingsBySite))
            Return _site
        End Get
    End Property

    ''' <summary>The person's values of the site's optional fields; saved by the person's Save.</summary>
    Public ReadOnly Property SiteOptionalFields As ObservableCollection(Of AuroraPersonOptionalField)
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPersonSettingsBySite))
            ' The wrappers are made once. Later additions and removals in the inner list reach
            ' them through OptionalFieldsChangedHandler.
            If _siteOptionalFields Is Nothing Then
                AuroraUser.CheckThreadUser()
                ' The principal current before the base-class operation is kept and handed to
                ' EndBaseClassOperation.
                Dim principal = Threading.Thread.CurrentPrincipal
                Dim user = AuroraUser.GetCurrentAuroraUser()
                user?.StartBaseClassOperation()
                Dim ex As Exception = Nothing
                ' A failure is held until EndBaseClassOperation has run, then rethrown. This way
                ' the operation is ended on both paths.
                Try
                    _siteOptionalFields = New ObservableCollection(Of AuroraPersonOptionalField)(From f In _settings.OptionalFields Select New AuroraPersonOptionalField(_person, _site, f))
                    ' Subscribing only after the wrappers exist means the handler always has a
                    ' list to edit.
                    AddHandler _settings.OptionalFields.CollectionChanged, AddressOf OptionalFieldsChangedHandler
                Catch keyEx As Exception
                    ex = keyEx
                End Try
                user?.EndBaseClassOperation(principal)
                If ex IsNot Nothing Then Throw ex
            End If
            Return _siteOptionalFields
        End Get
    End Property

    Friend Function GetPersonSettingsBySite() As Valvivio.PersonSettingsBySite
        Return _settings
    End Function

    ''' <summary>Reads the values again from the inner objects (after the person's Undo).</summary>
    Friend Sub Synchronize()
        ' With nothing loaded, there are no wrappers to refresh. The next read of
        ' SiteOptionalFields builds them from current values.
        If _siteOptionalFields Is Nothing Then Return
        For Each optField In _siteOptionalFields
            optField.Synchronize()
        Next
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub SettingsPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only names that are properties of this wrapper are forwarded, so inner-only names raise
        ' nothing here.
        If TypeDescriptor.GetProperties(Me)(e.PropertyName) IsNot Nothing Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
        End If
    End Sub

    ''' <summary>
    ''' Removals are handled before additions, so a replace first drops and disposes the old wrapper
    ''' and then wraps the new field. A Reset carries neither OldItems nor NewItems, so it changes
    ''' nothing here.
    ''' </summary>
    Private Sub OptionalFieldsChangedHandler(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        If e.OldItems IsNot Nothing Then
            For Each optField As Valvivio.PersonOptionalField In e.OldItems
                Dim identifier As Guid = optField.ID
                ' Looks up the wrapper by the inner field's ID.
                Dim existing = _siteOptionalFields.FirstOrDefault(Function(x) x.Equals(identifier))
                If existing IsNot Nothing Then
                    _siteOptionalFields.Remove(existing)
                    ' The removed wrapper is disposed so that it stops listening to its inner
                    ' field.
                    existing.Dispose()
                End If
            Next
        End If
        If e.NewItems IsNot Nothing Then
            For Each optField As Valvivio.PersonOptionalField In e.NewItems
                Dim identifier As Guid = optField.ID
                ' The ID check keeps one wrapper per inner field even if the same field is
                ' reported as added twice.
                If _siteOptionalFields.FirstOrDefault(Function(x) x.Equals(identifier)) Is Nothing Then
                    _siteOptionalFields.Add(New AuroraPersonOptionalField(_person, _site, optField))
                End If
            Next
        End If
    End Sub

#Region "Errors"

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Dim sb As New StringBuilder
            For Each key In _propertyErrors.Keys
                ' One line per recorded error, as "(person name - site name) Property : message".
                ' A missing person or site leaves its part blank.
                sb.AppendLine(String.Format("({0} - {1}) {2} : {3}", _person?.Name, _site?.Name, key, _propertyErrors(key)))
            Next
            If _siteOptionalFields IsNot Nothing Then
                For Each optField In _siteOptionalFields
                    ' Only loaded field wrappers add their lines, after this wrapper's own lines.
                    Dim optFieldError = optField.Error
                    If Not String.IsNullOrWhiteSpace(optFieldError) Then sb.AppendLine(optFieldError)
                Next
            End If
            Return sb.ToString
        End Get
    End Property

    Default Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then Return _propertyErrors(propertyName)
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property HasErrors As Boolean
        Get
            AuroraUser.CheckThreadUser()
            Dim principal = Threading.Thread.CurrentPrincipal
            Dim user = AuroraUser.GetCurrentAuroraUser()
            user?.StartBaseClassOperation()
            Dim ex As Exception = Nothing
            Dim hasErr As Boolean
            Try
                ' CheckForErrors rethrows what it catches. The exception is held here until
                ' EndBaseClassOperation has run.
                hasErr = CheckForErrors(ex)
            Catch keyEx As Exception
                ex = keyEx
            End Try
            user?.EndBaseClassOperation(principal)
            If ex IsNot Nothing Then Throw ex
            Return hasErr
        End Get
    End Property

    ''' <summary>True when an error is recorded here, the enrolment fails validation, or a loaded site field reports errors.</summary>
    Friend Function CheckForErrors(caughtEx As Exception) As Boolean
        ' Starts from the messages already recorded. A message kept from an earlier check keeps
        ' the result True even if validation now passes, until ClearErrors runs.
        Dim hasErrors = _propertyErrors.Count > 0
        If _settings IsNot Nothing Then
            Try
                Dim errList As New List(Of Valvivio.ValvivioValidationError)
                _settings.Validate(errList)
                For Each err As Valvivio.ValvivioValidationError In errList
                    ' Only errors on the enrolment itself count here. Errors on other instances
                    ' neither set the result nor record a message.
                    If TypeOf err.Instance Is Valvivio.PersonSettingsBySite Then
                        ' Set even when ErrorDetected keeps no message, for example for a blank
                        ' message or a name that is not a property of this wrapper.
                        hasErrors = True
                        For Each propName In err.PropertyNames
                            ErrorDetected(propName, err.ErrorMessage)
                        Next
                    End If
                Next
                If _siteOptionalFields IsNot Nothing Then
                    For Each optField In _siteOptionalFields
                        ' Each loaded field is checked and any one with errors makes the result
                        ' True. Fields not yet loaded are not checked.
                        If optField.CheckForErrors(caughtEx) Then hasErrors = True
                    Next
                End If
            Catch ex As Exception
                caughtEx = ex
            End Try
            ' caughtEx is passed by value, so the caught exception is rethrown to the caller
            ' instead of being handed back through the parameter.
            If caughtEx IsNot Nothing Then Throw caughtEx
        End If
        Return hasErrors
    End Function

    Friend Sub ErrorDetected(propertyName As String, errorMessage As String)
        ' A message is kept only if it is the first for that name, is not blank, and names a
        ' property of this wrapper.
        If Not _propertyErrors.ContainsKey(propertyName) AndAlso Not String.IsNullOrWhiteSpace(errorMessage) AndAlso TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing Then
            _propertyErrors.Add(propertyName, errorMessage)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Friend Sub ClearErrors()
        ' The keys are copied before clearing. Each listener is then told after the dictionary is
        ' empty, so the indexer already returns an empty string.
        Dim propList = _propertyErrors.Keys.ToList()
        _propertyErrors.Clear()
        For Each propName In propList
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        Next
        If _siteOptionalFields IsNot Nothing Then
            For Each optField In _siteOptionalFields
                optField.ClearErrors()
            Next
        End If
    End Sub

#End Region

#Region "Equality"

    Public Overloads Function Equals(other As AuroraPersonSettingsBySite) As Boolean Implements IEquatable(Of AuroraPersonSettingsBySite).Equals
        If other Is Nothing Then Return False
        ' Equal when both the person IDs and the site IDs match. A missing person or site on both
        ' sides counts as a match.
        Return Object.Equals(_person?.ID, other._person?.ID) AndAlso Object.Equals(_site?.ID, other._site?.ID)
    End Function

    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If TypeOf other Is AuroraPersonSettingsBySite Then Return Equals(CType(other, AuroraPersonSettingsBySite))
        ' An inner enrolment is compared by the enrolment's own ID, not by person or site.
        If TypeOf other Is Valvivio.PersonSettingsBySite Then Return Object.Equals(_settings?.ID, CType(other, Valvivio.PersonSettingsBySite).ID)
        ' Against a site, only the site is compared, so every person's settings for that site
        ' compare equal to it.
        If TypeOf other Is AuroraSite Then Return Object.Equals(_site?.ID, CType(other, AuroraSite).ID)
        If TypeOf other Is Valvivio.Site Then Return Object.Equals(_site?.ID, CType(other, Valvivio.Site).ID)
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes only the site ID. Every Equals branch that can give True needs the same site, so
        ' equal objects get equal hashes.
        Return If(_site Is Nothing, 0, _site.ID.GetHashCode())
    End Function

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue AndAlso disposing Then
            ' The collection handler exists only once the list was built, so it is removed only
            ' then.
            If _siteOptionalFields IsNot Nothing Then
                RemoveHandler _settings.OptionalFields.CollectionChanged, AddressOf OptionalFieldsChangedHandler
                For Each optField In _siteOptionalFields
                    optField.Dispose()
                Next
                _siteOptionalFields.Clear()
                _siteOptionalFields = Nothing
            End If
            If _settings IsNot Nothing Then RemoveHandler _settings.PropertyChanged, AddressOf SettingsPropertyChanged
            ' The references are dropped, so after Dispose the Error text has empty names,
            ' GetHashCode gives 0, and CheckForErrors reports only errors already recorded.
            _settings = Nothing
            _person = Nothing
            _site = Nothing
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
