''' <summary>
''' Represents the software dealer database information.
''' </summary>
''' <remarks>This is the dealer contact information for the software distribution,
''' and NOT the dealer of the lock combinations.</remarks>
Public Class AuroraDealerContact
	Inherits AuroraContact

	''' <exclude />
	Friend Sub New()
		MyBase.New(True)
		' Loads the software dealer's values, so the new object starts unmodified.
		SetFromContactInfo(Valvivio.SoftwareRegistration.DealerContact)
	End Sub
	Public Overloads Overrides Sub Undo()
		SetFromContactInfo(Valvivio.SoftwareRegistration.DealerContact)
	End Sub
	Public Overrides Sub Refresh()
		Refresh(False)
	End Sub
	Public Overrides Sub Refresh(ByVal keepChanges As Boolean)
		' The library contact is refreshed first so the copy below reads the current stored
		' values.
		Valvivio.SoftwareRegistration.DealerContact.Refresh(keepChanges)
		If Not keepChanges Then
			SetFromContactInfo(Valvivio.SoftwareRegistration.DealerContact)
		Else
			RefreshContactInfo(Valvivio.SoftwareRegistration.DealerContact)
		End If
	End Sub

	''' <summary>
	''' Used to identify problems with contact information.
	''' </summary>
	''' <remarks>When this method is called the <see cref="IDataErrorInfo"/> implementation is updated with the contact errors.</remarks>
	Public Sub Validate()
		Dim vErrors As New List(Of Valvivio.ValvivioValidationError)
		' The local values are applied, checked and then rejected, leaving the shared dealer
		' contact without them. Fields locked by registration are not applied, so they are
		' checked with their stored values.
		ApplyToContact(Valvivio.SoftwareRegistration.DealerContact)
		Valvivio.SoftwareRegistration.DealerContact.Validate(vErrors)
		Valvivio.SoftwareRegistration.DealerContact.RejectChanges()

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
		' Runs Validate, so this also updates the per-field errors.
		Validate()
		Return String.IsNullOrEmpty([Error])
	End Function

	Protected Friend Sub ApplyChanges()
		' Unlike Validate, the applied values are not rejected here.
		ApplyToContact(Valvivio.SoftwareRegistration.DealerContact)
	End Sub

End Class	'AuroraDealerContact
