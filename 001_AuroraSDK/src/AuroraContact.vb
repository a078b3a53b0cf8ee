Imports DA = System.ComponentModel.DataAnnotations
Imports System.Text
Imports System.Security
Imports System.ComponentModel

''' <summary>
''' Base for the customer and dealer contacts. Holds a local copy of a library contact's fields,
''' records which fields were edited, and keeps one error message per field for data-bound
''' controls. Two contacts are equal when their IDs match.
''' </summary>
Public MustInherit Class AuroraContact
	Implements IDataErrorInfo
	Implements INotifyPropertyChanged
	Implements IEquatable(Of Guid)
	Implements IEquatable(Of AuroraContact)

	Dim _id As Guid
	Dim _name As String
	Dim _address As String
	Dim _city As String
	Dim _province As String
	Dim _postalCode As String
	Dim _country As String
	Dim _contactName As String
	Dim _emailAddress As String
	Dim _phoneNumber As String
	Dim _webSite As String
	Dim _isRegistered As Boolean
	Dim _isDealer As Boolean
	''' <summary>
	''' Names of properties edited since the last load. WasModified is true while this list
	''' holds any entry, and no name appears twice.
	''' </summary>
	Dim _propertiesChanged As List(Of String)
	''' <summary>
	''' Maps a property name to its error message, so each field has at most one message.
	''' </summary>
	Dim _errors As Dictionary(Of String, String)
	Dim disposedValue As Boolean '-- To detect redundant calls
	Public MustOverride Sub Undo()
	''' <summary>
	''' Refreshes this contact from the database.  All pending changes will be lost.
	''' </summary>
	Public MustOverride Sub Refresh()
	''' <summary>
	''' Refreshes this contact from the database.
	''' </summary>
	''' <param name="keepChanges">Set to True to only overwrite values that have not been changed.</param>
	Public MustOverride Sub Refresh(ByVal keepChanges As Boolean)

	''' <summary>
	''' Determines if modifications have been made to this contact.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property WasModified() As Boolean
		Get
			Return _propertiesChanged.Count > 0
		End Get
	End Property

	''' <summary>
	''' Changes a contact and name.
	''' </summary>
	''' <value>The name of the contact.</value>
	''' <returns></returns>
	''' <remarks>When the contact is modified it will immediately be updated in the dealer's contact list.</remarks>
	Public Property Name() As String
		Get
			Return _name
		End Get
		Set(ByVal Value As String)
			' String.Compare is case- and culture-sensitive, so a change in letter case counts
			' as an edit. Nothing and an empty string compare as different, so replacing one
			' with the other also counts as an edit and raises events.
			If String.Compare(_name, Value) <> 0 Then
				' Name through Country are locked for a registered dealer, so the value is
				' refused before it is stored. The customer contact and the contact-person
				' fields have no such check.
				If _isDealer AndAlso IsRegistered Then
					Throw New InvalidOperationException("You can only apply contact changes for new registrations.")
				End If
				_name = Value
				ClearError("Name")
				AddPropertyChange("Name")
			End If
		End Set
	End Property
	''' <summary>
	''' Changes the contact address.
	''' </summary>
	''' <value>The dealer address</value>
	''' <returns></returns>
	''' <remarks>To save the changes, call <see cref="AuroraDatabase.CommitChanges">CommitChanges()</see> from the database object.
	''' When the address is modified it will immediately be updated in the dealer's contact list.</remarks>
	Public Property Address() As String
		Get
			Return _address
		End Get
		Set(ByVal Value As String)
			If String.Compare(_address, Value) <> 0 Then
				If _isDealer AndAlso IsRegistered Then
					Throw New InvalidOperationException("You can only apply contact changes for new registrations.")
				End If
				_address = Value
				ClearError("Address")
				AddPropertyChange("Address")
			End If
		End Set
	End Property
	''' <summary>
	''' Changes the contact city.
	''' </summary>
	''' <value>The dealer city</value>
	''' <returns></returns>
	''' <remarks>When the city is modified it will immediately be updated in the dealer's contact list.</remarks>
	Public Property City() As String
		Get
			Return _city
		End Get
		Set(ByVal Value As String)
			If String.Compare(_city, Value) <> 0 Then
				If _isDealer AndAlso IsRegistered Then
					Throw New InvalidOperationException("You can only apply contact changes for new registrations.")
				End If
				_city = Value
				ClearError("City")
				AddPropertyChange("City")
			End If
		End Set
	End Property
	''' <summary>
	''' Changes the contact province.
	''' </summary>
	''' <value>The dealer province</value>
	''' <returns></returns>
	''' <remarks>When the province is modified it will immediately be updated in the dealer's contact list.</remarks>
	Public Property Province() As String
		Get
			Return _province
		End Get
		Set(ByVal Value As String)
			If String.Compare(_province, Value) <> 0 Then
				If _isDealer AndAlso IsRegistered Then
					Throw New InvalidOperationException("You can only apply contact changes for new registrations.")
				End If
				_province = Value
				ClearError("Province")
				AddPropertyChange("Province")
			End If
		End Set
	End Property
	''' <summary>
	''' Changes the contact postal code.
	''' </summary>
	''' <value>The postal code </value>
	''' <returns></returns>
	''' <remarks>When the postal code is modified it will immediately be updated in the dealer's contact list.</remarks>
	Public Property PostalCode() As String
		Get
			Return _postalCode
		End Get
		Set(ByVal Value As String)
			If String.Compare(_postalCode, Value) <> 0 Then
				If _isDealer AndAlso IsRegistered Then
					Throw New InvalidOperationException("You can only apply contact changes for new registrations.")
				End If
				_postalCode = Value
				ClearError("PostalCode")
				AddPropertyChange("PostalCode")
			End If
		End Set
	End Property
	''' <summary>
	''' Changes the contact country.
	''' </summary>
	''' <value>The contact country.</value>
	''' <returns></returns>
	''' <remarks>When the country is modified it will immediately be updated in the dealer's contact list.</remarks>
	Public Property Country() As String
		Get
			Return _country
		End Get
		Set(ByVal Value As String)
			If String.Compare(_country, Value) <> 0 Then
				If _isDealer AndAlso IsRegistered Then
					Throw New InvalidOperationException("You can only apply contact changes for new registrations.")
				End If
				_country = Value
				ClearError("Country")
				AddPropertyChange("Country")
			End If
		End Set
	End Property
	''' <summary>
	''' Changes the contact name.
	''' </summary>
	''' <value>The contact's name</value>
	''' <returns></returns>
	''' <remarks>When the contact name is modified it will immediately be updated in the dealer's contact list.</remarks>
	Public Property ContactName() As String
		Get
			Return _contactName
		End Get
		Set(ByVal Value As String)
			' There is no registration check here, so the contact person, email, phone and web
			' site stay editable for a registered dealer.
			If String.Compare(_contactName, Value) <> 0 Then
				_contactName = Value
				ClearError("ContactName")
				AddPropertyChange("ContactName")
			End If
		End Set
	End Property
	''' <summary>
	''' Changes the contact email address.
	''' </summary>
	''' <value>The contact email address.</value>
	''' <returns></returns>
	''' <remarks>When the email address is modified it will immediately be updated in the dealer's contact list.</remarks>
	Public Property EmailAddress() As String
		Get
			Return _emailAddress
		End Get
		Set(ByVal Value As String)
			If String.Compare(_emailAddress, Value) <> 0 Then
				_emailAddress = Value
				ClearError("EmailAddress")
				AddPropertyChange("EmailAddress")
			End If
		End Set
	End Property
	''' <summary>
	''' Changes the contact phone number.
	''' </summary>
	''' <value>The contact phone number.</value>
	''' <returns></returns>
	''' <remarks>When the phone number is modified it will immediately be updated in the dealer's contact list.</remarks>
	Public Property PhoneNumber() As String
		Get
			Return _phoneNumber
		End Get
		Set(ByVal Value As String)
			If String.Compare(_phoneNumber, Value) <> 0 Then
				_phoneNumber = Value
				ClearError("PhoneNumber")
				AddPropertyChange("PhoneNumber")
			End If
		End Set
	End Property
	''' <summary>
	''' Changes the contact web site.
	''' </summary>
	''' <value>The contact web site</value>
	''' <returns></returns>
	''' <remarks>When the web site is modified it will immediately be updated in the dealer's contact list.</remarks>
	Public Property WebSite() As String
		Get
			Return _webSite
		End Get
		Set(ByVal Value As String)
			If String.Compare(_webSite, Value) <> 0 Then
				_webSite = Value
				ClearError("WebSite")
				AddPropertyChange("WebSite")
			End If
		End Set
	End Property
	''' <summary>
	''' Determine if the contact has been registered in the database.
	''' </summary>
	''' <value>True if the contact has been registered to the database.</value>
	''' <returns></returns>
	''' <remarks>This value can only be true after the contact has been incorporated into the database.
	''' It becomes True after <see cref="AuroraDatabase.CompleteRegistration">CompleteRegistration()</see> and <see cref="AuroraDatabase.CommitChanges">CommitChanges()</see> has been called from the database object.</remarks>
	Public ReadOnly Property IsRegistered() As Boolean
		Get
			Return _isRegistered
		End Get
	End Property

#Region " Contact Errors "
	''' <summary>
	''' Provides an interface for each property to validate their specific value.
	''' </summary>
	''' <param name="propertyName">The property name.</param>
	''' <value>The new errors value.</value>
	''' <returns>The current value.</returns>
	''' <remarks>This interface implementation is used by Aurora Controls.</remarks>
	Public ReadOnly Property Item(ByVal propertyName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
		Get
			' IDataErrorInfo expects an empty string, not Nothing, for a field without an
			' error.
			If _errors.ContainsKey(propertyName) Then
				Return _errors(propertyName)
			End If
			Return String.Empty
		End Get
	End Property

	Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
		Get
			' Builds one "Property: message" line per field in error, e.g. "City: " followed
			' by the message and a line break. The result is empty only when no field has an
			' error, which IsValid relies on.
			Dim errorText As New StringBuilder
			For Each propertyName As String In _errors.Keys
				errorText.AppendLine(String.Format("{0}: {1}", propertyName, _errors(propertyName)))
			Next
			Return errorText.ToString
		End Get
	End Property

	Private Sub ClearError(ByVal propertyName As String)
		If _errors.ContainsKey(propertyName) Then
			_errors.Remove(propertyName)
		End If
	End Sub

	Private Sub ClearErrors()
		_errors.Clear()
	End Sub

	''' <summary>
	''' A null or empty message removes the field's error instead of storing a blank one.
	''' </summary>
	Protected Friend Sub SetError(ByVal propertyName As String, ByVal message As String)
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

#Region " Constructors "
	''' <summary>
	''' The collections must exist before a subclass constructor loads the first values, since
	''' every setter writes to them.
	''' </summary>
	Protected Sub New(ByVal isDealer As Boolean)
		Me._isDealer = isDealer
		_propertiesChanged = New List(Of String)
		_errors = New Dictionary(Of String, String)
	End Sub

#End Region


	''' <summary>
	''' Copies all fields from the library contact and then marks this contact as unmodified.
	''' The first call adopts the library contact's ID. A later call with a different ID copies
	''' nothing but still empties the edit list.
	''' </summary>
	Protected Sub SetFromContactInfo(ByVal kContact As Valvivio.ApplicationContact)
		If _id.Equals(Guid.Empty) Then _id = kContact.ID

		If _id.Equals(kContact.ID) Then
			'-- Don't care about changes or validation errors.
			Dim originalRegStatus As Boolean = _isRegistered
			' Cleared so the dealer lock in the setters does not throw while loading. It is
			' restored below so the comparison with the library value still sees the old
			' status.
			_isRegistered = False
			Name = kContact.Name
			Address = kContact.Address
			City = kContact.City
			Province = kContact.Province
			PostalCode = kContact.PostalCode
			Country = kContact.Country
			ContactName = kContact.ContactName
			EmailAddress = kContact.EmailAddress
			PhoneNumber = kContact.PhoneNumber
			WebSite = kContact.WebSite
			_isRegistered = originalRegStatus
			' The event is raised only when the status actually differs.
			If _isRegistered <> kContact.IsRegistered Then
				_isRegistered = kContact.IsRegistered
				RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsRegistered"))
			End If
		End If
		' Loading through the setters recorded every differing field as an edit, so the list
		' is emptied here.
		If WasModified Then
			_propertiesChanged.Clear()
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
		End If
	End Sub

	''' <summary>
	''' Works like SetFromContactInfo, but fields the user has edited keep their local values.
	''' </summary>
	Protected Sub RefreshContactInfo(ByVal kContact As Valvivio.ApplicationContact)
		'-- Only refresh properties that have not changed.
		If _id.Equals(kContact.ID) Then
			Dim originalRegStatus As Boolean = _isRegistered
			' Cleared so the dealer lock in the setters does not throw while the stored values
			' are taken, as in SetFromContactInfo. It is restored before the comparison below.
			_isRegistered = False
			If Not _propertiesChanged.Contains("Name") Then
				Name = kContact.Name
				' The setter has just recorded the refreshed value as an edit. Removing it
				' keeps only user edits in the list.
				If _propertiesChanged.Contains("Name") Then
					_propertiesChanged.Remove("Name")
				End If
			End If
			If Not _propertiesChanged.Contains("Address") Then
				Address = kContact.Address
				If _propertiesChanged.Contains("Address") Then
					_propertiesChanged.Remove("Address")
				End If
			End If
			If Not _propertiesChanged.Contains("City") Then
				City = kContact.City
				If _propertiesChanged.Contains("City") Then
					_propertiesChanged.Remove("City")
				End If
			End If
			If Not _propertiesChanged.Contains("Province") Then
				Province = kContact.Province
				If _propertiesChanged.Contains("Province") Then
					_propertiesChanged.Remove("Province")
				End If
			End If
			If Not _propertiesChanged.Contains("PostalCode") Then
				PostalCode = kContact.PostalCode
				If _propertiesChanged.Contains("PostalCode") Then
					_propertiesChanged.Remove("PostalCode")
				End If
			End If
			If Not _propertiesChanged.Contains("Country") Then
				Country = kContact.Country
				If _propertiesChanged.Contains("Country") Then
					_propertiesChanged.Remove("Country")
				End If
			End If
			If Not _propertiesChanged.Contains("ContactName") Then
				ContactName = kContact.ContactName
				If _propertiesChanged.Contains("ContactName") Then
					_propertiesChanged.Remove("ContactName")
				End If
			End If
			If Not _propertiesChanged.Contains("EmailAddress") Then
				EmailAddress = kContact.EmailAddress
				If _propertiesChanged.Contains("EmailAddress") Then
					_propertiesChanged.Remove("EmailAddress")
				End If
			End If
			If Not _propertiesChanged.Contains("PhoneNumber") Then
				PhoneNumber = kContact.PhoneNumber
				If _propertiesChanged.Contains("PhoneNumber") Then
					_propertiesChanged.Remove("PhoneNumber")
				End If
			End If
			If Not _propertiesChanged.Contains("WebSite") Then
				WebSite = kContact.WebSite
				If _propertiesChanged.Contains("WebSite") Then
					_propertiesChanged.Remove("WebSite")
				End If
			End If
			_isRegistered = originalRegStatus
			If _isRegistered <> kContact.IsRegistered Then
				_isRegistered = kContact.IsRegistered
				RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsRegistered"))
			End If
			' Raised even when nothing changed, since fields may have been dropped from the
			' edit list.
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
		End If
	End Sub

	''' <summary>
	''' Writes the local values onto the library contact. Each field has its own Try, so one
	''' rejected value does not stop the rest, and the failure becomes that field's error. Other
	''' exception types propagate. Existing errors are not cleared here.
	''' </summary>
	Protected Sub ApplyToContact(ByVal kContact As Valvivio.ApplicationContact)
		If _id.Equals(kContact.ID) Then
			Try
				' For a registered dealer the locked fields are skipped, leaving the library
				' values as they are.
				If Not _isDealer OrElse Not IsRegistered Then kContact.Name = Name
			Catch kex As Valvivio.ValvivioValidationException
				SetError("Name", kex.Message)
			Catch vex As DA.ValidationException
				SetError("Name", vex.Message)
			End Try

			Try
				If Not _isDealer OrElse Not IsRegistered Then kContact.Address = Address
			Catch kex As Valvivio.ValvivioValidationException
				SetError("Address", kex.Message)
			Catch vex As DA.ValidationException
				SetError("Address", vex.Message)
			End Try

			Try
				If Not _isDealer OrElse Not IsRegistered Then kContact.City = City
			Catch kex As Valvivio.ValvivioValidationException
				SetError("City", kex.Message)
			Catch vex As DA.ValidationException
				SetError("City", vex.Message)
			End Try

			Try
				If Not _isDealer OrElse Not IsRegistered Then kContact.Province = Province
			Catch kex As Valvivio.ValvivioValidationException
				SetError("Province", kex.Message)
			Catch vex As DA.ValidationException
				SetError("Province", vex.Message)
			End Try

			Try
				If Not _isDealer OrElse Not IsRegistered Then kContact.PostalCode = PostalCode
			Catch kex As Valvivio.ValvivioValidationException
				SetError("PostalCode", kex.Message)
			Catch vex As DA.ValidationException
				SetError("PostalCode", vex.Message)
			End Try

			Try
				If Not _isDealer OrElse Not IsRegistered Then kContact.Country = Country
			Catch kex As Valvivio.ValvivioValidationException
				SetError("Country", kex.Message)
			Catch vex As DA.ValidationException
				SetError("Country", vex.Message)
			End Try

			Try
				kContact.ContactName = ContactName
			Catch kex As Valvivio.ValvivioValidationException
				SetError("ContactName", kex.Message)
			Catch vex As DA.ValidationException
				SetError("ContactName", vex.Message)
			End Try

			Try
				kContact.EmailAddress = EmailAddress
			Catch kex As Valvivio.ValvivioValidationException
				SetError("EmailAddress", kex.Message)
			Catch vex As DA.ValidationException
				SetError("EmailAddress", vex.Message)
			End Try

			Try
				kContact.PhoneNumber = PhoneNumber
			Catch kex As Valvivio.ValvivioValidationException
				SetError("PhoneNumber", kex.Message)
			Catch vex As DA.ValidationException
				SetError("PhoneNumber", vex.Message)
			End Try

			Try
				kContact.WebSite = WebSite
			Catch kex As Valvivio.ValvivioValidationException
				SetError("WebSite", kex.Message)
			Catch vex As DA.ValidationException
				SetError("WebSite", vex.Message)
			End Try
		End If
	End Sub

	''' <summary>
	''' Notifies the property first and WasModified second, on every call, even when the name
	''' was already listed.
	''' </summary>
	Private Sub AddPropertyChange(ByVal propertyName As String)
		If Not _propertiesChanged.Contains(propertyName) Then _propertiesChanged.Add(propertyName)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
	End Sub

	Public Overloads Function Equals(ByVal other As Guid) As Boolean Implements System.IEquatable(Of Guid).Equals
		Return _id.Equals(other)
	End Function

	Public Overloads Function Equals(ByVal other As AuroraContact) As Boolean Implements System.IEquatable(Of AuroraContact).Equals
		' Compares IDs only, so two contacts whose ID is still Guid.Empty compare equal.
		Return other IsNot Nothing AndAlso Equals(Me._id, other._id)
	End Function

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class	'AuroraContact
