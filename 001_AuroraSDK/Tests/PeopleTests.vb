Imports System.IO

''' <summary>People through the SDK's public calls, and the rules they rest on.</summary>
Public Class PeopleTests

    ''' <summary>
    ''' Builds the PNG in memory with the top-left pixel red; ToArray copies the bytes out before
    ''' Using disposes the stream and bitmap. A zero width or height would make Bitmap throw
    ''' ArgumentException.
    ''' </summary>
    Private Shared Function Png(width As Integer, height As Integer) As Byte()
        Using bmp As New Drawing.Bitmap(width, height), ms As New MemoryStream()
            bmp.SetPixel(0, 0, Drawing.Color.Red)
            bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The given name is always "Ann", which the searches and photo file names below rely on; Save
    ''' runs at once so Find can see the person.
    ''' </summary>
    Private Shared Function SavedPerson(surname As String) As AuroraPerson
        Dim p = AuroraPerson.CreatePerson("Ann", surname)
        p.Save()
        Return p
    End Function

    ''' <summary>
    ''' Only the surname is searched; deleted adds deleted people to the result, onlyDeleted returns
    ''' them alone.
    ''' </summary>
    Private Shared Function Find(surname As String, Optional deleted As Boolean = False, Optional onlyDeleted As Boolean = False) As List(Of AuroraPerson)
        Return AuroraPerson.FindPeople(New AuroraPersonSearchCriteria With {.Surname = surname, .IncludeDeletedPeople = deleted, .IncludeOnlyDeletedPeople = onlyDeleted}).ToList()
    End Function

    Private Shared Function UserSite(user As AuroraUser, id As Guid) As AuroraSite
        Return user.Sites.Single(Function(s) s.ID = id)
    End Function

    <Fact>
    Public Sub FindPeople_ByNameAndDeletedState()
        LoginAs()
        Dim surname = NewName("Find")
        SavedPerson(surname)
        ' The second person is renamed Zoe before deletion, so each search below can tell the two
        ' apart.
        Dim gone = SavedPerson(surname)
        gone.GivenName = "Zoe"
        gone.Save()
        Dim goneID = gone.ID
        gone.Delete()
        Assert.Equal("Ann", Find(surname).Single().GivenName)
        Assert.Empty(Find(NewName("Nobody")))
        Assert.Equal(goneID, Find(surname, onlyDeleted:=True).Single().ID)
        Assert.Equal(2, Find(surname, deleted:=True).Count)
        ' Empty because "zo" is only part of "Zoe" and that person is deleted, which a default
        ' search leaves out; either reason alone would be enough here.
        Assert.Empty(AuroraPerson.FindPeople(New AuroraPersonSearchCriteria With {.Surname = surname, .GivenName = "zo"}))
        Assert.Equal({goneID}, AuroraPerson.FindPeopleIDs(New AuroraPersonSearchCriteria With {.Surname = surname, .IncludeOnlyDeletedPeople = True}))
    End Sub

    <Fact>
    Public Sub CreatePerson_IsSavedOnlyBySave_AndNeedsNames()
        LoginAs()
        Dim surname = NewName("New")
        ' CreatePerson stores nothing until Save; afterwards the wrapper's LastUpdate equals the
        ' stored last_update.
        Dim p = AuroraPerson.CreatePerson("Ann", surname)
        Assert.Empty(Find(surname))
        p.Save()
        Assert.Equal(p.ID, Find(surname).Single().ID)
        Assert.Equal(CDate(Db.Scalar("SELECT last_update FROM person WHERE id = @p0", p.ID)), p.LastUpdate.Value)
        ' Empty names are refused by CreatePerson at once with ArgumentException, but the
        ' parameterless CreatePerson defers the check to Save, which throws ValidationException
        ' naming Surname while the indexer holds that property's error.
        Assert.Throws(Of ArgumentException)(Sub() AuroraPerson.CreatePerson("", surname))
        Assert.Throws(Of ArgumentException)(Sub() AuroraPerson.CreatePerson("Grace", ""))
        Dim noSurname = AuroraPerson.CreatePerson()
        noSurname.GivenName = "Ann"
        Dim ex = Assert.Throws(Of ValidationException)(Sub() noSurname.Save())
        Assert.Contains("Surname", ex.Message)
        Assert.NotEmpty(noSurname("Surname"))
    End Sub

    <Fact>
    Public Sub EditPerson_SavesUndoesRefreshes_AndReadsBackForASecondUser()
        Dim site = CreateSite(NewName("Site"))
        Dim userName = NewName("user")
        CreateUser(userName, "pw", New String() {}, site)
        LoginAs()
        Dim surname = NewName("Edit")
        Dim p = SavedPerson(surname)
        p.Email = "ann@example.org"
        p.Comment = "first"
        p.IsActive = False
        p.ExtendedEntry = True
        p.Save()
        Assert.False(p.WasModified)
        p.GivenName = "Changed"
        ' Undo returns GivenName to its saved value and clears WasModified.
        p.Undo()
        Assert.Equal("Ann", p.GivenName)
        Assert.False(p.WasModified)
        ' Find gives a second wrapper of the same person, which Object.Equals and Distinct treat
        ' as one.
        Dim other = Find(surname).Single()
        Assert.True(Object.Equals(p, other))
        Assert.Single({p, other}.Distinct())
        other.Comment = "second"
        other.Save()
        ' p.Refresh brings in other's comment; since it runs after that save, p's LastUpdate is
        ' the one the second user must see below.
        p.Refresh()
        Assert.Equal("second", p.Comment)
        Assert.NotNull(p.LastRefreshed)

        LoginAs(userName, "pw")
        Dim seen = Find(surname).Single()
        Assert.Equal({"Ann", "ann@example.org", "second"}, {seen.GivenName, seen.Email, seen.Comment})
        Assert.False(seen.IsActive)
        Assert.True(seen.ExtendedEntry)
        Assert.Equal(p.LastUpdate, seen.LastUpdate)
    End Sub

    <Fact>
    Public Sub SaveOfAStalePerson_IsRefused()
        LoginAs()
        Dim surname = NewName("Stale")
        SavedPerson(surname)
        ' Both wrappers are read before either saves; once first is stored, second still carries
        ' the older state, so its Save is refused with ValvivioConcurrencyException, and Refresh
        ' then shows first's comment.
        Dim first = Find(surname).Single(), second = Find(surname).Single()
        first.Comment = "one"
        first.Save()
        second.Comment = "two"
        Assert.Throws(Of Valvivio.ValvivioConcurrencyException)(Sub() second.Save())
        second.Refresh()
        Assert.Equal("one", second.Comment)
    End Sub

    <Fact>
    Public Sub PersonRules_EmailAndCustomIdentifier()
        LoginAs()
        Dim p = SavedPerson(NewName("Rule"))
        p.Email = "not-an-address"
        Assert.Throws(Of ValidationException)(Sub() p.Save())
        Assert.NotEmpty(p("Email"))
        ' Undo brings back the unset Nothing and clears HasErrors; assigning Nothing outright then
        ' saves.
        p.Undo()
        Assert.Null(p.Email)
        Assert.False(p.HasErrors)
        p.Email = Nothing
        p.Save()
        Assert.False(p.HasErrors)
        ' Custom identifiers are off by default: a value is refused before it reaches the person.
        Assert.Throws(Of ArgumentException)(Sub() p.CustomUniqueIdentifier = "ID-1")
        ' CreatePersonDirect refuses a custom identifier, and also a middle name, with
        ' ValvivioValidationException instead of the setter's ArgumentException.
        Assert.Throws(Of Valvivio.ValvivioValidationException)(Sub() AuroraPerson.CreatePersonDirect("Ann", p.Surname, p.Type, customUniqueIdentifier:="ID-1"))
        Assert.Throws(Of Valvivio.ValvivioValidationException)(Sub() AuroraPerson.CreatePersonDirect("Ann", p.Surname, p.Type, middleName:="M"))
        ' A view failing on the address's error leaves the user on the thread.
        Dim viewed = SavedPerson(NewName("Rule"))
        viewed.Email = "not-an-address"
        AddHandler viewed.PropertyChanged, ViewFailsOn("Email")
        FailsAndLeavesTheUser(Function() viewed.HasErrors)
    End Sub

    <Fact>
    Public Sub DeletePerson_DisposesTheWrapper_AndKeepsTheRow()
        LoginAs()
        Dim surname = NewName("Del")
        Dim p = SavedPerson(surname)
        Dim id = p.ID
        ' Delete disposes the wrapper, so a setter and a second Delete both throw
        ' ObjectDisposedException; the row stays with is_deleted true and only drops out of the
        ' default search.
        p.Delete()
        Assert.Throws(Of ObjectDisposedException)(Sub() p.GivenName = "x")
        Assert.Throws(Of ObjectDisposedException)(Sub() p.Delete())
        Assert.Empty(Find(surname))
        Assert.True(CBool(Db.Scalar("SELECT is_deleted FROM person WHERE id = @p0", id)))
    End Sub

    <Fact>
    Public Sub EnrolInSite_AndRemove_OnlyInCurrentSites()
        Dim siteA = CreateSite(NewName("A")), siteB = CreateSite(NewName("B"))
        Dim user = LoginAs()
        Dim a = UserSite(user, siteA), b = UserSite(user, siteB)
        ' Only site A becomes a current site; B is visible through UserSite, yet enrolling in it
        ' is refused with ArgumentException.
        user.AddCurrentSite(a)
        Dim surname = NewName("Enrol")
        Dim p = SavedPerson(surname)
        p.AddPersonToSite(a)
        p.Save()
        Assert.Equal(siteA, Find(surname).Single().EnrolledSites.Single().Site.ID)
        Assert.Throws(Of ArgumentException)(Sub() p.AddPersonToSite(b))
        p.RemovePersonFromSite(a)
        p.Save()
        Assert.Empty(Find(surname).Single().EnrolledSites)
    End Sub

    <Fact>
    Public Sub Photos_AreAddedMadeDefaultSavedAndCopied()
        LoginAs()
        Dim surname = NewName("Photo")
        Dim p = SavedPerson(surname)
        Dim first = p.AddPhoto(Png(1000, 500), AuroraSDK.Enums.ImageExtension.png)
        ' Added with True, the second photo becomes default at once; SetDefaultPhoto hands the
        ' role back to the first before saving.
        Dim second = p.AddPhoto(Png(20, 20), AuroraSDK.Enums.ImageExtension.png, True)
        Assert.Equal(second, p.DefaultPhoto)
        p.SetDefaultPhoto(first)
        p.Save()
        Dim seen = Find(surname).Single()
        Assert.Equal(2, seen.Photos.Count)
        Assert.Equal(first.ID, seen.DefaultPhoto.ID)
        ' The first photo went in 1000 by 500 pixels and comes back 640 wide, so the stored image
        ' is not the bytes that were added.
        Using img = Drawing.Image.FromStream(New MemoryStream(seen.DefaultPhoto.Image))
            Assert.Equal(640, img.Width)
        End Using
        Assert.Throws(Of ArgumentException)(Sub() seen.DefaultPhoto.Edit(New Byte() {1, 2, 3}, AuroraSDK.Enums.ImageExtension.png))
        Dim dir = Path.Combine(Path.GetTempPath(), NewName("photos"))
        Directory.CreateDirectory(dir)
        ' Two copies into the same folder don't overwrite each other: the first is named from
        ' given name and surname, the second adds "(1)" before the extension.
        seen.DefaultPhoto.SaveCopyOfImage(dir)
        seen.DefaultPhoto.SaveCopyOfImage(dir)
        Assert.True(File.Exists(Path.Combine(dir, "Ann_" & surname & ".png")))
        Assert.True(File.Exists(Path.Combine(dir, "Ann_" & surname & "(1).png")))
        ' The default goes with its photo; Save makes the first photo left the default.
        seen.RemovePhoto(seen.DefaultPhoto)
        seen.Save()
        Assert.Equal(second.ID, Find(surname).Single().DefaultPhoto.ID)
    End Sub

    <Fact>
    Public Sub ByIdCalls_CreateReadUpdateEnrolAndDelete()
        Dim siteID = CreateSite(NewName("Direct"))
        Dim user = LoginAs()
        Dim site = UserSite(user, siteID)
        Dim surname = NewName("Direct")
        ' The person type is borrowed from a saved person because CreatePersonDirect needs one.
        Dim type = SavedPerson(NewName("Type")).Type
        Dim id = AuroraPerson.CreatePersonDirect("Bob", surname, type, New List(Of AuroraSite) From {site}, email:="bob@example.org", image:=Png(10, 10), imageType:=AuroraSDK.Enums.ImageExtension.png)
        Assert.Throws(Of ArgumentException)(Sub() AuroraPerson.CreatePersonDirect(" ", surname, type))
        ' UpdatePersonDirect takes property names with new values; GetPersonInformationDirect
        ' returns the values of the names asked for, keyed by those names.
        AuroraPerson.UpdatePersonDirect(id, New Dictionary(Of String, Object) From {{"Comment", "direct"}, {"ExtendedEntry", True}})
        Dim info = AuroraPerson.GetPersonInformationDirect(id, New List(Of String) From {"GivenName", "Email", "Comment", "ExtendedEntry"})
        Assert.Equal({"Bob", "bob@example.org", "direct"}, {CStr(info("GivenName")), CStr(info("Email")), CStr(info("Comment"))})
        Assert.True(CBool(info("ExtendedEntry")))
        ' The wrapper found by surname shows what the direct create stored: the site enrolment, a
        ' default photo from the image and the borrowed type.
        Dim seen = Find(surname).Single()
        Assert.Equal(siteID, seen.EnrolledSites.Single().Site.ID)
        Assert.NotNull(seen.DefaultPhoto)
        Assert.Equal(type, seen.Type)
        AuroraPerson.RemovePersonFromSiteDirect(id, site)
        Assert.Empty(Find(surname).Single().EnrolledSites)
        AuroraPerson.EnrollPersonInSiteDirect(id, site)
        Assert.Single(Find(surname).Single().EnrolledSites)
        AuroraPerson.DeletePersonDirect(id)
        Assert.Empty(Find(surname))
    End Sub

    <Fact>
    Public Sub OptionalFields_AreWrittenAndRead()
        Dim siteID = CreateSite(NewName("Fields"))
        Dim commonID = Guid.NewGuid(), siteFieldID = Guid.NewGuid()
        ' The common field has no site and an Int32 value type; the site field belongs to the new
        ' site and has no value type.
        Db.Execute("INSERT INTO optional_field (id, name, value_type, last_update) VALUES (@p0, @p1, 'System.Int32', clock_timestamp())", commonID, NewName("Badge"))
        Db.Execute("INSERT INTO optional_field (id, name, site_id, last_update) VALUES (@p0, @p1, @p2, clock_timestamp())", siteFieldID, NewName("Desk"), siteID)
        Dim user = LoginAs()
        Dim site = UserSite(user, siteID)
        Dim common = AuroraOptionalField.GetCommonOptionalFields().Single(Function(f) f.ID = commonID)
        ' Another wrapper of the same field is equal through Object and hashes alike.
        Dim commonAgain = AuroraOptionalField.GetCommonOptionalFields().Single(Function(f) f.ID = commonID)
        Assert.True(Object.Equals(common, commonAgain))
        Assert.Single({common, commonAgain}.Distinct())
        ' Single holds because the site is new and has only the field inserted above.
        Dim siteField = site.OptionalFields.Single()
        Dim p = SavedPerson(NewName("Fields"))
        p.AddPersonOptionalField(common)
        Dim value = p.CommonOptionalFields.Single(Function(f) f.OptionalField.ID = commonID)
        value.Value = "many"
        ' "many" isn't an Int32 and is refused at Save; "42" passes and reads back through
        ' GetPersonOptionalFieldInformationDirect as the number 42, keyed by the field.
        Assert.Throws(Of ValidationException)(Sub() p.Save())
        value.Value = "42"
        p.Save()
        Assert.Equal(42, AuroraPerson.GetPersonOptionalFieldInformationDirect(p.ID, New List(Of AuroraOptionalField) From {common}, Nothing)(common))
        ' So is another person wrapper's value of the same field, also when passed as Object.
        Dim valueAgain = Find(p.Surname).Single().CommonOptionalFields.Single()
        Assert.True(value.Equals(CObj(valueAgain)))
        Assert.True(Object.Equals(value, valueAgain))
        Assert.Single({value, valueAgain}.Distinct())
        ' p isn't refreshed after this direct update to "7", yet its later saves leave "7" stored,
        ' as the read at the end shows.
        AuroraPerson.UpdatePersonOptionalFieldDirect(p.ID, common, "7")
        p.AddPersonToSite(site)
        p.Save()
        p.EnrolledSites.Single().SiteOptionalFields.Single().Value = "North"
        p.Save()
        Assert.Equal("North", AuroraPerson.GetPersonOptionalFieldInformationDirect(p.ID, New List(Of AuroraOptionalField) From {siteField}, site)(siteField))
        AuroraPerson.UpdatePersonSiteOptionalFieldDirect(p.ID, siteField, site, "South")
        Dim seen = Find(p.Surname).Single()
        ' Through Value the common field reads as the string "7", while the direct read earlier
        ' gave the number 42.
        Assert.Equal("7", seen.CommonOptionalFields.Single().Value)
        Assert.Equal("South", seen.EnrolledSites.Single().SiteOptionalFields.Single().Value)
        ' A common field passed where a site field belongs is refused with ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() AuroraPerson.UpdatePersonSiteOptionalFieldDirect(p.ID, common, site, "1"))
        ' A view failing on a refused value's error leaves the user on the thread.
        Dim viewed = SavedPerson(NewName("Fields"))
        viewed.AddPersonOptionalField(common)
        viewed.CommonOptionalFields.Single().Value = "many"
        AddHandler viewed.CommonOptionalFields.Single().PropertyChanged, ViewFailsOn("Value")
        FailsAndLeavesTheUser(Function() viewed.CommonOptionalFields.Single().HasErrors)
    End Sub

    <Fact>
    Public Sub Visit_IsScheduledWithTwoAttendees_NotTwiceTheSame()
        LoginAs()
        Dim surname = NewName("Visit")
        Dim host = SavedPerson(surname), guest1 = SavedPerson(NewName("Guest")), guest2 = SavedPerson(NewName("Guest"))
        host.ScheduleVisit()
        Dim visit = host.Visits.Single()
        ' A visit with no attendees is refused at Save with ValidationException.
        Assert.Throws(Of ValidationException)(Sub() host.Save())
        visit.AddAttendee(guest1)
        visit.AddAttendee(guest2)
        ' A repeated attendee throws InvalidOperationException at once, not at Save.
        Assert.Throws(Of InvalidOperationException)(Sub() visit.AddAttendee(guest1))
        visit.Comment = "Review"
        visit.Departure = visit.Arrival.AddHours(2)
        host.Save()
        Dim seen = Find(surname).Single().Visits.Single()
        Assert.Equal("Review", seen.Comment)
        Assert.Equal(AuroraSDK.Enums.VisitStatus.Expected, seen.Status)
        ' IDs are compared after sorting, so the order the attendees come back in doesn't matter.
        Assert.Equal({guest1.ID, guest2.ID}.OrderBy(Function(g) g), seen.Attendees.Select(Function(a) a.ID).OrderBy(Function(g) g))
        ' The visit read again is one with the scheduled one in a hashed set.
        Assert.Single(New HashSet(Of Object)({visit, seen}))
    End Sub

End Class
