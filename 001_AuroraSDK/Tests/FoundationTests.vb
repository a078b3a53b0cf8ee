Imports System.Reflection
Imports System.Security
Imports System.Threading

''' <summary>
''' Tests of login, passwords, site enrolment, application settings, communication servers, the
''' dealer contact, backup location and connection loss, checked against the store through Db.
''' </summary>
Public Class FoundationTests

    <Fact>
    Public Sub LoginRefusesWithoutLicenceAndWrongPassword()
        ' A Master login through AuroraUser is refused without a licence, with a message that
        ' names the SDK license. ValvivioPrincipal.Login instead returns Nothing for a wrong
        ' password.
        Dim ex = Assert.Throws(Of InvalidOperationException)(Function() AuroraUser.Login(MasterName, MasterPassword))
        Assert.Contains("SDK license", ex.Message)
        Assert.Null(ValvivioPrincipal.Login(MasterName, "wrong"))
        Dim name = NewName("roles")
        CreateUser(name, "pw", {"CanRunReports"})
        Dim user = LoginAs(name, "pw")
        ' Roles are read from what CreateUser was given: CanRunReports yes, View-FloorStatus no.
        ' Master has View-FloorStatus.
        Assert.True(user.IsInRole("CanRunReports"))
        Assert.False(user.IsInRole("View-FloorStatus"))
        Assert.True(LoginAs().IsInRole("View-FloorStatus"))
    End Sub

    <Fact>
    Public Sub PasswordChangeNeedsLicenceAndTheCurrentPassword()
        Dim name = NewName("pwd")
        CreateUser(name, "old", {})
        Dim user = LoginAs(name, "old")
        ' The wrapper refuses to change the password without a licence. The change is therefore
        ' made through ValvivioPrincipal, with that principal put on the thread first.
        Assert.Throws(Of InvalidOperationException)(Sub() user.UpdatePassword("old", "new"))
        Thread.CurrentPrincipal = ValvivioPrincipal.Login(name, "old")
        ' A wrong current password gives False and changes nothing. The right one makes only the
        ' new password work afterwards.
        Assert.False(ValvivioPrincipal.ChangeLoggedInUserPassword(name, "bad", "new"))
        Assert.True(ValvivioPrincipal.ChangeLoggedInUserPassword(name, "old", "new"))
        Assert.Null(ValvivioPrincipal.Login(name, "old"))
        Assert.NotNull(ValvivioPrincipal.Login(name, "new"))
    End Sub

    <Fact>
    Public Sub UserListsEnrolledSitesAndNarrowsCurrentSites()
        Dim a = CreateSite(NewName("siteA")), b = CreateSite(NewName("siteB"))
        CreateSite(NewName("other"))
        Dim name = NewName("sites")
        Dim userId = CreateUser(name, "pw", {}, a, b)
        Dim user = LoginAs(name, "pw")
        Assert.Equal({a, b}.OrderBy(Function(g) g), user.Sites.Select(Function(s) s.ID).OrderBy(Function(g) g))
        ' A fresh login starts with no current sites.
        Assert.Empty(user.CurrentSites)
        user.AddCurrentSite(user.Sites.First(Function(s) s.ID = b))
        Assert.Equal({b}, user.CurrentSites.Select(Function(s) s.ID))
        Dim c = CreateSite(NewName("siteC"))
        Db.Execute("INSERT INTO user_site (user_id, site_id) VALUES (@p0, @p1)", userId, c)
        ' Enrolment is changed in the store (site c added, site a removed), and RefreshUserSites
        ' picks up both changes.
        Db.Execute("DELETE FROM user_site WHERE user_id = @p0 AND site_id = @p1", userId, a)
        user.RefreshUserSites()
        Assert.Equal({b, c}.OrderBy(Function(g) g), user.Sites.Select(Function(s) s.ID).OrderBy(Function(g) g))
        Dim all = LoginAs(name, "pw")
        Assert.Empty(all.CurrentSites)
        ' With CurrentSites empty, removing b leaves {c}: the removal works from all enrolled
        ' sites, {b, c}.
        all.RemoveCurrentSite(all.Sites.First(Function(s) s.ID = b))
        Assert.Equal({c}, all.CurrentSites.Select(Function(s) s.ID))
        ' Two wrappers of one site, listed for two logins, are one in a hashed set.
        Assert.Single(New HashSet(Of Object)({user.Sites.First(Function(s) s.ID = b), all.Sites.First(Function(s) s.ID = b)}))
        ' Master still sees site a, which this user is no longer enrolled at.
        Assert.Contains(LoginAs().Sites, Function(s) s.ID = a)
    End Sub

    <Fact>
    Public Sub ChangedSettingIsSavedAndRejectedValueRefused()
        LoginAs()
        Dim settings = AuroraSettings.GetApplicationSettings()
        ' Moves to the next minute, wrapping at 100; for example (99 + 1) Mod 100 = 0.
        Dim minutes = (settings.AutoLogoutTime + 1) Mod 100
        Dim told = -1
        ' The handler reads the property while the event fires, which shows that the new value is
        ' already set by then.
        AddHandler settings.PropertyChanged, Sub(s, e) If e.PropertyName = "AutoLogoutTime" Then told = settings.AutoLogoutTime
        settings.AutoLogoutTime = minutes
        Assert.Equal(minutes, told)
        settings.Save()
        Assert.Equal(minutes, CInt(Db.Scalar("SELECT auto_logout_time FROM app_settings")))
        Assert.False(settings.WasModified)
        Dim name = NewName("other")
        CreateUser(name, "pw", {})
        LoginAs(name, "pw")
        Assert.Equal(minutes, AuroraSettings.GetApplicationSettings().AutoLogoutTime)
        Dim rejected = AuroraSettings.GetApplicationSettings()
        Dim attempts = rejected.AllowedLoginAttempts
        ' One valid change and one refused change. The Save fails as a whole, so the fresh read
        ' still shows the old attempts count.
        rejected.AllowedLoginAttempts = attempts + 4
        rejected.AutoLogoutTime = -1
        Assert.Throws(Of ValidationException)(Sub() rejected.Save())
        ' The refused save leaves the AuroraUser on the thread.
        Assert.IsType(Of AuroraUser)(Thread.CurrentPrincipal)
        Assert.Equal(attempts, AuroraSettings.GetApplicationSettings().AllowedLoginAttempts)
        rejected.Dispose()
        ' A disposed settings object can no longer be saved, and the principal still stays in
        ' place.
        Assert.ThrowsAny(Of Exception)(Sub() rejected.Save())
        Assert.IsType(Of AuroraUser)(Thread.CurrentPrincipal)
        ' With a plain ValvivioPrincipal on the thread instead of the wrapper, settings still
        ' save.
        Thread.CurrentPrincipal = ValvivioPrincipal.Login(name, "pw")
        Dim plain = AuroraSettings.GetApplicationSettings()
        plain.AllowedLoginAttempts = attempts + 2
        plain.Save()
        plain.Refresh(False)
        Assert.Equal(attempts + 2, CInt(Db.Scalar("SELECT allowed_login_attempts FROM app_settings")))
    End Sub

    <Fact>
    Public Sub SettingsShowAnotherUsersSaveAfterRefreshAndTheReadValueAfterUndo()
        LoginAs()
        Dim settings = AuroraSettings.GetApplicationSettings()
        ' The +7 Mod 100 wraps the same way as before; for example 95 becomes 2.
        Dim minutes = (settings.AutoLogoutTime + 7) Mod 100
        Dim other = AuroraSettings.GetApplicationSettings()
        other.AutoLogoutTime = minutes
        other.Save()
        ' A second settings object saved the change, and Refresh(False) brings the stored value
        ' into the first one.
        settings.Refresh(False)
        Assert.Equal(minutes, CInt(Db.Scalar("SELECT auto_logout_time FROM app_settings")))
        Assert.Equal(minutes, settings.AutoLogoutTime)
        Dim attempts = settings.AllowedLoginAttempts
        settings.AllowedLoginAttempts = attempts + 3
        ' Undo restores the value last read, and the object no longer counts as modified.
        settings.Undo()
        Assert.Equal(attempts, settings.AllowedLoginAttempts)
        Assert.False(settings.WasModified)
    End Sub

    <Fact>
    Public Sub ServerEditedWhileAnEarlierListIsAliveIsSavedAndItsRefreshShowsTheStore()
        LoginAs()
        Dim server = AuroraCommunicationServer.CreateCommunicationServer(NewName("cs"))
        ' This list is taken before the edit and is checked later to see whether it follows the
        ' store.
        Dim earlier = AuroraCommunicationServer.GetCommunicationServers()
        server.ListenPort = 4002
        server.Save()
        Assert.Equal(4002, CInt(Db.Scalar("SELECT listen_port FROM communication_server WHERE id = @p0", server.ID)))
        Db.Execute("UPDATE communication_server SET listen_port = 4003 WHERE id = @p0", server.ID)
        server.Refresh()
        Assert.Equal(4003, server.ListenPort)
        ' The server's wrapper in the earlier list shows the port that another wrapper refreshed,
        ' with no refresh of its own.
        Assert.Equal(4003, earlier.Single(Function(s) s.ID = server.ID).ListenPort)
        Db.Execute("UPDATE communication_server SET udp_remote_port = 5001, udp_local_port = 5002 WHERE id = @p0", server.ID)
        server.Refresh()
        Assert.Equal(5001, server.UDPRemotePort)
        Assert.Equal(5002, server.UDPLocalPort)
        ' NULL ports in the store read back as Nothing.
        Db.Execute("UPDATE communication_server SET udp_remote_port = NULL, udp_local_port = NULL WHERE id = @p0", server.ID)
        server.Refresh()
        Assert.Null(server.UDPRemotePort)
        Assert.Null(server.UDPLocalPort)
    End Sub

    <Fact>
    Public Sub CommunicationServerIsCreatedRenamedAndDeleted()
        LoginAs()
        ' An empty name is refused at creation, before anything is stored.
        Assert.Throws(Of ArgumentException)(Function() AuroraCommunicationServer.CreateCommunicationServer(""))
        Dim server = AuroraCommunicationServer.CreateCommunicationServer(NewName("cs"))
        Dim renamed = NewName("cs")
        server.Name = renamed
        server.Save()
        Assert.Equal(renamed, CStr(Db.Scalar("SELECT name FROM communication_server WHERE id = @p0", server.ID)))
        server.Name = ""
        Assert.Throws(Of ValidationException)(Sub() server.Save())
        ' Undo drops the blank name, so the later Delete works on a valid server.
        server.Undo()
        ' A second wrapper of the server, read from the list, is one with it in a hashed set.
        Assert.Single(New HashSet(Of Object)({server, AuroraCommunicationServer.GetCommunicationServers().Single(Function(s) s.ID = server.ID)}))
        Dim id = server.ID
        server.Delete()
        ' Delete removes the row at once, without a separate Save.
        Assert.Null(Db.Scalar("SELECT name FROM communication_server WHERE id = @p0", id))
        Assert.DoesNotContain(AuroraCommunicationServer.GetCommunicationServers(), Function(s) s.ID = id)
        ' A view failing on the blank name's error leaves the user on the thread.
        Dim viewed = AuroraCommunicationServer.CreateCommunicationServer(NewName("cs"))
        Dim view = ViewFailsOn("Name")
        viewed.Name = ""
        AddHandler viewed.PropertyChanged, view
        FailsAndLeavesTheUser(Function() viewed.HasErrors)
        RemoveHandler viewed.PropertyChanged, view
        viewed.Undo()
        viewed.Delete()
    End Sub

    <Fact>
    Public Sub RegisteredDealerContactRefusesLockedEditsAndTakesTheStoredValuesOnRefresh()
        LoginAs()
        ' The contact's constructor is non-public, so it is reached by reflection.
        Dim contact = CType(GetType(AuroraDealerContact).GetConstructor(BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, Type.EmptyTypes, Nothing).Invoke(Nothing), AuroraDealerContact)
        ' The original name and web site are kept so that the Finally block can restore them for
        ' other tests.
        Dim before = Db.Table("SELECT name, web_site FROM application_contact WHERE contact_type = 1").Rows(0)
        Dim stored = NewName("dealer")
        Db.Execute("UPDATE application_contact SET is_registered = true, name = @p0 WHERE contact_type = 1", stored)
        Try
            contact.Refresh()
            Assert.True(contact.IsRegistered)
            ' Once the contact is registered, setting Name throws, keeps the stored value and
            ' marks nothing modified.
            Assert.Throws(Of InvalidOperationException)(Sub() contact.Name = NewName("edit"))
            Assert.Equal(stored, contact.Name)
            Assert.False(contact.WasModified)
            Dim renamed = NewName("dealer"), site = NewName("web")
            Db.Execute("UPDATE application_contact SET name = @p0, web_site = @p1 WHERE contact_type = 1", renamed, site)
            ' Even a Refresh(True) takes the stored values for a registered contact.
            contact.Refresh(True)
            Assert.Equal(renamed, contact.Name)
            Assert.Equal(site, contact.WebSite)
        Finally
            Db.Execute("UPDATE application_contact SET is_registered = false, name = @p0, web_site = @p1 WHERE contact_type = 1", before("name"), before("web_site"))
            contact.Refresh()
        End Try
    End Sub

    <Fact>
    Public Sub BackupLocationIsForTheMasterUserOnly()
        LoginAs()
        Dim location = "/var/backups/" & NewName("aurora")
        AuroraDatabaseMaintenance.SetDatabaseBackupLocation(location)
        Assert.Equal(location, AuroraDatabaseMaintenance.GetDatabaseBackupLocation())
        Dim name = NewName("backup")
        CreateUser(name, "pw", {"CanRunReports"})
        LoginAs(name, "pw")
        ' The backup location is refused, for both reading and writing, to a user who is not
        ' Master, even one with CanRunReports.
        Assert.Throws(Of SecurityException)(Function() AuroraDatabaseMaintenance.GetDatabaseBackupLocation())
        Assert.Throws(Of SecurityException)(Sub() AuroraDatabaseMaintenance.SetDatabaseBackupLocation("/tmp"))
    End Sub

    <Fact>
    Public Sub LostConnectionDisposesTheUser()
        Dim principal = ValvivioPrincipal.Login(MasterName, MasterPassword)
        ' A SoftwareConnection is built through its non-public constructor with a check that
        ' always reports False, plus the integer argument as given.
        Dim lost = GetType(SoftwareConnection).GetConstructor(BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(Func(Of Boolean)), GetType(Integer)}, Nothing).
            Invoke({New Func(Of Boolean)(Function() False), 50})
        ' The connection is placed in the principal's private field, so the wrapper built next
        ' watches it.
        GetType(ValvivioPrincipal).GetField("_softwareConnection", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(principal, lost)
        Dim user = CType(GetType(AuroraUser).GetConstructor(BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(ValvivioPrincipal)}, Nothing).Invoke({principal}), AuroraUser)
        ' Polls up to 100 times at 50 ms, about five seconds in all, for the wrapper to clear its
        ' Identity.
        For i = 1 To 100
            If user.Identity Is Nothing Then Exit For
            Thread.Sleep(50)
        Next
        Assert.Null(user.Identity)
    End Sub

End Class
