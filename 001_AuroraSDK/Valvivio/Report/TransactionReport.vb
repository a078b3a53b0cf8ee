Imports System.Security

Namespace Enums

    Public Enum ReportFilterType
        Site
        Person
        Credential
        Schedule
        Door
        ''' <summary>
        ''' Filters of type Door and ValdaViaDoor both narrow the report by device.
        ''' </summary>
        ValdaViaDoor
        Transaction
    End Enum

    Public Enum ReportFormat
        DataSet
    End Enum

End Namespace

''' <summary>One filter of a report: the thing it names, or a transaction type.</summary>
Public Class ReportFilter

    Public Sub New(id As Guid, filterType As Enums.ReportFilterType, transactionType As Integer)
        Me.ID = id
        Me.FilterType = filterType
        Me.TransactionType = transactionType
    End Sub

    Public ReadOnly Property ID As Guid
    Public ReadOnly Property FilterType As Enums.ReportFilterType
    Public ReadOnly Property TransactionType As Integer

End Class

Public Class ReportFilters
    Inherits List(Of ReportFilter)

    ''' <summary>
    ''' Filters on an entity carry its ID and transaction type 0.
    ''' </summary>
    Public Function Create(id As Guid, filterType As Enums.ReportFilterType) As ReportFilter
        Dim filter As New ReportFilter(id, filterType, 0)
        Add(filter)
        Return filter
    End Function

    ''' <summary>
    ''' Transaction filters carry Guid.Empty; RunReport reads only their TransactionType.
    ''' </summary>
    Public Function Create(transactionType As Integer) As ReportFilter
        Dim filter As New ReportFilter(Guid.Empty, Enums.ReportFilterType.Transaction, transactionType)
        Add(filter)
        Return filter
    End Function

    Friend Function IDs(ParamArray types As Enums.ReportFilterType()) As Guid()
        ' Filters of other types in the same list are ignored; when none match, the array is
        ' empty, and "= ANY" of an empty array matches no row.
        Return (From f In Me Where types.Contains(f.FilterType) Select f.ID).ToArray()
    End Function

End Class

