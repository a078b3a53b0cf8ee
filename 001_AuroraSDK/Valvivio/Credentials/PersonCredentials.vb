Imports Valvivio.Enums

Partial Public Class Person

    Private _credentialList As PersonCredentials

    ''' <summary>The person's credentials; they are saved with the person.</summary>
    Public ReadOnly Property Credentials As PersonCredentials
        Get
            If _credentialList Is Nothing Then _credentialList = New PersonCredentials(Me)
            Return _credentialList
        End Get
    End Property

    Private Sub ValidateCredentials(errors As List(Of ValvivioValidationError))
        If _credentialList IsNot Nothing Then _credentialList.Validate(errors)
    End Sub

    ''' <summary>Writes the changed credentials and deletes the removed ones, in the person's transaction.</summary>
    Private Sub SaveCredentials(conn As NpgsqlConnection)
        If _credentialList IsNot Nothing Then _credentialList.SaveIn(conn)
    End Sub

    ''' <summary>After the person's transaction committed: what was saved is the state to return to.</summary>
    Private Sub AcceptCredentials()
        If _credentialList IsNot Nothing Then _credentialList.AcceptAll()
    End Sub

    Private Sub RejectCredentials()
        If _credentialList IsNot Nothing Then _credentialList.RejectChanges()
    End Sub

    Private Sub RefreshCredentials(keepChanges As Boolean)
        If _credentialList IsNot Nothing Then _credentialList.Refresh(keepChanges)
    End Sub

End Class

''' <summary>The credentials of one person: Create, AddClone and Remove change the list; the person's Save stores it.</summary>
Public Class PersonCredentials
    Inherits EntityList(Of Credential)

    Private ReadOnly _person As Person
    Private ReadOnly _removed As New List(Of Credential)
    Private _refreshing As Boolean

    Friend Sub New(person As Person)
        MyBase.New(Function() From r As DataRow In Db.Table("SELECT * FROM credential WHERE person_id = @p0 ORDER BY card_number", person.ID).Rows Select New Credential(r, person))
        _person = person
    End Sub

    ''' <summary>A new credential with the card number as the SDK writes it.</summary>
    Public Function Create(type As CredentialType, cardNumber As String) As Credential
        Return Create(type, cardNumber, Nothing, Nothing)
    End Function

    ''' <summary>A new credential; a batch number is joined to the card number as "BATCH-NUMBER".</summary>
    Public Function Create(type As CredentialType, cardNumber As String, batchNumber As String, registrationKey As String) As Credential
        Dim credential As New Credential(_person, _person.ID, type, CredentialList.JoinNumber(cardNumber, batchNumber))
        If registrationKey IsNot Nothing Then credential.SetRegistrationKey(registrationKey)
        If ApplicationSettings.AppSettings.AutoGeneratePIN Then credential.GeneratePIN()
        credential.MarkCreated()
        Add(credential)
        Return credential
    End Function

    ''' <summary>A copy of the credential (PIN, description, state, site settings) of the given type.</summary>
    Public Function AddClone(credential As Credential, type As CredentialType, cardNumber As String) As Credential
        Dim clone = credential.MakeClone(_person, type, cardNumber)
        clone.MarkCreated()
        Add(clone)
        Return clone
    End Function

    Protected Overrides Sub RemoveItem(index As Integer)
        If Not _refreshing AndAlso Not Me(index).IsNew Then _removed.Add(Me(index))
        MyBase.RemoveItem(index)
    End Sub

    ''' <summary>The rules of the new and changed credentials.</summary>
    Friend Sub Validate(errors As List(Of ValvivioValidationError))
        For Each credential In Me
            If credential.HasChanges Then credential.Validate(errors)
        Next
    End Sub

    Friend Sub SaveIn(conn As NpgsqlConnection)
        For Each credential In _removed
            Using cmd = Db.Command(conn, "DELETE FROM credential WHERE id = @p0", credential.ID)
                cmd.ExecuteNonQuery()
            End Using
        Next
        For Each credential In Me
            If credential.HasChanges Then credential.SaveIn(conn)
        Next
    End Sub

    Friend Sub AcceptAll()
        For Each credential In _removed
            credential.WasDeleted = True
        Next
        _removed.Clear()
        For Each credential In Me
            credential.AcceptAll()
        Next
    End Sub

    ''' <summary>Saves the list on its own (the person's Save does the same in its transaction).</summary>
    Public Overrides Sub Save()
        Dim errors As New List(Of ValvivioValidationError)
        Validate(errors)
        If errors.Count > 0 Then Throw New ValvivioValidationException(errors)
        Using conn = Db.Open(), tx = conn.BeginTransaction()
            SaveIn(conn)
            tx.Commit()
        End Using
        AcceptAll()
    End Sub

    Public Overrides Sub Refresh(keepChanges As Boolean)
        _refreshing = True
        Try
            MyBase.Refresh(keepChanges)
            ' With the changes kept, what was removed here stays removed.
            If keepChanges Then
                For Each credential In Me.Where(Function(c) _removed.Any(Function(r) r.ID = c.ID)).ToList()
                    Remove(credential)
                Next
            End If
        Finally
            _refreshing = False
        End Try
        If Not keepChanges Then _removed.Clear()
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        For Each credential In _removed
            credential.RejectChanges()
            Add(credential)
        Next
        _removed.Clear()
    End Sub

End Class
