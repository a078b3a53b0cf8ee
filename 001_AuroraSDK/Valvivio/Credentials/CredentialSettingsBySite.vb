''' <summary>
''' What a credential may do at one site (table credential_site): the groups it is assigned
''' to, and whether it is temporary (valid from and to, a number of uses, a temporary group).
''' </summary>
Public Class CredentialSettingsBySite
    Inherits UniqueBase

    Private ReadOnly _credential As Credential
    Private ReadOnly _site As Site
    Private ReadOnly _groups As New MTObservableCollection(Of Group)
    ''' <summary>
    ''' Group IDs as last read or accepted. Group membership lives in credential_site_group rather
    ''' than in this row, so comparing this list with _groups is how group edits are detected.
    ''' </summary>
    Private _savedGroupIDs As New List(Of Guid)
    Private _markedForDeletion As Boolean

    Friend Sub New(credential As Credential, site As Site)
        MyBase.New()
        _credential = credential
        _site = site
        ' Only the two foreign keys are set. A new settings object has no saved groups, and
        ' because it IsNew, SaveIn writes its groups.
        SetValue("credential_id", credential.ID)
        SetValue("site_id", site.ID)
        ' A group edit raises PropertyChanged for WasModified so listeners re-check. HasChanges
        ' adds the group comparison to WasModified.
        AddHandler _groups.CollectionChanged, Sub() OnPropertyChanged(NameOf(WasModified))
    End Sub

    Friend Sub New(row As DataRow, credential As Credential, site As Site)
        MyBase.New(row)
        _credential = credential
        _site = site
        ' The group rows are found by this row's ID, then turned into Group objects from the
        ' site's own Groups.
        For Each r As DataRow In Db.Table("SELECT group_id FROM credential_site_group WHERE settings_id = @p0", ID).Rows
            _savedGroupIDs.Add(CType(r(0), Guid))
        Next
        For Each grp In FindGroups(_savedGroupIDs)
            _groups.Add(grp)
        Next
        ' The handler is attached after the loaded groups are added, so loading raises no change
        ' notices.
        AddHandler _groups.CollectionChanged, Sub() OnPropertyChanged(NameOf(WasModified))
    End Sub

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "credential_site"
        End Get
    End Property

    Public ReadOnly Property Credential As Credential
        Get
            Return _credential
        End Get
    End Property

    ''' <summary>
    ''' Returns the same credential as the Credential property.
    ''' </summary>
    Public ReadOnly Property Parent As Credential
        Get
            Return _credential
        End Get
    End Property

    Public ReadOnly Property Site As Site
        Get
            Return _site
        End Get
    End Property

    ''' <summary>The groups of the site that the credential is assigned to.</summary>
    Public ReadOnly Property AssignedGroups As MTObservableCollection(Of Group)
        Get
            Return _groups
        End Get
    End Property

    Public Property IsTemporary As Boolean
        Get
            Return GetValue(Of Boolean)("is_temporary")
        End Get
        Set(value As Boolean)
            SetValue("is_temporary", value)
        End Set
    End Property

    ''' <summary>How many times the credential may still be used at the site; Nothing = no limit.</summary>
    Public Property LimitedUses As Integer?
        Get
            Return GetValue(Of Integer?)("limited_uses")
        End Get
        Set(value As Integer?)
            SetValue("limited_uses", value)
        End Set
    End Property

    ''' <summary>The limited uses as they were read or last saved.</summary>
    Public ReadOnly Property OriginalLimitedUses As Integer?
        Get
            ' A row with no original version, such as a new one, gives Nothing. A DBNull original
            ' also becomes Nothing.
            If Not Row.HasVersion(DataRowVersion.Original) Then Return Nothing
            Dim value = Row("limited_uses", DataRowVersion.Original)
            Return If(value Is DBNull.Value, CType(Nothing, Integer?), CInt(value))
        End Get
    End Property

    Public Property ValidFrom As Date?
        Get
            Return GetValue(Of Date?)("valid_from")
        End Get
        Set(value As Date?)
            SetValue("valid_from", value)
        End Set
    End Property

    Public Property ValidTo As Date?
        Get
            Return GetValue(Of Date?)("valid_to")
        End Get
        Set(value As Date?)
            SetValue("valid_to", value)
        End Set
    End Property

    ''' <summary>The group of the site that the credential belongs to while it is temporary.</summary>
    Public Property TemporaryGroup As Group
        Get
            ' The group is stored as an ID and looked up among the site's groups. An ID not found
            ' there gives Nothing.
            Dim groupID = GetValue(Of Guid?)("temporary_group_id")
            If Not groupID.HasValue Then Return Nothing
            Return FindGroups({groupID.Value}).FirstOrDefault()
        End Get
        Set(value As Group)
            ' Nothing writes a null ID, which clears the temporary group.
            SetValue("temporary_group_id", If(value Is Nothing, CType(Nothing, Guid?), value.ID))
        End Set
    End Property

    ''' <summary>True once the credential was taken off the site (the row goes when it is saved).</summary>
    Public Property MarkedForDeletion As Boolean
        Get
            Return _markedForDeletion
        End Get
        Friend Set(value As Boolean)
            ' The change notice is raised only when the value actually changes.
            If _markedForDeletion = value Then Return
            _markedForDeletion = value
            OnPropertyChanged(NameOf(MarkedForDeletion))
        End Set
    End Property

    Private Function FindGroups(groupIDs As IEnumerable(Of Guid)) As IEnumerable(Of Group)
        ' ToList evaluates the query at call time instead of on each enumeration.
        Return _site.Groups.Where(Function(g) groupIDs.Contains(g.ID)).ToList()
    End Function

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        ' The check runs only when both dates are set, and equal dates pass. Zero limited uses is
        ' allowed; only negative values are errors.
        If ValidFrom.HasValue AndAlso ValidTo.HasValue AndAlso ValidTo.Value < ValidFrom.Value Then
            errors.Add(New ValvivioValidationError(Me, "The end of the validity cannot come before its start.", NameOf(ValidFrom), NameOf(ValidTo)))
        End If
        If LimitedUses.HasValue AndAlso LimitedUses.Value < 0 Then
            errors.Add(New ValvivioValidationError(Me, "The limited uses cannot be negative.", NameOf(LimitedUses)))
        End If
    End Sub

    Friend ReadOnly Property HasChanges As Boolean
        Get
            Return WasModified OrElse Not GroupsUnchanged()
        End Get
    End Property

    Private Function GroupsUnchanged() As Boolean
        ' Order is ignored. Saved {A,B} against current {B,A} counts as unchanged; current {A,C}
        ' counts as changed.
        Return _groups.Count = _savedGroupIDs.Count AndAlso _groups.All(Function(g) _savedGroupIDs.Contains(g.ID))
    End Function

    ''' <summary>Writes the row and its groups in the caller's transaction.</summary>
    Friend Sub SaveIn(conn As NpgsqlConnection)
        ' The row is written before the group rows, which point to it through settings_id.
        SaveRow(conn)
        ' Changed groups are replaced as a whole: all rows are deleted, then one row is inserted
        ' per distinct group.
        If IsNew OrElse Not GroupsUnchanged() Then
            Using cmd = Db.Command(conn, "DELETE FROM credential_site_group WHERE settings_id = @p0", ID)
                cmd.ExecuteNonQuery()
            End Using
            For Each grp In _groups.Distinct()
                Using cmd = Db.Command(conn, "INSERT INTO credential_site_group (settings_id, group_id) VALUES (@p0, @p1)", ID, grp.ID)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End If
    End Sub

    Friend Sub AcceptAll()
        AcceptChanges()
        ' The current groups become the new baseline, so HasChanges is false until the next edit.
        _savedGroupIDs = _groups.Select(Function(g) g.ID).ToList()
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        ' Saved IDs are turned back into the site's Group objects. The collection is edited in
        ' place, removing extras and re-adding missing groups, so listeners see each change.
        Dim saved = FindGroups(_savedGroupIDs).ToList()
        For Each grp In _groups.ToList()
            If Not saved.Contains(grp) Then _groups.Remove(grp)
        Next
        For Each grp In saved
            If Not _groups.Contains(grp) Then _groups.Add(grp)
        Next
    End Sub

    ''' <summary>Gives other settings (of a clone) these groups and temporary values.</summary>
    Friend Sub CopyTo(other As CredentialSettingsBySite)
        ' The temporary values and groups are copied, but not the site or the row identity. The
        ' temporary group is resolved through this site and stored as an ID on the other settings.
        other.IsTemporary = IsTemporary
        other.LimitedUses = LimitedUses
        other.ValidFrom = ValidFrom
        other.ValidTo = ValidTo
        other.TemporaryGroup = TemporaryGroup
        For Each grp In _groups
            If Not other.AssignedGroups.Contains(grp) Then other.AssignedGroups.Add(grp)
        Next
    End Sub

End Class
