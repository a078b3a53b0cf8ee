''' <summary>
''' An access group of a site: people get access through the levels of their groups.
''' </summary>
Public Class Group
    Inherits UniqueBase

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "access_group"
        End Get
    End Property

    Public Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    Public ReadOnly Property SiteID As Guid
        Get
            Return GetValue(Of Guid)("site_id")
        End Get
    End Property

    Public ReadOnly Property Number As Integer
        Get
            Return GetValue(Of Integer)("number")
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

    Public Property Active As Boolean
        Get
            Return GetValue(Of Boolean)("active")
        End Get
        Set(value As Boolean)
            SetValue("active", value)
        End Set
    End Property

    Public Property IsVisitor As Boolean
        Get
            Return GetValue(Of Boolean)("is_visitor")
        End Get
        Set(value As Boolean)
            SetValue("is_visitor", value)
        End Set
    End Property

    Public ReadOnly Property IsValdaVia As Boolean
        Get
            Return GetValue(Of Boolean)("is_valdavia")
        End Get
    End Property

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        ' A name of only whitespace is rejected; the length counts the raw string, so 50
        ' characters pass and 51 fail.
        If String.IsNullOrWhiteSpace(Name) Then
            errors.Add(New ValvivioValidationError(Me, "A group name is required.", NameOf(Name)))
        ElseIf Name.Length > 50 Then
            errors.Add(New ValvivioValidationError(Me, "A group name cannot be longer than 50 characters.", NameOf(Name)))
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        ' Rejecting restores the row values without naming them, so each property is announced
        ' again.
        RaiseGroupValuesChanged()
    End Sub

    Public Overrides Sub Refresh(keepChanges As Boolean)
        ' Reloading may change any column, read-only ones included, so each property is announced
        ' again.
        MyBase.Refresh(keepChanges)
        RaiseGroupValuesChanged()
    End Sub

    ''' <summary>Names each value, so that those who follow single properties see them again.</summary>
    Private Sub RaiseGroupValuesChanged()
        ' WasModified is included so that anything showing the group's modified state is updated
        ' too.
        For Each propertyName In {NameOf(Me.Name), NameOf(Active), NameOf(IsVisitor), NameOf(Number), NameOf(IsValdaVia), NameOf(WasModified)}
            OnPropertyChanged(propertyName)
        Next
    End Sub

    Public Overrides Function ToString() As String
        ' Returns the raw name, which can be Nothing or blank before Validate has passed.
        Return Name
    End Function

End Class

''' <summary>The groups of a site, by number.</summary>
Public Class SiteGroups
    Inherits EntityList(Of Group)

    Public Sub New(siteId As Guid)
        ' The query goes to the base list as a function; groups come ordered by their number.
        MyBase.New(Function() From r As DataRow In Db.Table("SELECT * FROM access_group WHERE site_id = @p0 ORDER BY number", siteId).Rows Select New Group(r))
    End Sub

End Class
