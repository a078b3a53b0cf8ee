Imports Valvivio.Enums

''' <summary>
''' Credential calls by ID, without loading the person: create, clone, update, delete, the
''' groups and temporary settings at a site, lookups and new PINs.
''' </summary>
Public NotInheritable Class CredentialList

    ''' <summary>
    ''' The constructor is private, so the class is never instantiated and is used only through its
    ''' shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>The number as the SDK writes it: "NUMBER", or "BATCH-NUMBER" in upper case with a batch.</summary>
    Friend Shared Function JoinNumber(cardNumber As String, batchNumber As String) As String
        ' An empty or missing batch returns the card number unchanged, keeping its case. With a
        ' batch, both parts are upper-cased: ("ab12", "") gives "ab12", while ("ab12", "x9") gives
        ' "X9-AB12". Saving and lookup both build numbers here, so they match.
        If String.IsNullOrEmpty(batchNumber) Then Return cardNumber
        Return String.Format("{0}-{1}", batchNumber.ToUpper(), cardNumber.ToUpper())
    End Function

    ''' <summary>
    ''' Every ID-based call goes through here. An unknown ID becomes an ArgumentException naming
    ''' credentialID, so callers never handle Nothing.
    ''' </summary>
    Private Shared Function Load(credentialID As Guid) As Credential
        Dim credential = Valvivio.Credential.GetCredential(credentialID)
        If credential Is Nothing Then Throw New ArgumentException("No credential has the ID " & credentialID.ToString() & ".", NameOf(credentialID))
        Return credential
    End Function

    Public Shared Function CreateDirect(personID As Guid, credentialType As CredentialType, cardNumber As String, batchNumber As String, PIN As Integer,
                                        credentialDescription As String, credentialActive As Boolean, keySiteAssignments As Dictionary(Of Site, List(Of Group))) As Guid
        ' The stored number comes from JoinNumber, which is the same form GetCredentialID searches
        ' for.
        Dim credential As New Credential(Nothing, personID, credentialType, JoinNumber(cardNumber, batchNumber))
        credential.PINNumber = PIN
        credential.Description = credentialDescription
        credential.IsActive = credentialActive
        ' A Nothing dictionary leaves the credential without sites. Groups are checked before
        ' adding, so a group repeated in a list is added once.
        If keySiteAssignments IsNot Nothing Then
            For Each assignment In keySiteAssignments
                Dim settings = credential.AddToSite(assignment.Key)
                For Each grp In assignment.Value
                    If Not settings.AssignedGroups.Contains(grp) Then settings.AssignedGroups.Add(grp)
                Next
            Next
        End If
        ' Nothing reaches the database until Save. The ID is read afterwards.
        credential.Save()
        Return credential.ID
    End Function

    Public Shared Function CloneDirect(personID As Guid, credentialIDToClone As Guid, credentialType As CredentialType, cardNumber As String, batchNumber As String,
                                       PIN As Integer, credentialDescription As String, credentialActive As Boolean) As Guid
        ' The original is loaded first, so an unknown ID throws before the clone is built. Only
        ' its per-site settings are copied; the number, PIN, description and active flag come from
        ' the arguments.
        Dim original = Load(credentialIDToClone)
        Dim clone As New Credential(Nothing, personID, credentialType, JoinNumber(cardNumber, batchNumber))
        clone.PINNumber = PIN
        clone.Description = credentialDescription
        clone.IsActive = credentialActive
        For Each settings In original.SettingsBySite
            ' AddToSite creates the clone's settings for the same site, and CopyTo then fills in
            ' the groups and temporary values.
            settings.CopyTo(clone.AddToSite(settings.Site))
        Next
        clone.Save()
        Return clone.ID
    End Function

    ''' <summary>Sets the named properties of the credential (CardNumber, PINNumber, Description, IsActive, Type).</summary>
    Public Shared Sub UpdateDirect(credentialID As Guid, properties As Dictionary(Of String, Object))
        Dim credential = Load(credentialID)
        For Each prop In properties
            ' CallCallByName with CallType.Let sets the property named by the key through late
            ' binding. An unknown name or a value of the wrong type throws here, before Save, so
            ' nothing is written.
            CallByName(credential, prop.Key, CallType.Let, prop.Value)
        Next
        credential.Save()
    End Sub

    Public Shared Sub DeleteDirect(credentialID As Guid)
        ' Load throws for an unknown ID, so deleting a missing credential raises an error rather
        ' than passing silently.
        Load(credentialID).Delete()
    End Sub

    ''' <summary>Gives the credential the site with the groups; with replaceGroups the other groups there are taken away.</summary>
    Public Shared Sub AddCredentialGroupsBySite(credentialID As Guid, theSite As Site, passGroupList As List(Of Group), replaceGroups As Boolean)
        Dim credential = Load(credentialID)
        Dim settings = credential.AddToSite(theSite)
        If replaceGroups Then
            ' ToList takes a snapshot, because removing from the collection while enumerating it
            ' would throw. Example: assigned {A,B,C}, list {B,D}, replace: A and C go, then D is
            ' added, giving {B,D}. Without replace the result is {A,B,C,D}.
            For Each grp In settings.AssignedGroups.ToList()
                If Not passGroupList.Contains(grp) Then settings.AssignedGroups.Remove(grp)
            Next
        End If
        For Each grp In passGroupList
            If Not settings.AssignedGroups.Contains(grp) Then settings.AssignedGroups.Add(grp)
        Next
        credential.Save()
    End Sub

    ''' <summary>Takes the groups away at the site; with no group left, the credential leaves the site.</summary>
    Public Shared Sub RemoveCredentialGroupsBySite(credentialID As Guid, theSite As Site, passGroupList As List(Of Group))
        Dim credential = Load(credentialID)
        Dim settings = credential.GetSettingsForSite(theSite)
        ' A credential that is not at the site is left as it is and not saved.
        If settings Is Nothing Then Return
        For Each grp In passGroupList
            settings.AssignedGroups.Remove(grp)
        Next
        ' Groups that were not assigned are simply skipped by Remove. Once the last group is gone,
        ' the site assignment itself is dropped.
        If settings.AssignedGroups.Count = 0 Then credential.RemoveFromSite(theSite)
        credential.Save()
    End Sub

    Public Shared Sub UpdateTemporarySettingsBySite(credentialID As Guid, theSite As Site, IsTemp As Boolean, validFrom As Date?, validTo As Date?, limitedUses As Integer?, tempGroup As Group)
        Dim credential = Load(credentialID)
        Dim settings = credential.GetSettingsForSite(theSite)
        ' Unlike removing groups, setting temporary values for a site the credential lacks is an
        ' error.
        If settings Is Nothing Then Throw New InvalidOperationException("The credential has not been given the site " & theSite.Name & ".")
        ' All five values are overwritten together. A Nothing argument clears the earlier value,
        ' so passing validTo as Nothing removes the end date.
        settings.IsTemporary = IsTemp
        settings.ValidFrom = validFrom
        settings.ValidTo = validTo
        settings.LimitedUses = limitedUses
        settings.TemporaryGroup = tempGroup
        credential.Save()
    End Sub

    ''' <summary>The credential of the type with the number (and batch), or Guid.Empty.</summary>
    Public Shared Function GetCredentialID(credentialType As CredentialType, credentialNumber As String, batchNumber As String) As Guid
        ' Scalar gives Nothing when no row matches, which becomes Guid.Empty.
        Dim id = Db.Scalar("SELECT id FROM credential WHERE type = @p0 AND card_number = @p1", credentialType, JoinNumber(credentialNumber, batchNumber))
        Return If(id Is Nothing, Guid.Empty, CType(id, Guid))
    End Function

    Public Shared Function GetCredentialIDs(personID As Guid) As List(Of Guid)
        ' IDs come back in card-number order. A person with no credentials gives an empty list.
        Return (From r As DataRow In Db.Table("SELECT id FROM credential WHERE person_id = @p0 ORDER BY card_number", personID).Rows Select CType(r(0), Guid)).ToList()
    End Function

    Public Shared Function GetAssignedSites(credentialID As Guid) As List(Of Guid)
        Return (From r As DataRow In Db.Table("SELECT site_id FROM credential_site WHERE credential_id = @p0", credentialID).Rows Select CType(r(0), Guid)).ToList()
    End Function

    Public Shared Function GetAssignedSiteGroups(credentialID As Guid, siteID As Guid) As List(Of Guid)
        ' Groups are reached through the settings row for the credential and site. If the
        ' credential was never given the site, the list is empty.
        Return (From r As DataRow In Db.Table("SELECT g.group_id FROM credential_site_group g JOIN credential_site s ON s.id = g.settings_id WHERE s.credential_id = @p0 AND s.site_id = @p1", credentialID, siteID).Rows
                Select CType(r(0), Guid)).ToList()
    End Function

    ''' <summary>The values of the named properties of the credential.</summary>
    Public Shared Function GetCredentialInformationDirect(credentialID As Guid, properties As List(Of String)) As Dictionary(Of String, Object)
        Dim credential = Load(credentialID)
        ' Each name is read by late binding, and an unknown name throws. A name listed twice makes
        ' ToDictionary throw, because the keys must be unique.
        Return properties.ToDictionary(Function(p) p, Function(p) CallByName(credential, p, CallType.Get))
    End Function

    ''' <summary>The values of the named properties of the credential's settings at the site.</summary>
    Public Shared Function GetCredentialSettingsBySiteInformationDirect(credentialID As Guid, siteID As Guid, properties As List(Of String)) As Dictionary(Of String, Object)
        ' The site is matched by ID, not by Site instance.
        Dim settings = Load(credentialID).SettingsBySite.FirstOrDefault(Function(s) s.Site.ID = siteID)
        If settings Is Nothing Then Throw New ArgumentException("The credential has no settings for the site.", NameOf(siteID))
        Return properties.ToDictionary(Function(p) p, Function(p) CallByName(settings, p, CallType.Get))
    End Function

    ''' <summary>Gives the credential a new random PIN that no other credential uses at the site, and returns it.</summary>
    Public Shared Function GenerateNewPIN(credentialID As Guid, siteID As Guid) As Integer
        Dim credential = Load(credentialID)
        ' The credential is saved before the PIN is returned, so the value returned is the stored
        ' one.
        credential.PINNumber = Valvivio.Credential.NewUnusedPIN(credentialID, {siteID})
        credential.Save()
        Return credential.PINNumber
    End Function

End Class
