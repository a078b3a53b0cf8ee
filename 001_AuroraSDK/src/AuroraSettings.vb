Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports Valvivio

''' <summary>
''' This class wraps the Aurora Application Settings object.
''' </summary>
''' <remarks>
''' The <seealso cref="AuroraUser"/> must have permission set <seealso cref="PermissionSet.DevicesSystem"/> 
''' to use this class. All properties defined are read and write.
''' You must disposed the class when it is no longer needed. If you wish to undo changes
''' made to the underlying object call <see cref="AuroraSettings.Undo"/> 
''' </remarks>
Public Class AuroraSettings
    Implements IDataErrorInfo
    Implements INotifyPropertyChanged
    Implements IDisposable

    Private _autoGeneratePIN As Boolean
    Private _passwordExpiration As Integer
    Private _complexPasswordsEnabled As Boolean
    Private _allowedLoginAttempts As Integer
    Private _autoClearDays As Integer
    Private _autoClearAll As Boolean
    Private _kabaIntegratedMode As Boolean
    Private _largeCardMode As Boolean
    Private _autoDeleteOnExpiry As Integer
    Private _autoLogoutTime As Integer
    Private _extendedPIN As Boolean

    Private _propertiesChanged As List(Of String)
    Private _appSettings As AppSettings
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Indicates that one or more properties have been modified but not saved
    ''' </summary>
    ''' <returns>True if modified</returns>
    Public ReadOnly Property WasModified As Boolean
        Get
            ' Any setter call that passes its guard counts, even one that assigns the value
            ' already held.
            Return _propertiesChanged.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' A name is recorded only once, so WasModified reflects distinct properties.
    ''' PropertyChanged is raised for the property and for WasModified on every call, including
    ''' repeats. Callers assign the field first, so listeners read the new value.
    ''' </summary>
    Private Sub AddPropertyChange(propertyName As String)
        If Not _propertiesChanged.Contains(propertyName) Then
            _propertiesChanged.Add(propertyName)
        End If
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
    End Sub

    ''' <summary>
    ''' Automatically generate a new PIN for the credential 
    ''' </summary>
    ''' <value>boolean</value>
    Public Property AutoGeneratePIN As Boolean
        Get
            Return _autoGeneratePIN
        End Get
        Set
            ' While Kaba mode is on, sets are silently dropped and no change is recorded.
            ' EnableKabaIntegratedMode forces this value to True.
            If Not _kabaIntegratedMode Then
                _autoGeneratePIN = Value
                AddPropertyChange("AutoGeneratePIN")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Number of days a password can exist before it expires
    ''' </summary>
    ''' <value>integer</value>
    Public Property PasswordExpiration As Integer
        Get
            Return _passwordExpiration
        End Get
        Set
            _passwordExpiration = Value
            AddPropertyChange("PasswordExpiration")
        End Set
    End Property

    ''' <summary>
    ''' Enfore complex password rules? 
    ''' </summary>
    ''' <value>boolean</value>
    ''' <returns></returns>
    Public ReadOnly Property ComplexPasswordsEnabled As Boolean
        Get
            Return _complexPasswordsEnabled
        End Get
    End Property

    ''' <summary>
    ''' Turn complex passwords on
    ''' </summary>
    Public Sub EnableComplexPasswords()
        ' Only enabling is offered. This class provides no way to turn complex passwords off.
        _complexPasswordsEnabled = True
        AddPropertyChange("ComplexPasswordsEnabled")
    End Sub

    ''' <summary>
    ''' Number of incorrect password logins allowed  
    ''' before locking the account.
    ''' </summary>
    ''' <value>integer</value>
    Public Property AllowedLoginAttempts As Integer
        Get
            Return _allowedLoginAttempts
        End Get
        Set
            _allowedLoginAttempts = Value
            AddPropertyChange("AllowedLoginAttempts")
        End Set
    End Property

    ''' <summary>
    ''' Automatically clear all event based alarms after this many days 
    ''' </summary>
    ''' <value>integer</value>
    Public Property AutoAlarmClearDays As Integer
        Get
            Return _autoClearDays
        End Get
        Set
            _autoClearDays = Value
            AddPropertyChange("AutoAlarmClearDays")
        End Set
    End Property

    ''' <summary>
    ''' Enable automatic clearing for everything
    ''' </summary>
    ''' <value>boolean</value>
    Public Property AutoClearAllAlarms As Boolean
        Get
            Return _autoClearAll
        End Get
        Set
            Try
                _autoClearAll = Value
            Catch ex As Exception
            End Try
            AddPropertyChange("AutoClearAllAlarms")

        End Set
    End Property


    ''' <summary>
    ''' Are we in Kaba Integrated mode?   
    ''' Once enabled, you cannot disable
    ''' this within the software. 
    ''' </summary>
    ''' <value>boolean</value>
    ''' <returns></returns>
    Public ReadOnly Property KabaIntegratedMode As Boolean
        Get
            Return _kabaIntegratedMode
        End Get
    End Property

    ''' <summary>
    ''' Enable Kaba integration for the server
    ''' </summary>
    Public Sub EnableKabaIntegratedMode()
        ' Kaba mode is set first, then AutoGeneratePIN and the expiry action are forced. The
        ' fields are written directly because the public setters ignore writes once Kaba mode
        ' is on.
        _kabaIntegratedMode = True
        AddPropertyChange("KabaIntegratedMode")

        _autoGeneratePIN = True
        AddPropertyChange("AutoGeneratePIN")

        _autoDeleteOnExpiry = Enums.AutoDeleteOnExpiryType.ToMasterUsers
        AddPropertyChange("CredentialExpiryAction")

    End Sub

    ''' <summary>
    ''' Are we using the larger 10 digit database credeentials, or the smaller 8 digit based (Access Href/MS SQL server only)
    ''' </summary>
    ''' <value>boolean</value>
    Public Property KeyscanCredentialsExtendedFormat As Boolean
        Get
            Return _largeCardMode
        End Get
        Set
            _largeCardMode = Value
            AddPropertyChange("KeyscanCredentialsExtendedFormat")
        End Set
    End Property


    ''' <summary>
    ''' The action that occurrs when a master/sub user has expired
    ''' </summary>
    ''' <value><see cref="Enums.AutoDeleteOnExpiryType"/></value>
    ''' <remarks>During Set operation, the command will be silently ignored
    ''' If <see cref="AuroraSettings.KabaIntegratedMode"/>  is being used</remarks>
    Public Property CredentialExpiryAction As Enums.AutoDeleteOnExpiryType
        Get
            ' The field is kept as an Integer and cast back to the enum on read.
            Return CType(_autoDeleteOnExpiry, Enums.AutoDeleteOnExpiryType)
        End Get
        Set
            ' While Kaba mode is on, sets are silently dropped and no change is recorded.
            ' EnableKabaIntegratedMode forces ToMasterUsers.
            If Not _kabaIntegratedMode Then
                Try
                    _autoDeleteOnExpiry = Value
                Catch ex As Exception
                End Try
                AddPropertyChange("CredentialExpiryAction")

            End If
        End Set
    End Property

    ''' <summary>
    ''' Logout any user is the client is idle for this many minutes
    ''' </summary>
    ''' <value>integer</value>
    Public Property AutoLogoutTime As Integer
        Get
            Return _autoLogoutTime
        End Get
        Set
            Try
                _autoLogoutTime = Value
            Catch ex As Exception
            End Try
            AddPropertyChange("AutoLogoutTime")

        End Set
    End Property

    ''' <summary>
    ''' Use 8 digit Keyscan PIN's vs automatic generated PIN numbers. 
    ''' </summary>
    ''' <value>boolean</value>
    Public Property ExtendedPIN As Boolean
        Get
            Return _extendedPIN
        End Get
        Set
            ' Outside Kaba mode any value is accepted. In Kaba mode only True is accepted, so
            ' ExtendedPIN cannot be turned off there.
            If (Not _kabaIntegratedMode) OrElse
                (Value = True AndAlso _kabaIntegratedMode = True) Then
                Try
                    _extendedPIN = Value
                Catch ex As Exception
                End Try
                AddPropertyChange("ExtendedPIN")

            End If
        End Set
    End Property

    ''' <summary>
    ''' Callers use GetApplicationSettings. The thread user is checked before the settings are
    ''' read.
    ''' </summary>
    Friend Sub New()
        Call AuroraUser.CheckThreadUser()

        ' Settings+
        _appSettings = ApplicationSettings.AppSettings
        ' Takes a snapshot of every value. Edits stay in these fields until Save pushes them
        ' to the underlying object.
        With _appSettings
            _autoGeneratePIN = .AutoGeneratePIN
            _passwordExpiration = .PasswordExpiration
            _complexPasswordsEnabled = .ComplexPasswordsEnabled
            _allowedLoginAttempts = .AllowedLoginAttempts
            _autoClearDays = .AutoClearDays
            _autoClearAll = .AutoClearAll
            _kabaIntegratedMode = .KabaIntegratedMode
            _largeCardMode = .LargeCardMode
            _autoDeleteOnExpiry = .AutoDeleteOnExpiry
            _autoLogoutTime = .AutoLogoutTime
            _extendedPIN = .ExtendedPin
        End With

        ' The fields above are assigned directly, so no change is recorded and WasModified
        ' starts False.
        _propertiesChanged = New List(Of String)
        _propertyErrors = New Dictionary(Of String, String)
        AddHandler _appSettings.PropertyChanged, AddressOf ApplicationSettingPropertyChanged
    End Sub

    ''' <summary>
    ''' Create a new object that allows you to read or write Aurora Global settings
    ''' </summary>
    ''' <returns><seealso cref="AuroraSettings"/></returns>
    Public Shared Function GetApplicationSettings() As AuroraSettings
        Return New AuroraSettings()
    End Function


    ''' <summary>
    ''' Save changes to the database
    ''' </summary>
    Public Sub Save()
        ' The thread user is checked before anything is written.
        Call AuroraUser.CheckThreadUser()
        Dim currentUser = TryCast(Thread.CurrentPrincipal, AuroraUser)
        If currentUser IsNot Nothing Then
            currentUser.StartBaseClassOperation()
        End If

        Try
            ' Pushes every differing local value to the underlying object and collects validation
            ' messages per property.
            ApplyChanges()

            ' If any property failed validation, what was pushed is rejected again, all messages are
            ' thrown together and the underlying Save is not called.
            If Not String.IsNullOrEmpty([Error]) Then
                _appSettings.RejectChanges()
                Throw New ValidationException([Error])
            End If

            _appSettings.Save()
            ' What was saved is no longer a pending change.
            _propertiesChanged.Clear()
        Finally
            If currentUser IsNot Nothing Then
                currentUser.EndBaseClassOperation()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Refresh the data from the underlying control. 
    ''' </summary>
    ''' <param name="keepChanges">True to maintain changes, thus overwriting data in the database. False to revert to database data on commit. </param>
    Public Sub Refresh(keepChanges As Boolean)
        Call AuroraUser.CheckThreadUser()
        Dim currentUser = TryCast(Thread.CurrentPrincipal, AuroraUser)
        If currentUser IsNot Nothing Then
            currentUser.StartBaseClassOperation()
        End If

        Try
            ' Only the underlying object is reloaded here. The local fields change only
            ' through ApplicationSettingPropertyChanged, which takes the reloaded values once
            ' no local change is recorded.
            If Not keepChanges Then _propertiesChanged.Clear()
            If _appSettings IsNot Nothing Then
                _appSettings.Refresh(keepChanges)
            End If
        Finally
            If currentUser IsNot Nothing Then
                currentUser.EndBaseClassOperation()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Reject changes made to the underlying data if any. Calls <see cref="AuroraSettings.Refresh"/> with
    ''' KeepChanges set to <code>False</code>
    ''' </summary>
    ''' <remarks>The state of the object is returned to it's initial values.</remarks>
    Public Sub Undo()
        ' Equivalent to Refresh(False), which discards pending changes on the underlying
        ' object.
        Call Refresh(False)
    End Sub

    ''' <summary>
    ''' Clears errors first so that only failures from this pass are reported. Each property is
    ''' pushed in its own Try block, so one rejected value does not stop the rest. A
    ''' ValvivioValidationException or ValidationException is stored under the property name and
    ''' later raised by Save. Any other exception propagates to the caller. A value that equals
    ''' the underlying one is skipped, so the SDK setter runs only for real differences.
    ''' </summary>
    Private Sub ApplyChanges()
        ClearErrors()
        'IMPORTANT: The order of these commands matters, for example setting
        'the ExtendedPINFormat true must happen BEFORE setting AutoGeneratePin, 
        'otherwise you'll run into 'invalid operation exceptions'

        Try
            If ExtendedPIN <> _appSettings.ExtendedPin Then
                _appSettings.ExtendedPin = ExtendedPIN
            End If
        Catch ex As ValvivioValidationException
            SetError("ExtendedPin", ex.Message)
        Catch ex As ValidationException
            SetError("ExtendedPin", ex.Message)
        End Try

        Try
            If AutoGeneratePIN <> _appSettings.AutoGeneratePIN Then
                _appSettings.AutoGeneratePIN = AutoGeneratePIN
            End If
        Catch ex As ValvivioValidationException
            SetError("AutoGeneratePIN", ex.Message)
        Catch ex As ValidationException
            SetError("AutoGeneratePIN", ex.Message)
        End Try

        Try
            If PasswordExpiration <> _appSettings.PasswordExpiration Then
                _appSettings.PasswordExpiration = PasswordExpiration
            End If
        Catch ex As ValvivioValidationException
            SetError("PasswordExpiration", ex.Message)
        Catch ex As ValidationException
            SetError("PasswordExpiration", ex.Message)
        End Try

        Try
            If ComplexPasswordsEnabled <> _appSettings.ComplexPasswordsEnabled Then
                _appSettings.ComplexPasswordsEnabled = ComplexPasswordsEnabled
            End If
        Catch ex As ValvivioValidationException
            SetError("ComplexPasswordsEnabled", ex.Message)
        Catch ex As ValidationException
            SetError("ComplexPasswordsEnabled", ex.Message)
        End Try


        Try
            If AllowedLoginAttempts <> _appSettings.AllowedLoginAttempts Then
                _appSettings.AllowedLoginAttempts = AllowedLoginAttempts
            End If
        Catch ex As ValvivioValidationException
            SetError("AllowedLoginAttempts", ex.Message)
        Catch ex As ValidationException
            SetError("AllowedLoginAttempts", ex.Message)
        End Try

        Try
            If AutoAlarmClearDays <> _appSettings.AutoClearDays Then
                _appSettings.AutoClearDays = AutoAlarmClearDays
            End If
        Catch ex As ValvivioValidationException
            SetError("AutoAlarmClearDays", ex.Message)
        Catch ex As ValidationException
            SetError("AutoAlarmClearDays", ex.Message)
        End Try

        Try
            If AutoClearAllAlarms <> _appSettings.AutoClearAll Then
                _appSettings.AutoClearAll = AutoClearAllAlarms
            End If
        Catch ex As ValvivioValidationException
            SetError("AutoClearAllAlarms", ex.Message)
        Catch ex As ValidationException
            SetError("AutoClearAllAlarms", ex.Message)
        End Try

        Try
            If KabaIntegratedMode <> _appSettings.KabaIntegratedMode Then
                _appSettings.KabaIntegratedMode = KabaIntegratedMode
            End If
        Catch ex As ValvivioValidationException
            SetError("KabaIntegratedMode", ex.Message)
        Catch ex As ValidationException
            SetError("KabaIntegratedMode", ex.Message)
        End Try

        Try
            If KeyscanCredentialsExtendedFormat <> _appSettings.LargeCardMode Then
                _appSettings.LargeCardMode = KeyscanCredentialsExtendedFormat
            End If
        Catch ex As ValvivioValidationException
            SetError("KeyscanCredentialsExtendedFormat", ex.Message)
        Catch ex As ValidationException
            SetError("KeyscanCredentialsExtendedFormat", ex.Message)
        End Try

        Try
            If CredentialExpiryAction <> _appSettings.AutoDeleteOnExpiry Then
                _appSettings.AutoDeleteOnExpiry = CredentialExpiryAction
            End If
        Catch ex As ValvivioValidationException
            SetError("CredentialExpiryAction", ex.Message)
        Catch ex As ValidationException
            SetError("CredentialExpiryAction", ex.Message)
        End Try

        Try
            If AutoLogoutTime <> _appSettings.AutoLogoutTime Then
                _appSettings.AutoLogoutTime = AutoLogoutTime
            End If
        Catch ex As ValvivioValidationException
            SetError("AutoLogoutTime", ex.Message)
        Catch ex As ValidationException
            SetError("AutoLogoutTime", ex.Message)
        End Try

    End Sub

    'This routine wraps the event coming from the underlying Aurora SDK object
    'to trigger PropertyChanged events in this object. 
    Private Sub ApplicationSettingPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Reconciles a change reported by the underlying object with the local copy. With no
        ' local edits, a differing underlying value replaces the local field and
        ' rejected_changes is set. With local edits, the local value is assigned again through
        ' the public setter, so it stays recorded and overwrites the stored value on Save.
        Dim rejected_changes = False
        Select Case e.PropertyName
            Case "AutoGeneratePIN"
                If Not WasModified Then
                    If _autoGeneratePIN <> _appSettings.AutoGeneratePIN Then
                        _autoGeneratePIN = _appSettings.AutoGeneratePIN
                        rejected_changes = True
                    End If
                Else
                    If _autoGeneratePIN <> _appSettings.AutoGeneratePIN Then
                        ' Going through the setter means the Kaba mode guard applies, so in
                        ' Kaba mode this assignment is ignored.
                        AutoGeneratePIN = _autoGeneratePIN
                    End If
                End If
            Case "PasswordExpiration"
                If Not WasModified Then
                    If _passwordExpiration <> _appSettings.PasswordExpiration Then
                        _passwordExpiration = _appSettings.PasswordExpiration
                        rejected_changes = True
                    End If
                Else
                    If _passwordExpiration <> _appSettings.PasswordExpiration Then
                        PasswordExpiration = _passwordExpiration
                    End If
                End If
            Case "ComplexPasswordsEnabled"
                If Not WasModified Then
                    If _complexPasswordsEnabled <> _appSettings.ComplexPasswordsEnabled Then
                        _complexPasswordsEnabled = _appSettings.ComplexPasswordsEnabled
                        rejected_changes = True
                    End If
                Else
                    If _complexPasswordsEnabled <> _appSettings.ComplexPasswordsEnabled Then
                        ' ComplexPasswordsEnabled has no setter, so the underlying value
                        ' always wins, even when other properties have local edits.
                        _complexPasswordsEnabled = _appSettings.ComplexPasswordsEnabled
                    End If
                End If
            Case "AllowedLoginAttempts"
                If Not WasModified Then
                    If _allowedLoginAttempts <> _appSettings.AllowedLoginAttempts Then
                        _allowedLoginAttempts = _appSettings.AllowedLoginAttempts
                        rejected_changes = True
                    End If
                Else
                    If _allowedLoginAttempts <> _appSettings.AllowedLoginAttempts Then
                        AllowedLoginAttempts = _allowedLoginAttempts
                    End If
                End If
            Case "AutoClearDays"
                If Not WasModified Then
                    If _autoClearDays <> _appSettings.AutoClearDays Then
                        _autoClearDays = _appSettings.AutoClearDays
                        ' The SDK name differs from this class's property name, so the event
                        ' is raised directly under the local name. The lookup below would find
                        ' nothing for the SDK name.
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AutoAlarmClearDays"))
                    End If
                Else
                    If _autoClearDays <> _appSettings.AutoClearDays Then
                        AutoAlarmClearDays = _autoClearDays
                    End If
                End If
            Case "AutoClearAll"
                If Not WasModified Then
                    If _autoClearAll <> _appSettings.AutoClearAll Then
                        _autoClearAll = _appSettings.AutoClearAll
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AutoClearAllAlarms"))
                    End If
                Else
                    If _autoClearAll <> _appSettings.AutoClearAll Then
                        AutoClearAllAlarms = _autoClearAll
                    End If
                End If
            Case "KabaIntegratedMode"
                If Not WasModified Then
                    If _kabaIntegratedMode <> _appSettings.KabaIntegratedMode Then
                        _kabaIntegratedMode = _appSettings.KabaIntegratedMode
                        rejected_changes = True
                    End If
                Else
                    If _kabaIntegratedMode <> _appSettings.KabaIntegratedMode Then
                        ' KabaIntegratedMode has no setter, so the underlying value always
                        ' wins, even when other properties have local edits.
                        _kabaIntegratedMode = _appSettings.KabaIntegratedMode
                    End If
                End If
            Case "LargeCardMode"
                If Not WasModified Then
                    If _largeCardMode <> _appSettings.LargeCardMode Then
                        _largeCardMode = _appSettings.LargeCardMode
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("KeyscanCredentialsExtendedFormat"))
                    End If
                Else
                    If _largeCardMode <> _appSettings.LargeCardMode Then
                        KeyscanCredentialsExtendedFormat = _largeCardMode
                    End If
                End If
            Case "AutoDeleteOnExpiry"
                If Not WasModified Then
                    If _autoDeleteOnExpiry <> _appSettings.AutoDeleteOnExpiry Then
                        _autoDeleteOnExpiry = _appSettings.AutoDeleteOnExpiry
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CredentialExpiryAction"))
                    End If
                Else
                    If _autoDeleteOnExpiry <> _appSettings.AutoDeleteOnExpiry Then
                        CredentialExpiryAction = _autoDeleteOnExpiry
                    End If
                End If
            Case "AutoLogoutTime"
                If Not WasModified Then
                    If _autoLogoutTime <> _appSettings.AutoLogoutTime Then
                        _autoLogoutTime = _appSettings.AutoLogoutTime
                        rejected_changes = True
                    End If
                Else
                    If _autoLogoutTime <> _appSettings.AutoLogoutTime Then
                        AutoLogoutTime = _autoLogoutTime
                    End If
                End If
            Case "ExtendedPIN"
                If Not WasModified Then
                    If _extendedPIN <> _appSettings.ExtendedPin Then
                        _extendedPIN = _appSettings.ExtendedPin
                        rejected_changes = True
                    End If
                Else
                    If _extendedPIN <> _appSettings.ExtendedPin Then
                        ExtendedPIN = _extendedPIN
                    End If
                End If
        End Select
        ' After a revert with no local edits, pending changes on the underlying object are
        ' rejected and leftover errors are dropped, so both sides agree again.
        If rejected_changes Then
            If (Not WasModified And _appSettings.WasModified) Then
                _appSettings.RejectChanges()
            End If

            If (Not WasModified And _propertyErrors.Count > 0) Then
                _propertyErrors.Clear()
            End If

            ' The event is re-raised only when the SDK property name is also a property of
            ' this class. Renamed properties raise their own events in the Select above.
            Dim propertyInfo As PropertyDescriptor = TypeDescriptor.GetProperties(Me)(e.PropertyName)
            If propertyInfo IsNot Nothing Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
            End If
        End If
    End Sub


    'Implement IDataErrorInfo Interface
    Dim _propertyErrors As Dictionary(Of String, String)

    ''' <summary>
    ''' Returns an empty string, not Nothing, for a property without an error.
    ''' </summary>
    Default ReadOnly Property item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Return the error message for the property, if any.
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors(propertyName)
            End If
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Builds one line per property in the form "name: message". The result is empty when there
    ''' are no errors, which is what Save tests.
    ''' </summary>
    ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            ' Concatenate all the error message into a single string.
            ' This property is used for unhandled exception reporting.
            Dim s As New StringBuilder()
            For Each propertyName In _propertyErrors.Keys
                s.AppendLine([String].Format("{0}: {1}", propertyName, _propertyErrors(propertyName)))
            Next
            Return s.ToString()
        End Get
    End Property

    Private Sub ClearError(propertyName As String)
        If _propertyErrors.ContainsKey(propertyName) Then
            _propertyErrors.Remove(propertyName)
        End If
    End Sub

    Private Sub ClearErrors()
        _propertyErrors.Clear()
    End Sub

    ''' <summary>
    ''' A null or empty message removes the entry. Otherwise the message is added or replaced,
    ''' so each property holds at most one message.
    ''' </summary>
    Protected Friend Sub SetError(propertyName As String, message As String)
        If String.IsNullOrEmpty(message) Then
            If _propertyErrors.ContainsKey(propertyName) Then
                _propertyErrors.Remove(propertyName)
            End If
        Else
            If Not _propertyErrors.ContainsKey(propertyName) Then
                _propertyErrors.Add(propertyName, message)
            Else
                _propertyErrors(propertyName) = message
            End If
        End If
    End Sub

    ' IDisposable
    Private disposedValue As Boolean
    ''' <summary>
    ''' Only the first call does any work. It unhooks the handler and releases the underlying
    ''' object. After that, Refresh skips the reload.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Unregister yourself from any events you registered with on other objects.
                RemoveHandler _appSettings.PropertyChanged, AddressOf ApplicationSettingPropertyChanged
                _appSettings = Nothing
            End If

        End If
        Me.disposedValue = True

    End Sub

    ''' <summary>
    ''' Dispose of the object
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
