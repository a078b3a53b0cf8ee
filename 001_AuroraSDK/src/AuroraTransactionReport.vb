' Holds the criteria for a transaction report, validates them and runs the report through
' Valvivio.TransactionReport. The criteria are a date range, an optional time-of-day restriction,
' and lists of sites, transaction types, people, credentials, schedules and doors. Setting either
' date or changing the site list updates a shared dictionary of per-property error messages, which
' is exposed through IDataErrorInfo, and PropertyChanged lets bound views re-read it.
' RunReportDataTable copies the criteria into the Valvivio report, calls CheckForErrors and runs
' it, and RunReport wraps each returned row in an AuroraTransaction. Both the constructor and each
' run require the thread principal to hold the CanRunReports role.
Imports System.ComponentModel
Imports System.Linq
Imports System.ComponentModel.DataAnnotations


Public Class AuroraTransactionReport
    Implements INotifyPropertyChanged
    Implements IDataErrorInfo

    Private _name As String
    Private _numberOfDays As Integer?
    Private _fromDate As DateTime
    Private _toDate As DateTime
    Private _includeCredential As Boolean
    Private _allTransactions As Boolean
    ''' <summary>
    ''' The filter collections are created once in the constructor and exposed read-only, so callers
    ''' change the criteria by adding or removing items rather than by replacing the lists.
    ''' </summary>
    Private _sites As ObjectModel.ObservableCollection(Of AuroraSite)
    Private _transactionFilters As ObjectModel.ObservableCollection(Of Enums.TransactionType)
    Private _peopleFilters As ObjectModel.ObservableCollection(Of AuroraPerson)
    Private _credentialFilters As ObjectModel.ObservableCollection(Of AuroraCredential)
    Private _scheduleFilters As ObjectModel.ObservableCollection(Of AuroraSchedule)
    Private _doorFilters As ObjectModel.ObservableCollection(Of AuroraDoor)
    Private _valdaviaDoorFilters As ObjectModel.ObservableCollection(Of AuroraValdaViaDoor)
    Private _restrictTransactionsBetweenTimes As Boolean

    Public Property FromDate As DateTime
        Get
            Return _fromDate
        End Get

        Set(value As DateTime)
            _fromDate = value

            ' Both date setters apply the same rule. When ToDate is earlier than FromDate, the
            ' same message is stored under both keys; otherwise both keys are removed, so
            ' correcting either date clears the error on both.
            If (Me.ToDate < Me.FromDate) Then
                If (Not _propertyErrors.ContainsKey("FromDate")) Then
                    'This is probably quite bad if it gets called as then errors get written to the client, then the report isn't valid
                    _propertyErrors.Add("FromDate", "The to-date must come after the from-date")
                Else
                    _propertyErrors("FromDate") = "The to-date must come after the from-date"
                End If

                If (Not _propertyErrors.ContainsKey("ToDate")) Then
                    'This is probably quite bad if it gets called as then errors get written to the client, then the report isn't valid
                    _propertyErrors.Add("ToDate", "The to-date must come after the from-date")
                Else
                    _propertyErrors("ToDate") = "The to-date must come after the from-date"
                End If
            Else
                _propertyErrors.Remove("FromDate")
                _propertyErrors.Remove("ToDate")
            End If

            'This will trigger the other property (ToDate) to validate, in case it left-hand-collides with the from-date
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ToDate"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FromDate"))
        End Set
    End Property

    Public Property ToDate As DateTime
        Get
            Return _toDate
        End Get

        Set(value As DateTime)
            _toDate = value

            ' Example: with FromDate at 10:00, setting ToDate to 09:00 on the same day stores the
            ' message under FromDate and ToDate. Setting ToDate back to 11:00 removes both
            ' entries.
            If (Me.ToDate < Me.FromDate) Then
                If (Not _propertyErrors.ContainsKey("FromDate")) Then
                    'This is probably quite bad if it gets called as then errors get written to the client, then the report isn't valid
                    _propertyErrors.Add("FromDate", "The to-date must come after the from-date")
                Else
                    _propertyErrors("FromDate") = "The to-date must come after the from-date"
                End If

                If (Not _propertyErrors.ContainsKey("ToDate")) Then
                    'This is probably quite bad if it gets called as then errors get written to the client, then the report isn't valid
                    _propertyErrors.Add("ToDate", "The to-date must come after the from-date")
                Else
                    _propertyErrors("ToDate") = "The to-date must come after the from-date"
                End If
            Else
                _propertyErrors.Remove("FromDate")
                _propertyErrors.Remove("ToDate")
            End If

            'This will trigger the other property (FromDate) to validate, in case it left-hand-collides with the to-date
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ToDate"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FromDate"))
        End Set
    End Property

    Public Property RestrictTransactionsBetweenTimes As Boolean
        Get
            Return _restrictTransactionsBetweenTimes
        End Get
        Set(value As Boolean)
            ' This value is copied to SelectedTimeOnly on the Valvivio report when the report
            ' runs.
            _restrictTransactionsBetweenTimes = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RestrictTransactionsBetweenTimes"))
        End Set
    End Property

    ''' <summary>
    ''' SiteListChangedHandler watches this collection, so removing the last site records a Sites
    ''' error at once.
    ''' </summary>
    Public ReadOnly Property Sites As ObjectModel.ObservableCollection(Of AuroraSite)
        Get
            Return _sites
        End Get
    End Property

    Public ReadOnly Property TransactionFilters As ObjectModel.ObservableCollection(Of Enums.TransactionType)
        Get
            Return _transactionFilters
        End Get
    End Property

    Public ReadOnly Property PeopleFilters As ObjectModel.ObservableCollection(Of AuroraPerson)
        Get
            Return _peopleFilters
        End Get
    End Property

    Public ReadOnly Property CredentialFilters As ObjectModel.ObservableCollection(Of AuroraCredential)
        Get
            Return _credentialFilters
        End Get
    End Property

    Public ReadOnly Property ScheduleFilters As ObjectModel.ObservableCollection(Of AuroraSchedule)
        Get
            Return _scheduleFilters
        End Get
    End Property

    Public ReadOnly Property DoorFilters As ObjectModel.ObservableCollection(Of AuroraDoor)
        Get
            Return _doorFilters
        End Get
    End Property

    Public ReadOnly Property ValdaViaDoorFilters As ObjectModel.ObservableCollection(Of AuroraValdaViaDoor)
        Get
            Return _valdaviaDoorFilters
        End Get
    End Property


    Private Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
        End Set
    End Property


    Public Sub New()
        AuroraUser.CheckThreadUser()

        ' The role check runs before any field is set, so a caller without CanRunReports gets a
        ' SecurityException and no report object.
        If (Not Threading.Thread.CurrentPrincipal.IsInRole("CanRunReports")) Then
            Throw New Security.SecurityException("You do not have permissions to run reports")
        End If

        Dim dteDate As DateTime = Date.Now

        ' The defaults cover the whole current local day. For example, a report built at 14:30
        ' runs from 00:00:00 to 23:59:59 of that date.
        _fromDate = New DateTime(dteDate.Year, dteDate.Month, dteDate.Day, 0, 0, 0)
        _toDate = New DateTime(dteDate.Year, dteDate.Month, dteDate.Day, 23, 59, 59)
        _sites = New ObjectModel.ObservableCollection(Of AuroraSite)
        _transactionFilters = New ObjectModel.ObservableCollection(Of Enums.TransactionType)
        _peopleFilters = New ObjectModel.ObservableCollection(Of AuroraPerson)
        _credentialFilters = New ObjectModel.ObservableCollection(Of AuroraCredential)
        _scheduleFilters = New ObjectModel.ObservableCollection(Of AuroraSchedule)
        _doorFilters = New ObjectModel.ObservableCollection(Of AuroraDoor)
        _valdaviaDoorFilters = New ObjectModel.ObservableCollection(Of AuroraValdaViaDoor)


        ' Only the site list has a change handler; the other filter lists affect the errors only
        ' through CheckForErrors when the report runs.
        AddHandler _sites.CollectionChanged, AddressOf SiteListChangedHandler
    End Sub

    Public Function RunReportDataTable() As System.Data.DataTable
        ' The public overload passes False for includeAlarmType, while RunReport passes True.
        Return RunReportDataTable(False)
    End Function

    Private Function RunReportDataTable(ByVal includeAlarmType As Boolean) As System.Data.DataTable
        AuroraUser.CheckThreadUser()

        ' The role is checked again here because the thread principal at run time can differ from
        ' the one that built the report.
        If (Not Threading.Thread.CurrentPrincipal.IsInRole("CanRunReports")) Then
            Throw New Security.SecurityException("You do not have permissions to run reports")
        End If


        Dim trReport As New Valvivio.TransactionReport()
        Dim dsReport As New DataSet
        Dim auUser As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)

        ' StartBaseClassOperation and EndBaseClassOperation bracket the run. Exceptions are kept
        ' in exEncountered instead of escaping the Try, so the End call below runs before any
        ' rethrow.
        If (Not auUser Is Nothing) Then auUser.StartBaseClassOperation()

        Dim exEncountered As Exception = Nothing

        Try

            trReport.FromDate = _fromDate
            trReport.ToDate = _toDate
            trReport.SelectedTimeOnly = _restrictTransactionsBetweenTimes

            For Each site As AuroraSite In _sites
                ' Each selected site is added as a Site-type filter keyed by its ID.
                trReport.SiteFilters.Create(site.ID, Valvivio.Enums.ReportFilterType.Site)
            Next

            ' An empty filter list means no restriction, so the matching All flag is set to True.
            ' People and credentials share AllPeople, and both door kinds share AllDevices; for
            ' example, one credential filter and no people filters set AllPeople to False.
            trReport.AllTransactions = If( _transactionFilters.Count = 0, True, False)
            trReport.AllPeople = If(_peopleFilters.Count = 0 And _credentialFilters.Count = 0, True, False)
            trReport.AllSchedules = If(_scheduleFilters.Count = 0, True, False)
            trReport.AllDevices = If(_doorFilters.Count = 0 And _valdaviaDoorFilters.Count = 0, True, False)
            For Each trans In _transactionFilters
                trReport.TransactionFilters.Create(trans)
            Next

            For Each person In _peopleFilters
                trReport.PeopleFilters.Create(person.ID, Valvivio.Enums.ReportFilterType.Person)
            Next

            For Each cred In _credentialFilters
                trReport.CredentialFilters.Create(cred.ID, Valvivio.Enums.ReportFilterType.Credential)
            Next

            For Each schedule In _scheduleFilters
                trReport.ScheduleFilters.Create(schedule.ID, Valvivio.Enums.ReportFilterType.Schedule)
            Next

            For Each door In _doorFilters
                trReport.DeviceFilters.Create(door.ID, Valvivio.Enums.ReportFilterType.Door)
            Next

            For Each valdaviaDoor In _valdaviaDoorFilters
                ' Both door kinds go into the same DeviceFilters list and are told apart by their
                ' filter type.
                trReport.DeviceFilters.Create(valdaviaDoor.ID, Valvivio.Enums.ReportFilterType.ValdaViaDoor)
            Next

            ' Every filter is set on trReport before CheckForErrors is called, so its Validate
            ' call sees the full criteria.
            If Not (CheckForErrors(trReport)) Then
                dsReport = trReport.RunReport(Valvivio.Enums.ReportFormat.DataSet, False, includeAlarmType)
            Else
                ' The general Catch below captures this throw, and it is rethrown only after
                ' EndBaseClassOperation. Callers read the details from Error or Item.
                Throw New System.ComponentModel.DataAnnotations.ValidationException("The report was invalid: please see error property for details")
            End If
        Catch ex As Valvivio.ValvivioValidationException
            'We can reformat these into a standard format for the thick client, however for the web/RESTful service, returning the keyscan messages
            ' in a json format would probably be better

            For Each valError In ex.InvalidPropertyErrors

                ' Each property named by a validation error gets the exception's message, unless
                ' CheckForErrors already stored a message for that key.
                For Each propertyName In valError.PropertyNames
                    If (Not _propertyErrors.ContainsKey(propertyName)) Then
                        _propertyErrors.Item(propertyName) = ex.Message
                    End If
                Next

            Next

            ' The Valvivio exception is replaced by a ValidationException, the same type thrown
            ' for locally found errors, so callers handle a single type.
            exEncountered = New System.ComponentModel.DataAnnotations.ValidationException("The report was invalid: please see error property for details")
        Catch ex As Exception
            exEncountered = ex
        End Try

        If (Not auUser Is Nothing) Then auUser.EndBaseClassOperation()

        If (Not exEncountered Is Nothing) Then
            Throw exEncountered
        End If

        ' DataTableCollection returns Nothing for a table name it doesn't have, so a result set
        ' without a Transactions table yields Nothing.
        Return dsReport.Tables("Transactions")
    End Function

    Public Function RunReport() As List(Of AuroraTransaction)
        Dim listResults As List(Of AuroraTransaction) = Nothing
        ' Passing True requests the alarm type, which AuroraTransaction.IsAlarm reads from the
        ' AlarmType column of each row.
        Dim trTable As DataTable = RunReportDataTable(True)

        If Not trTable Is Nothing Then
            ' Each DataRow is wrapped by reference. A Nothing table gives Nothing rather than an
            ' empty list.
            listResults = New List(Of AuroraTransaction)(From r In trTable.Rows Select New AuroraTransaction(r))
        End If


        Return listResults
    End Function

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Keeps the Sites error in step with the collection: a non-empty list clears it, and an empty
    ''' list adds it once. A new report has no Sites error until the list changes or CheckForErrors
    ''' runs.
    ''' </summary>
    Private Sub SiteListChangedHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

        If (_sites.Count > 0) Then
            If (_propertyErrors.ContainsKey("Sites")) Then
                _propertyErrors.Remove("Sites")
            End If

            Return
        End If

        If Not (_propertyErrors.ContainsKey("Sites")) Then
            _propertyErrors.Add("Sites", "You must provide at least one site to run the report for")
        End If
    End Sub

    ''' <summary>
    ''' The date setters, the site handler, CheckForErrors and the run's catch block all share this
    ''' dictionary. Keys are property names (Sites stands in for the Valvivio SiteFilters), and
    ''' values are messages shown to the user.
    ''' </summary>
    Private ReadOnly _propertyErrors As Dictionary(Of String, String) = New Dictionary(Of String, String)()

    Public ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Dim sbErrors As Text.StringBuilder = New Text.StringBuilder

            For Each error_key As String In _propertyErrors.Keys
                ' Produces one line per error in the form "key: message", in dictionary
                ' enumeration order, and an empty string when there are no errors.
                sbErrors.AppendLine(String.Format("{0}: {1}", error_key, _propertyErrors(error_key)))
            Next

            Return sbErrors.ToString

        End Get
    End Property

    Public ReadOnly Property Item(propertyName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors(propertyName)
            End If

            ' An empty string tells IDataErrorInfo consumers that the property has no error.
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property HasErrors As Boolean
        Get
            ' Reflects the dictionary at the moment it is read. Each run starts by clearing it, so
            ' errors from an earlier run don't carry over.
            Return _propertyErrors.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Clears the errors of the last run, re-checks the date order and the site list, then adds the
    ''' TransactionReport's own validation messages. Returns True when any error was recorded before
    ''' that validation ran.
    ''' </summary>
    Private Function CheckForErrors(ByVal transReport As Valvivio.TransactionReport) As Boolean
        ' Clearing first means errors recorded by the setters, or by an earlier run's catch block,
        ' are rebuilt from the current state.
        _propertyErrors.Clear()

        If Me.ToDate < Me.FromDate Then
            If Not _propertyErrors.ContainsKey("FromDate") Then
                'This is probably quite bad if it gets called as then errors get written to the client, then the report isn't valid
                _propertyErrors.Add("FromDate", "The to-date must come after the from-date")
            Else
                _propertyErrors("FromDate") = "The to-date must come after the from-date"
            End If

            If Not _propertyErrors.ContainsKey("ToDate") Then
                'This is probably quite bad if it gets called as then errors get written to the client, then the report isn't valid
                _propertyErrors.Add("ToDate", "The to-date must come after the from-date")
            Else
                _propertyErrors("ToDate") = "The to-date must come after the from-date"
            End If
        Else
            _propertyErrors.Remove("FromDate")
            _propertyErrors.Remove("ToDate")
        End If

        ' The site count is checked directly here because the change handler never fires for a
        ' list that was never modified.
        If _sites.Count = 0 Then
            _propertyErrors("Sites") = "You must provide at least one site to run the report for"
        End If

        ' The flag is taken before Validate, so a report whose only problems come from Validate
        ' still goes on to RunReport. Any exception from that call is handled by the caller's
        ' catch blocks.
        Dim bolErrors As Boolean = Me._propertyErrors.Count > 0
        If Not transReport Is Nothing Then
            Dim listErrors As List(Of Valvivio.ValvivioValidationError) = New List(Of Valvivio.ValvivioValidationError)
            transReport.Validate(listErrors)

            For Each invalidProperty As Valvivio.ValvivioValidationError In listErrors
                For Each propertyName As String In invalidProperty.PropertyNames
                    ' Only the first message for each key is stored, so a date or Sites error
                    ' found above is never overwritten by Validate's message.
                    If propertyName = "SiteFilters" Then
                        'Keyscan have some odd filter properties, so we translate them to something more understandable for the user
                        'e.g.: SiteFilters to Sites
                        If Not Me._propertyErrors.ContainsKey("Sites") Then
                            Me._propertyErrors("Sites") = invalidProperty.ErrorMessage
                        End If
                    Else
                        If Not Me._propertyErrors.ContainsKey(propertyName) Then
                            Me._propertyErrors(propertyName) = invalidProperty.ErrorMessage
                        End If
                    End If
                Next
            Next
        End If

        Return bolErrors
    End Function
End Class
