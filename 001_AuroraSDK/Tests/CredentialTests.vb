Imports System.Security.Cryptography
Imports System.Text
Imports AuroraSDK.Enums

''' <summary>
''' Integration tests of credentials, each driven through the wrapper objects and checked against
''' the store through Db and the static *Direct calls.
''' </summary>
Public Class CredentialTests

    ''' <summary>
    ''' One generator is shared by every test, so each call to Number draws from the same sequence.
    ''' </summary>
    Private Shared ReadOnly Rnd As New Random()

    Private Shared Function Number() As String
        ' Next excludes its upper bound, so this yields nine-digit strings from 100000000 to
        ' 999999998. They serve as card numbers, which must not repeat within a credential type
        ' (see CardNumberIsUniquePerCredentialType).
        Return Rnd.Next(100000000, 999999999).ToString()
    End Function

    ''' <summary>
    ''' Creates and saves a person with a generated first name. The email may stay Nothing, which
    ''' the mobile test uses to reach the no-email refusal.
    ''' </summary>
    Private Shared Function NewPerson(Optional email As String = Nothing) As AuroraPerson
        Dim person = AuroraPerson.CreatePerson(NewName("Cred"), "Holder")
        person.Email = email
        ' The person is saved here so that callers get a stored ID, as CreateCredentialDirect
        ' needs when given NewPerson().ID.
        person.Save()
        Return person
    End Function

    ''' <summary>A new site with two groups; the Master user, who sees every site, is logged in.</summary>
    Private Shared Function SiteWithTwoGroups() As AuroraSite
        ' The groups are inserted straight into access_group with numbers 1 and 2, before any
        ' login lists the site.
        Dim siteId = CreateSite(NewName("CredSite"))
        For n = 1 To 2
            Db.Execute("INSERT INTO access_group (id, site_id, number, name, active, last_update) VALUES (@p0, @p1, @p2, @p3, true, clock_timestamp())", Guid.NewGuid(), siteId, n, "Group " & n)
        Next
        ' The login comes after the inserts, so the wrapper that is returned reads both group
        ' rows.
        Return LoginAs().Sites.First(Function(s) s.ID = siteId)
    End Function

    ''' <summary>A mobile credential file for the key: AES key and IV under RSA-OAEP, then the entries under AES.</summary>
    Private Shared Function MobileFile(key As RSACryptoServiceProvider, entries As String) As Byte()
        ' Each file gets a fresh AES key and IV, so no two files share them.
        Using cipher = Aes.Create()
            ' The key and the IV are joined and encrypted in one RSA block with OAEP padding (the
            ' True flag). With the 2048-bit key of the mobile test, this head is always 256 bytes.
            Dim head = key.Encrypt(cipher.Key.Concat(cipher.IV).ToArray(), True)
            Dim bytes = Encoding.UTF8.GetBytes(entries)
            ' The layout is the RSA head followed by the AES-CBC ciphertext of the UTF-8 entries.
            ' For example, a 9-digit number, a tab and a 14-character key make 24 bytes, which
            ' PKCS7 padding turns into 32.
            Return head.Concat(cipher.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length)).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub CardBatchAndCloneAreSavedAndReadBack()
        LoginAs()
        Dim person = NewPerson()
        ' A plain card, then a batch credential with batch code "ab", then a clone of the card
        ' under another type; all three belong to the person.
        Dim card = person.AddCredential(CredentialType.Standard26, Number())
        Dim batch = person.AddCredential(CredentialType.Standard26, "ab", "c" & Number())
        Dim clone = card.AddClone(CredentialType.H10304, Number())
        person.Save()
        ' The store is read back only after person.Save, so the clone counts as the person's third
        ' credential.
        Dim ids = AuroraCredential.GetPersonCredentialsDirect(person.ID)
        Assert.Equal(3, ids.Count)
        Assert.Contains(clone.ID, ids)
        ' The stored card number carries the batch code upper-cased and joined with a hyphen
        ' ("AB-c…"). The lookup below finds it only when given the batch "AB".
        Assert.Equal("AB-" & batch.CardNumber, AuroraCredential.GetCredentialInformationDirect(batch.ID, New List(Of String) From {"CardNumber"})("CardNumber"))
        Assert.Equal(batch.ID, AuroraCredential.FindCredentialByNumber(CredentialType.Standard26, batch.CardNumber, "AB"))
    End Sub

    <Fact>
    Public Sub SiteWithTwoGroupsAndTemporaryValidityThenRemoved()
        Dim site = SiteWithTwoGroups()
        Dim person = NewPerson()
        Dim cred = person.AddCredential(CredentialType.Standard26, Number())
        ' AddToSite returns the per-site settings object, which then holds the groups and the
        ' validity window.
        Dim settings = cred.AddToSite(site)
        For Each grp In site.Groups
            settings.AddToGroup(grp)
        Next
        settings.IsTemporary = True
        settings.ValidFrom = Date.Today
        settings.ValidTo = Date.Today.AddDays(7)
        person.Save()
        ' Both groups of the site reached the store.
        Assert.Equal(2, AuroraCredential.GetAssignedSiteGroups(cred.ID, site).Count)
        Dim info = AuroraCredentialSettingsBySite.GetCredentialSiteSettingsInformationDirect(cred.ID, site.ID, New List(Of String) From {"IsTemporary", "ValidTo"})
        Assert.True(CBool(info("IsTemporary")))
        Assert.Equal(Date.Today.AddDays(7), CDate(info("ValidTo")))
        ' Undo brings back a stored end date and no limit, from and to no value.
        settings.LimitedUses = 3
        settings.ValidTo = Nothing
        ' Undo on the credential reaches its site settings: LimitedUses, set after the save, goes
        ' back to Nothing, and ValidTo returns to the saved today+7.
        cred.Undo()
        Assert.Null(settings.LimitedUses)
        Assert.Equal(Date.Today.AddDays(7), settings.ValidTo.Value)
        ' A view failing on a recorded error leaves the user on the thread.
        Dim held = cred.SettingsBySite.Single()
        held.LimitedUses = -1
        Dim fails = ViewFailsOn("LimitedUses")
        AddHandler held.PropertyChanged, fails
        FailsAndLeavesTheUser(Function() held.HasErrors)
        ' The failing handler is detached so that later changes in this test do not raise it.
        RemoveHandler held.PropertyChanged, fails
        ' Undo drops the refused -1 before the next save.
        cred.Undo()
        ' The stored temporary group moves from one group to another.
        settings.TemporaryGroup = site.Groups(0)
        person.Save()
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' The private _credentialSettings and the group behind site.Groups(1) (through the
        ' non-public GetGroup) are reached by reflection, so the stored object is changed without
        ' passing through the wrapper.
        Dim stored = CType(GetType(AuroraCredentialSettingsBySite).GetField("_credentialSettings", flags).GetValue(settings), Valvivio.CredentialSettingsBySite)
        stored.TemporaryGroup = CType(GetType(AuroraGroup).GetMethod("GetGroup", flags).Invoke(site.Groups(1), Nothing), Valvivio.Group)
        ' The wrapper reports the new group at once, with no refresh.
        Assert.Equal(site.Groups(1).ID, settings.TemporaryGroup.ID)
        ' RejectChanges returns the stored object to its saved state, so no later save carries
        ' this change.
        stored.RejectChanges()
        ' Another user adds a group to the site and gives it to the credential; after a refresh
        ' a group taken away here can be given back.
        Dim added = Guid.NewGuid()
        ' The third group and a link row for each of the credential's credential_site rows are
        ' written behind the SDK, as another user would.
        Db.Execute("INSERT INTO access_group (id, site_id, number, name, active, last_update) VALUES (@p0, @p1, 3, 'Group 3', true, clock_timestamp())", added, site.ID)
        Db.Execute("INSERT INTO credential_site_group (settings_id, group_id) SELECT id, @p1 FROM credential_site WHERE credential_id = @p0", cred.ID, added)
        ' The site's groups are refreshed before the person, so the third group has a wrapper. The
        ' settings are then fetched again instead of reusing held.
        site.RefreshGroups()
        person.Refresh()
        held = cred.SettingsBySite.Single()
        ' Two saved groups plus the inserted one make 3.
        Assert.Equal(3, held.AssignedGroups.Count)
        held.RemoveGroup(site.Groups(1))
        ' A group removed and given back within one unsaved session ends up assigned.
        held.AddToGroup(site.Groups(1))
        Assert.Contains(site.Groups(1), held.AssignedGroups)
        ' A user who sees only one of the credential's sites can undo it.
        Dim other = CreateSite(NewName("CredSite"))
        ' A fresh login supplies the second site, because the site was created after the earlier
        ' login.
        Assert.NotNull(cred.AddToSite(LoginAs().Sites.First(Function(x) x.ID = other)))
        person.Save()
        Dim userName = NewName("credUser")
        ' This user has no roles and is enrolled only at the first site.
        CreateUser(userName, "pw", {}, site.ID)
        LoginAs(userName, "pw")
        ' Found through a search under that login, the credential lists only the site this user
        ' can see.
        Dim seen = AuroraPerson.FindPeople(New AuroraPersonSearchCriteria With {.Surname = person.Surname}).Single(Function(x) x.ID = person.ID).Credentials.Single()
        Assert.Single(seen.SettingsBySite)
        seen.Undo()
        ' Undo neither brings back the hidden site's settings nor drops the visible one.
        Assert.Single(seen.SettingsBySite)
        LoginAs()
        ' Back as Master, removing the first site and saving leaves only the second site's ID.
        Assert.True(cred.RemoveFromSite(site))
        person.Save()
        Assert.Equal({other}, AuroraCredential.GetAssignedSiteIDs(cred.ID))
    End Sub

    <Fact>
    Public Sub PinAndDescriptionAreChangedUndoneAndDeleted()
        LoginAs()
        Dim person = NewPerson()
        Dim cred = person.AddCredential(CredentialType.Standard26, Number())
        cred.Description = "New"
        ' An Undo before the first save leaves nothing pending, so the save stores the credential
        ' as created.
        cred.Undo()
        person.Save()
        ' The PIN read after saving is the stored one, and the Undos below must restore it.
        Dim pin = cred.PINNumber
        cred.PINNumber = "4321"
        cred.Description = "Lobby"
        cred.Undo()
        Assert.Equal(pin, cred.PINNumber)
        ' The undone description reads back as an empty string, not Nothing.
        Assert.Equal("", cred.Description)
        ' A PIN with letters is refused; Undo clears both the value and its error (see the
        ' HasErrors check).
        cred.PINNumber = "12ab"
        cred.Undo()
        Assert.Equal(pin, cred.PINNumber)
        Assert.False(cred.HasErrors)
        ' While a refused PIN waits, a description and state stored meanwhile show after a
        ' refresh that keeps it.
        cred.PINNumber = "12ab"
        ' The description and the active flag are changed directly in the store while the refused
        ' PIN is still pending on the wrapper.
        AuroraCredential.UpdateCredentialDirect(cred.ID, New Dictionary(Of String, Object) From {{"Description", "Stored"}, {"IsActive", False}})
        person.Refresh(True)
        Assert.Equal("Stored", cred.Description)
        Assert.False(cred.IsActive)
        ' The indexer gives the error text for a property; it is non-empty because "12ab" is still
        ' pending.
        Assert.NotEmpty(cred("PINNumber"))
        cred.Undo()
        cred.PINNumber = "4321"
        cred.Description = "Lobby"
        person.Save()
        Dim info = AuroraCredential.GetCredentialInformationDirect(cred.ID, New List(Of String) From {"PINNumber", "Description"})
        ' The PIN is stored as a number, so it is read back with CInt.
        Assert.Equal(4321, CInt(info("PINNumber")))
        Assert.Equal("Lobby", info("Description"))
        ' Delete takes effect at once on the person's list after a Refresh(True), but the store
        ' loses the credential only at person.Save.
        cred.Delete()
        person.Refresh(True)
        Assert.Empty(person.Credentials)
        person.Save()
        Assert.Empty(AuroraCredential.GetPersonCredentialsDirect(person.ID))
    End Sub

    <Fact>
    Public Sub MobileCredentialFromFileIsMailedToItsHolder()
        Dim key As New RSACryptoServiceProvider(2048)
        ' The key is stored as XML with its private parameters (True) in row 1, replacing any
        ' earlier key, so that the file built below can be opened.
        Db.Execute("INSERT INTO rsa_key (id, key_xml) VALUES (1, @p0) ON CONFLICT (id) DO UPDATE SET key_xml = excluded.key_xml", key.ToXmlString(True))
        ' "rk" plus 12 hex digits of a GUID gives a 14-character registration key.
        Dim regKey = "rk" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), NewName("mails"))
        Using sink As New MailSink.SmtpSink(folder)
            ' SMTP settings row 1 is pointed at the local sink's port, so the mail ends up as a
            ' file in the folder.
            Db.Execute("UPDATE smtp_settings SET host = '127.0.0.1', port = @p0 WHERE id = 1", sink.Port)
            Dim user = LoginAs()
            Dim person = NewPerson(NewName("holder") & "@example.com")
            Dim file = MobileFile(key, Number() & vbTab & regKey)
            Dim cred = person.AddCredential(CredentialType.MobileBLE, file)
            person.Save()
            ' The registration key is read from the second tab-separated field of the decrypted
            ' entries.
            Assert.Equal(regKey, cred.RegistrationKey)
            cred.SendMobileCredential()
            ' Exactly one message was written, and it contains the key in upper case.
            Assert.Contains(regKey.ToUpper(), IO.File.ReadAllText(Assert.Single(sink.Messages)))

            Dim noMail = NewPerson()
            Dim other = noMail.AddCredential(CredentialType.MobileBLE, MobileFile(key, Number() & vbTab & regKey & "x"))
            noMail.Save()
            Dim ex = Assert.Throws(Of Exception)(Sub() other.SendMobileCredential())
            Assert.Equal(Valvivio.Utils.GetResource("MobileBLENoEmail"), ex.Message)
            Assert.Same(user, Threading.Thread.CurrentPrincipal)
            ' A send refused for the address leaves the user on the thread too.
            Dim typo = NewPerson("ann," & NewName("holder") & "@example.com")
            Dim typoCred = typo.AddCredential(CredentialType.MobileBLE, MobileFile(key, Number() & vbTab & regKey & "y"))
            typo.Save()
            Assert.ThrowsAny(Of Exception)(Sub() typoCred.SendMobileCredential())
            Assert.Same(user, Threading.Thread.CurrentPrincipal)
            ' Three bytes cannot even hold the 256-byte RSA head.
            Assert.Throws(Of ArgumentException)(Sub() person.AddCredential(CredentialType.MobileBLE, New Byte() {1, 2, 3}))
            Assert.Same(user, Threading.Thread.CurrentPrincipal)
            Assert.Throws(Of ArgumentException)(Sub() person.AddCredential(CredentialType.MobileBLE, file))
            Assert.Same(user, Threading.Thread.CurrentPrincipal)
        End Using
        ' The mail folder is deleted only after the sink is disposed.
        IO.Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub ByIdCallsAndLookupsGiveBackWhatWasCreated()
        Dim site = SiteWithTwoGroups()
        Dim groups = site.Groups.ToList()
        Dim personId = NewPerson().ID
        Dim card = Number()
        ' The credential is created directly, already assigned to the site with only the first
        ' group.
        Dim id = AuroraCredential.CreateCredentialDirect(personId, CredentialType.Standard26, card, "", 123, "Direct", True,
                     New Dictionary(Of AuroraSite, List(Of AuroraGroup)) From {{site, New List(Of AuroraGroup) From {groups(0)}}})
        Assert.Equal(id, AuroraCredential.FindCredentialByNumber(CredentialType.Standard26, card))
        ' The clone takes over the original's site assignment.
        Dim cloneId = AuroraCredential.CreateClonedCredentialDirect(personId, id, CredentialType.H10304, Number(), "")
        Assert.Equal(site.ID, AuroraCredential.GetAssignedSiteIDs(cloneId).Single())

        ' Adds the second group together with a one-day temporary window and 5 limited uses.
        AuroraCredential.AddGroupsAndTemporarySettingsBySite(id, site, New List(Of AuroraGroup) From {groups(1)}, True, Date.Today, Date.Today.AddDays(1), 5)
        Assert.Equal(2, AuroraCredential.GetAssignedSiteGroups(id, site).Count)
        Assert.Equal(5, CInt(AuroraCredentialSettingsBySite.GetCredentialSiteSettingsInformationDirect(id, site.ID, New List(Of String) From {"LimitedUses"})("LimitedUses")))
        AuroraCredential.UpdateCredentialDirect(id, New Dictionary(Of String, Object) From {{"Description", "Changed"}})
        ' GenerateNewPIN returns the new PIN, and the store holds that same value.
        Dim pin = AuroraCredential.GenerateNewPIN(id, site)
        Dim info = AuroraCredential.GetCredentialInformationDirect(id, New List(Of String) From {"Description", "PINNumber"})
        Assert.Equal("Changed", info("Description"))
        Assert.Equal(pin, CInt(info("PINNumber")))
        Assert.Equal(site.ID, AuroraCredential.GetAssignedSites(id).Single().ID)

        AuroraCredential.RemoveCredentialFromSite(id, site)
        Assert.Empty(AuroraCredential.GetAssignedSiteIDs(id))
        AuroraCredential.DeleteCredentialDirect(id)
        ' Once the credential is deleted, the lookup reports Guid.Empty rather than throwing.
        Assert.Equal(Guid.Empty, AuroraCredential.FindCredentialByNumber(CredentialType.Standard26, card))
    End Sub

    <Fact>
    Public Sub CardNumberIsUniquePerCredentialType()
        LoginAs()
        Dim card = Number()
        Dim first = NewPerson()
        first.AddCredential(CredentialType.Standard26, card)
        first.Save()
        Dim second = NewPerson()
        Dim same = second.AddCredential(CredentialType.Standard26, card)
        ' The duplicate is refused at save time, and the error is recorded under CredentialNumber
        ' on the new credential.
        Assert.Throws(Of ValidationException)(Sub() second.Save())
        Assert.NotEmpty(same("CredentialNumber"))
        ' Corrected on the credential, the number is shown and its error is gone.
        Dim corrected = Number()
        ' The card number is set on the private inner credential by reflection. The wrapper shows
        ' the new number and drops the duplicate error without any call of its own.
        CType(GetType(AuroraCredential).GetField("_credential", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(same), Valvivio.Credential).CardNumber = corrected
        Assert.Equal(corrected, same.CardNumber)
        Assert.Empty(same("CredentialNumber"))
        same.Delete()
        ' The same number is accepted under another credential type.
        second.AddCredential(CredentialType.H10304, card)
        second.Save()
        Assert.NotEqual(Guid.Empty, AuroraCredential.FindCredentialByNumber(CredentialType.H10304, card))
    End Sub

    <Fact>
    Public Sub PinLengthFollowsTheExtendedPinSetting()
        LoginAs()
        ' The application-wide settings object is changed in place; the Finally block's
        ' RejectChanges restores it so that other tests see the stored value.
        Dim settings = Valvivio.ApplicationSettings.AppSettings
        Dim cred = NewPerson().AddCredential(CredentialType.Standard26, Number())
        Try
            settings.ExtendedPin = False
            cred.PINNumber = "123456"
            ' Six digits are refused while ExtendedPin is off and accepted once it is on. Seven
            ' digits are refused even then.
            Assert.True(cred.HasErrors)
            settings.ExtendedPin = True
            cred.PINNumber = "123456"
            Assert.False(cred.HasErrors)
            ' A view failing on the recorded error leaves the user on the thread.
            cred.PINNumber = "1234567"
            AddHandler cred.PropertyChanged, ViewFailsOn("PINNumber")
            FailsAndLeavesTheUser(Function() cred.HasErrors)
        Finally
            settings.RejectChanges()
        End Try
    End Sub

End Class
