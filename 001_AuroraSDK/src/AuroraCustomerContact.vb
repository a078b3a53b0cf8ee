''' <summary>
''' Represents the customer registered to the database.
''' </summary>
''' <remarks></remarks>
Public Class AuroraCustomerContact
	Inherits AuroraContact

	''' <exclude />
	Friend Sub New()
		MyBase.New(False)
		' Loads the registered customer's values, so the new object starts unmodified.
		SetFromContactInfo(Valvivio.SoftwareRegistration.CustomerContact)
	End Sub
	Public Overrides Sub Undo()
		SetFromContactInfo(Valvivio.SoftwareRegistration.CustomerContact)
	End Sub
	Public Overrides Sub Refresh()
		Refresh(False)
	End Sub
	Public Overrides Sub Refresh(ByVal keepChanges As Boolean)
		' The library contact is refreshed first so the copy below reads the current stored
		' values.
		Valvivio.SoftwareRegistration.CustomerContact.Refresh(keepChanges)
		If Not keepChanges Then
			SetFromContactInfo(Valvivio.SoftwareRegistration.CustomerContact)
		Else
			RefreshContactInfo(Valvivio.SoftwareRegistration.CustomerContact)
		End If
	End Sub
	''' <summary>
	''' Used to identify problems with contact information.
	''' </summary>
	''' <remarks>When this method is called the <see cref="IDataErrorInfo"/> implementation is updated with the contact errors.</remarks>
	Public Sub Validate()
		Dim vErrors As New List(Of Valvivio.ValvivioValidationError)
		' The local values are applied, checked and then rejected, so the shared contact is
		' not left holding them. Errors from earlier calls remain unless a later edit or
		' message clears them.
		ApplyToContact(Valvivio.SoftwareRegistration.CustomerContact)
		Valvivio.SoftwareRegistration.CustomerContact.Validate(vErrors)
		Valvivio.SoftwareRegistration.CustomerContact.RejectChanges()

		If vErrors.Count > 0 Then
			For Each ver As Valvivio.ValvivioValidationError In vErrors
				' One validation error can name several properties, and each gets the same
				' message.
				For Each propertyName As String In ver.PropertyNames
					SetError(propertyName, ver.ErrorMessage)
				Next
			Next
		End If
	End Sub
	Public Function IsValid() As Boolean
		' Runs Validate, so calling this also updates the per-field errors.
		Validate()
		Return String.IsNullOrEmpty([Error])
	End Function

	Protected Friend Sub ApplyChanges()
		' Unlike Validate, the applied values are not rejected here.
		ApplyToContact(Valvivio.SoftwareRegistration.CustomerContact)
	End Sub

End Class	'AuroraCustomerContact
