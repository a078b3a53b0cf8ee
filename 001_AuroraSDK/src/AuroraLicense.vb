' Wraps a Valvivio.License so a form can edit its serial number and unlock code, track which
' values the user changed, and show validation messages per field. The load methods copy values in
' from the source license and clear the edit list afterwards. ApplyChanges writes the edits back
' and records any exception message as a field error instead of throwing. Item and Error then read
' those errors. Once a license is registered, the setters throw, so the load methods briefly clear
' the registered flag while they assign values.
Imports System.ComponentModel

''' <summary>
''' Wraps a Valvivio.License for binding. It records which properties the user edited and reports
''' validation messages per property through IDataErrorInfo.
''' </summary>
Public Class AuroraLicense
    Implements IDataErrorInfo, INotifyPropertyChanged

#Region " Private Fields "

    Private _id As Guid
    Private _type As Enums.LicenseType
    Private _serialNumber As String
    Private _unlockCode As String
    Private _isRegistered As Boolean
    ''' <summary>
    ''' Names of properties changed through their setters since the last load, each stored once.
    ''' WasModified is true while this list is non-empty.
    ''' </summary>
    Private _propertiesChanged As New List(Of String)

    ''' <summary>
    ''' Maps a property name to its current validation message. A property with no entry has no
    ''' error.
    ''' </summary>
    Private _errors As New Dictionary(Of String, String)

    ''' <summary>
    ''' Shared by all instances and filled on first use by LicensePrefixes.
    ''' </summary>
    Private Shared _licensePrefixes As Dictionary(Of Enums.LicenseType, String)

    Private disposedValue As Boolean

#End Region

#Region " Public Properties "

    Public ReadOnly Property WasModified As Boolean
        Get
            Return _propertiesChanged.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Raises WasModified too, because the first recorded edit changes its value from False to
    ''' True.
    ''' </summary>
    Private Sub AddPropertyChange(propertyName As String)

        If Not _propertiesChanged.Contains(propertyName) Then _propertiesChanged.Add(propertyName)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))

    End Sub

    Public ReadOnly Property ID As Guid
        Get
            Return _id
        End Get
    End Property

    Public ReadOnly Property Type As Enums.LicenseType
        Get
            Return _type
        End Get
    End Property

    Public Property SerialNumber As String
        Get
            Return _serialNumber
        End Get
        Set(value As String)

            ' Registration locks the value. SetFromLicenseInfo and RefreshLicenseInfo set
            ' _isRegistered to False for a moment so they can still assign through this setter.
            If IsRegistered Then
                Throw New InvalidOperationException("You cannot modify a license that has been registered.")
            End If

            Me._serialNumber = value

            ' A new value drops the old message for this field. The next ApplyChanges sets a new
            ' one if it fails again.
            ClearError(NameOf(SerialNumber))
            AddPropertyChange(NameOf(SerialNumber))

        End Set
    End Property

    Private Sub FormatLicense()

        If Not String.IsNullOrEmpty(_serialNumber) Then

            If _serialNumber.Replace("-", "").Length = 26 Then

                _serialNumber = _serialNumber.Replace("-", "")

                Dim newSerialNumber As String = $"{_serialNumber.Substring(0, 6)}-{_serialNumber.Substring(6, 5)}-{_serialNumber.Substring(11, 5)}-{_serialNumber.Substring(16, 5)}-{_serialNumber.Substring(21, 5)}"
                _serialNumber = newSerialNumber
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SerialNumber)))

            End If

        End If

    End Sub

    Public Property UnlockCode As String
        Get
            Return _unlockCode
        End Get
        Set(value As String)

            If IsRegistered Then
                Throw New InvalidOperationException("You cannot modify a license that has been registered.")
            End If

            Me._unlockCode = value

            ClearError(NameOf(UnlockCode))
            AddPropertyChange(NameOf(UnlockCode))

        End Set
    End Property

    Public ReadOnly Property IsRegistered As Boolean
        Get
            Return _isRegistered
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Copies the edited values into kLicense, but only while kLicense is unregistered. Exceptions
    ''' from kLicense are not passed on; each becomes an error on the matching field. A license of a
    ''' different type is rejected before anything is written.
    ''' </summary>
    Friend Sub ApplyChanges(kLicense As Valvivio.License)

        If kLicense.Type <> Me.Type Then Throw New ArgumentException("The license provided does not match the type of license expected.")
        ' Uppercasing goes through the setter, so it counts as an edit. It throws if this wrapper
        ' is already registered.
        If Me.SerialNumber IsNot Nothing Then Me.SerialNumber = Me.SerialNumber.ToUpper

        If Not kLicense.IsRegistered Then

            Try
                ' Example: a Basic license with serial "aur150-12345-67890" becomes
                ' "AUR150-12345-67890" above. Removing "AUR150" and the dashes leaves the body
                ' "1234567890". Replace removes the prefix wherever it occurs.
                Dim newLicenseBody As String = Me.SerialNumber.Replace(LicensePrefixes(Me.Type), "").Replace("-", "")
                kLicense.LicenseBody = newLicenseBody
            Catch ex As ComponentModel.DataAnnotations.ValidationException
                Dim errorMessage = ex.Message
                SetError(NameOf(SerialNumber), errorMessage)
            Catch ex As Exception
                Dim errorMessage = ex.Message
                SetError(NameOf(SerialNumber), errorMessage)
            End Try

            Try
                Dim newUnlockCode As String = Me.UnlockCode
                ' The unlock code is passed on exactly as entered, with no prefix removal or
                ' uppercasing.
                kLicense.UnlockCode = newUnlockCode
            Catch ex As ComponentModel.DataAnnotations.ValidationException
                Dim errorMessage = ex.Message
                SetError(NameOf(UnlockCode), errorMessage)
            Catch ex As Exception
                Dim errorMessage = ex.Message
                SetError(NameOf(UnlockCode), errorMessage)
            End Try

        End If


    End Sub