''' <summary>
''' The transactions that panels reported, kept in the store's transaction_log, for a date range and
''' the chosen sites, narrowed by transaction types, people or credentials, schedules and devices.
''' </summary>
Public Class TransactionReport

    Public Property FromDate As Date
    Public Property ToDate As Date
    ''' <summary>Only transactions whose time of day lies between FromDate's and ToDate's (across midnight when FromDate's is later).</summary>
    Public Property SelectedTimeOnly As Boolean
    ''' <summary>
    ''' While an All flag is True, its filter lists are ignored, so a list narrows the report only
    ''' after its flag is set to False.
    ''' </summary>
    Public Property AllTransactions As Boolean = True
    Public Property AllPeople As Boolean = True
    Public Property AllSchedules As Boolean = True
    Public Property AllDevices As Boolean = True

    Public ReadOnly Property SiteFilters As New ReportFilters
    Public ReadOnly Property TransactionFilters As New ReportFilters
    Public ReadOnly Property PeopleFilters As New ReportFilters
    Public ReadOnly Property CredentialFilters As New ReportFilters
    Public ReadOnly Property ScheduleFilters As New ReportFilters
    Public ReadOnly Property DeviceFilters As New ReportFilters

    Public Sub Validate(errors As List(Of ValvivioValidationError))
        If ToDate < FromDate Then
            errors.Add(New ValvivioValidationError(Me, "The report must end after it starts.", NameOf(FromDate), NameOf(ToDate)))
        End If
        ' Counts every filter in SiteFilters whatever its type, while the query uses only those of
        ' type Site.
        If SiteFilters.Count = 0 Then
            errors.Add(New ValvivioValidationError(Me, "You must provide at least one site to run the report for", NameOf(SiteFilters)))
        End If
    End Sub

    ''' <summary>
    ''' Runs the report into a DataSet whose table Transactions has a row per transaction, oldest
    ''' first. The second argument is False from the one caller, and the report has no other form.
    ''' </summary>
    Public Function RunReport(format As Enums.ReportFormat, reserved As Boolean, includeAlarmType As Boolean) As DataSet
        Dim principal = ValvivioPrincipal.Current
        ' The role is checked before validation, so a caller without it never learns about invalid
        ' settings.
        If principal Is Nothing OrElse Not principal.IsInRole("CanRunReports") Then
            Throw New SecurityException("You do not have permissions to run reports")
        End If
        Dim errors As New List(Of ValvivioValidationError)
        Validate(errors)
        ' Every broken rule is collected and thrown together.
        If errors.Count > 0 Then Throw New ValvivioValidationException(errors)

        ' The dates and site IDs are always @p0 to @p2. Each later clause adds its argument first
        ' and then names it by args.Count - 1, so the placeholder number equals that argument's
        ' index, and the order of args must match the numbers used in the SQL.
        Dim args As New List(Of Object) From {FromDate, ToDate, SiteFilters.IDs(Enums.ReportFilterType.Site)}
        ' Quoted aliases keep the column names' case in the DataTable; coalesce turns a missing
        ' device, credential or person into an empty string instead of DBNull.
        Dim sql As New Text.StringBuilder(
            "SELECT t.transaction_date AS ""TransactionDate"", t.device_id AS ""DeviceID"", coalesce(t.device, '') AS ""Device"", " &
            "t.panel AS ""Panel"", s.name AS ""Site"", t.alarm_type AS ""AlarmType"", t.transaction_name AS ""Transaction"", " &
            "coalesce(t.credential, '') AS ""Credential"", coalesce(t.person, '') AS ""Person"" FROM transaction_log t JOIN site s ON s.id = t.site_id " &
            "WHERE t.transaction_date BETWEEN @p0 AND @p1 AND t.site_id = ANY(@p2)")
        If SelectedTimeOnly Then
            ' The date range still applies. For 22:00 to 06:00 the ELSE branch runs, so 23:30 and
            ' 05:00 match but 12:00 does not; for 08:00 to 17:00 it is a plain BETWEEN.
            sql.Append(" AND CASE WHEN @p0::time <= @p1::time THEN t.transaction_date::time BETWEEN @p0::time AND @p1::time " &
                       "ELSE t.transaction_date::time >= @p0::time OR t.transaction_date::time <= @p1::time END")
        End If
        If Not AllTransactions Then
            args.Add(TransactionFilters.Select(Function(f) f.TransactionType).ToArray())
            sql.Append(" AND t.transaction_type = ANY(@p" & (args.Count - 1) & ")")
        End If
        If Not AllPeople Then
            args.Add(PeopleFilters.IDs(Enums.ReportFilterType.Person))
            args.Add(CredentialFilters.IDs(Enums.ReportFilterType.Credential))
            ' A transaction matches if either its person or its credential is listed. With a
            ' transaction filter already added, args has six items here, so the clause uses @p4
            ' and @p5.
            sql.Append(" AND (t.person_id = ANY(@p" & (args.Count - 2) & ") OR t.credential_id = ANY(@p" & (args.Count - 1) & "))")
        End If
        If Not AllSchedules Then
            args.Add(ScheduleFilters.IDs(Enums.ReportFilterType.Schedule))
            sql.Append(" AND t.schedule_id = ANY(@p" & (args.Count - 1) & ")")
        End If
        If Not AllDevices Then
            args.Add(DeviceFilters.IDs(Enums.ReportFilterType.Door, Enums.ReportFilterType.ValdaViaDoor))
            sql.Append(" AND t.device_id = ANY(@p" & (args.Count - 1) & ")")
        End If
        sql.Append(" ORDER BY t.transaction_date")

        Dim table = Db.Table(sql.ToString(), args.ToArray())
        table.TableName = "Transactions"
        ' AlarmType is always queried and is dropped from the table afterwards when not wanted.
        If Not includeAlarmType Then table.Columns.Remove("AlarmType")
        Dim result As New DataSet
        result.Tables.Add(table)
        Return result
    End Function

End Class
