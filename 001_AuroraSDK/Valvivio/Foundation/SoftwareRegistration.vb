''' <summary>
''' The licences of the installation and the registered customer and dealer. A licence counts
''' only while its unlock code is verified; the verification is the maker's (LicenseVerification).
''' </summary>
Public NotInheritable Class SoftwareRegistration

    ''' <summary>
    ''' One lock guards the licence list and both contacts. Each is loaded on first use and kept.
    ''' </summary>
    Private Shared ReadOnly RegistrationLock As New Object
    Private Shared _licenses As List(Of License)
    Private Shared _customerContact As ApplicationContact
    Private Shared _dealerContact As ApplicationContact

    Private Sub New()
    End Sub

    ''' <summary>The licences, one per licence type; read again with refresh.</summary>
    Private Shared Function GetLicenses(refresh As Boolean) As List(Of License)
        SyncLock RegistrationLock
            ' refresh = True queries the table again even when a list is already held, then
            ' replaces the held list. Callers that kept the old list still have it.
            If _licenses Is Nothing OrElse refresh Then
                _licenses = (From r As DataRow In Db.Table("SELECT * FROM license ORDER BY license_type").Rows Select New License(r)).ToList()
            End If
            ' The shared list itself is returned, so every caller gets the same object.
            Return _licenses
        End SyncLock
    End Function

    ''' <summary>True when the licence of that type is registered and its unlock code verifies.</summary>
    Public Shared Function IsLicensedFor(licenseType As Integer, refresh As Boolean) As Boolean
        ' The first licence of the type wins. A type with no row gives Nothing, and therefore
        ' False.
        Dim license = GetLicenses(refresh).FirstOrDefault(Function(l) l.Type = licenseType)
        ' The stored is_registered flag is not enough: the unlock code is verified again on every
        ' call. AndAlso runs Verify only for a registered licence, so an unregistered or missing
        ' one never reaches it.
        Return license IsNot Nothing AndAlso license.IsRegistered AndAlso
               LicenseVerification.Verify(license.Type, license.LicenseBody, license.UnlockCode)
    End Function

    Public Shared ReadOnly Property CustomerContact As ApplicationContact
        Get
            SyncLock RegistrationLock
                ' Loads the row with contact_type 0, or throws through Rows(0) when none exists.
                ' The object is then kept for later reads.
                If _customerContact Is Nothing Then _customerContact = ApplicationContact.Load(ApplicationContact.CustomerType)
                Return _customerContact
            End SyncLock
        End Get
    End Property

    Public Shared ReadOnly Property DealerContact As ApplicationContact
        Get
            SyncLock RegistrationLock
                ' Same as the customer, with contact_type 1.
                If _dealerContact Is Nothing Then _dealerContact = ApplicationContact.Load(ApplicationContact.DealerType)
                Return _dealerContact
            End SyncLock
        End Get
    End Property

End Class

''' <summary>A licence (table license): its body (serial) and the unlock code that registers it.</summary>
Public Class License
    Inherits UniqueBase

    ''' <summary>
    ''' Friend, so outside the assembly licences come only from rows read by GetLicenses.
    ''' </summary>
    Friend Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "license"
        End Get
    End Property

    ''' <summary>The licence type (0 = Basic, 4 = SDK).</summary>
    Public ReadOnly Property Type As Integer
        Get
            Return GetValue(Of Integer)("license_type")
        End Get
    End Property

    Public Property LicenseBody As String
        Get
            Return GetValue(Of String)("license_body")
        End Get
        Set(value As String)
            ' The body is locked once registered, because the unlock code was verified against it.
            If IsRegistered Then Throw New InvalidOperationException("A registered licence cannot be changed.")
            SetValue("license_body", value)
        End Set
    End Property

    Public ReadOnly Property LicenseValue As String
        Get
            ' Returns the same text as LicenseBody.
            Return LicenseBody
        End Get
    End Property

    ''' <summary>Setting the code registers the licence only when the verification accepts it.</summary>
    Public Property UnlockCode As String
        Get
            Return GetValue(Of String)("unlock_code")
        End Get
        Set(value As String)
            ' Order matters here. The registered check comes first, then the code is verified
            ' against the current LicenseBody, so the body must be set before the code. A rejected
            ' code throws ArgumentException and nothing is stored.
            If IsRegistered Then Throw New InvalidOperationException("A registered licence cannot be changed.")
            If Not LicenseVerification.Verify(Type, LicenseBody, value) Then Throw New ArgumentException("The unlock code is not valid for this licence.")
            SetValue("unlock_code", value)
            ' The flag is named after the read-only IsRegistered property. From here on, both
            ' setters throw.
            SetValue("is_registered", True, NameOf(IsRegistered))
        End Set
    End Property

    Public ReadOnly Property IsRegistered As Boolean
        Get
            Return GetValue(Of Boolean)("is_registered")
        End Get
    End Property

End Class

''' <summary>The registered customer or dealer (table application_contact, one row each).</summary>
Public Class ApplicationContact
    Inherits UniqueBase

    Friend Const CustomerType As Integer = 0
    Friend Const DealerType As Integer = 1

    ''' <summary>
    ''' Private, so instances come only from Load.
    ''' </summary>
    Private Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    Friend Shared Function Load(contactType As Integer) As ApplicationContact
        ' contactType is bound to @p0. The table must hold a row of that type or Rows(0) throws.
        Return New ApplicationContact(Db.Table("SELECT * FROM application_contact WHERE contact_type = @p0", contactType).Rows(0))
    End Function

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "application_contact"
        End Get
    End Property

    Public ReadOnly Property IsRegistered As Boolean
        Get
            Return GetValue(Of Boolean)("is_registered")
        End Get
    End Property

    Public Property Name As String
        Get
            Return GetValue(Of String)("name")
        End Get
        Set(value As String)
            SetValue("name", value)
        End Set
    End Property

    Public Property Address As String
        Get
            Return GetValue(Of String)("address")
        End Get
        Set(value As String)
            SetValue("address", value)
        End Set
    End Property

    Public Property City As String
        Get
            Return GetValue(Of String)("city")
        End Get
        Set(value As String)
            SetValue("city", value)
        End Set
    End Property

    Public Property Province As String
        Get
            Return GetValue(Of String)("province")
        End Get
        Set(value As String)
            SetValue("province", value)
        End Set
    End Property

    Public Property PostalCode As String
        Get
            Return GetValue(Of String)("postal_code")
        End Get
        Set(value As String)
            SetValue("postal_code", value)
        End Set
    End Property

    Public Property Country As String
        Get
            Return GetValue(Of String)("country")
        End Get
        Set(value As String)
            SetValue("country", value)
        End Set
    End Property

    Public Property ContactName As String
        Get
            Return GetValue(Of String)("contact_name")
        End Get
        Set(value As String)
            SetValue("contact_name", value)
        End Set
    End Property

    Public Property EmailAddress As String
        Get
            Return GetValue(Of String)("email_address")
        End Get
        Set(value As String)
            SetValue("email_address", value)
        End Set
    End Property

    Public Property PhoneNumber As String
        Get
            Return GetValue(Of String)("phone_number")
        End Get
        Set(value As String)
            SetValue("phone_number", value)
        End Set
    End Property

    Public Property WebSite As String
        Get
            Return GetValue(Of String)("web_site")
        End Get
        Set(value As String)
            SetValue("web_site", value)
        End Set
    End Property

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        ' A name of only spaces counts as missing.
        If String.IsNullOrWhiteSpace(Name) Then errors.Add(New ValvivioValidationError(Me, "The name is required.", NameOf(Name)))
        ' Only a non-empty address is checked, and only for an "@". "a@b" and an empty address
        ' pass; "ab" fails.
        If Not String.IsNullOrEmpty(EmailAddress) AndAlso Not EmailAddress.Contains("@") Then
            errors.Add(New ValvivioValidationError(Me, "The e-mail address is not valid.", NameOf(EmailAddress)))
        End If
    End Sub

End Class