#End Region

#Region " IDataErrorInfo "

    ''' <summary>
    ''' Returns String.Empty when there is no message, which tells a binding the field is valid.
    ''' </summary>
    Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get

            If _errors.ContainsKey(propertyName) Then
                Return _errors(propertyName)
            Else
                Return String.Empty
            End If

        End Get
    End Property

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get

            ' Builds one "Property: message" line per stored error. Returns an empty string when
            ' there are none.
            Dim errorList As New Text.StringBuilder

            For Each key In _errors.Keys
                errorList.AppendLine(String.Format("{0}: {1}", key, _errors(key)))
            Next

            Return errorList.ToString

        End Get
    End Property


    Private Sub ClearError(propertyName As String)
        If _errors.ContainsKey(propertyName) Then _errors.Remove(propertyName)
    End Sub

    Private Sub ClearErrors()
        _errors.Clear()
    End Sub


    Protected Friend Sub SetError(propertyName As String, message As String)

        ' Messages raised under Valvivio's LicenseBody or LicenseValue names are shown against
        ' SerialNumber, since that is the bound field.
        If propertyName = NameOf(Valvivio.License.LicenseBody) Or propertyName = NameOf(Valvivio.License.LicenseValue) Then
            propertyName = NameOf(SerialNumber)
        End If

        ' A null or empty message clears the error, so callers can use SetError both to set and to
        ' clear.
        If String.IsNullOrEmpty(message) Then
            If _errors.ContainsKey(propertyName) Then
                _errors.Remove(propertyName)
            End If
        Else
            If Not _errors.ContainsKey(propertyName) Then
                _errors.Add(propertyName, message)
            Else
                _errors(propertyName) = message
            End If

        End If

    End Sub

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Loads all values from kLicense. This load also fixes which license ID the wrapper follows.
    ''' </summary>
    Protected Friend Sub New(kLicense As Valvivio.License)

        SetFromLicenseInfo(kLicense)

    End Sub

    Protected Friend Sub SetFromLicenseInfo(kLicense As Valvivio.License)

        ' Only licenses with the stored ID update this wrapper. Calls made with any other ID do
        ' nothing.
        If _id = Guid.Empty Then _id = kLicense.ID 'Only set the ID the first time

        If _id = kLicense.ID Then

            Dim prevRegistrationStatus As Boolean = _isRegistered
            ' Clears the flag so the setters below don't throw for a registered license. The real
            ' value is restored right after.
            _isRegistered = False

            Me._type = kLicense.Type
            Me.SerialNumber = kLicense.LicenseValue
            ' The unlock code is never read back from kLicense; loading always blanks it.
            Me.UnlockCode = String.Empty


            Me._isRegistered = prevRegistrationStatus

            If _isRegistered <> kLicense.IsRegistered Then
                Me._isRegistered = kLicense.IsRegistered
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsRegistered)))
            End If

            ' The setters above recorded the loaded values as edits. Clearing the list makes a
            ' freshly loaded wrapper report WasModified = False.
            If WasModified Then
                _propertiesChanged.Clear()
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
            End If

        End If

    End Sub

    ''' <summary>
    ''' Reloads from kLicense but keeps a serial number the user has already edited. Unlike
    ''' SetFromLicenseInfo, it never sets the ID and leaves the unlock code alone unless
    ''' registration changes.
    ''' </summary>
    Protected Friend Sub RefreshLicenseInfo(kLicense As Valvivio.License)

        If _id = kLicense.ID Then

            Dim prevRegistrationStatus As Boolean = _isRegistered
            _isRegistered = False

            If Not _propertiesChanged.Contains(NameOf(SerialNumber)) Then
                Me.SerialNumber = kLicense.LicenseValue
                ' The setter just recorded SerialNumber as an edit. Removing it keeps a refresh
                ' from counting as a user change.
                If _propertiesChanged.Contains(NameOf(SerialNumber)) Then _propertiesChanged.Remove(NameOf(SerialNumber))
            End If

            Me._isRegistered = prevRegistrationStatus

            If _isRegistered <> kLicense.IsRegistered Then
                Me._isRegistered = kLicense.IsRegistered
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsRegistered)))

                ' On becoming registered, the unlock code is cleared through the field, which
                ' skips the setter's lock and edit tracking. UnlockCode is announced on any change
                ' of registration state.
                If _isRegistered Then Me._unlockCode = String.Empty
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(UnlockCode)))

            End If


        End If

    End Sub

#End Region

#Region " Events and Prefixes "
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private ReadOnly Property LicensePrefixes As Dictionary(Of Enums.LicenseType, String)
        Get

            ' Only Basic and SDK have prefixes. For any other type the lookup in ApplyChanges
            ' throws, and the generic catch records that as a SerialNumber error.
            If _licensePrefixes Is Nothing Then
                _licensePrefixes = New Dictionary(Of Enums.LicenseType, String)
                _licensePrefixes.Add(Enums.LicenseType.Basic, "AUR150")
                _licensePrefixes.Add(Enums.LicenseType.SDK, "AUR650")
            End If

            Return _licensePrefixes
        End Get
    End Property

#End Region

End Class
