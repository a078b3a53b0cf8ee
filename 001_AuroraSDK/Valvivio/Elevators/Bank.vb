Imports System.Data.Common

''' <summary>
''' An elevator bank of a site (table bank): its floors (table floor) and the elevator control
''' units that serve it (table bank_ecu). The floors are saved and undone with the bank.
''' </summary>
Public Class Bank
    Inherits UniqueBase

    Private _floors As MTObservableCollection(Of Floor)
    Private _ecus As MTObservableCollection(Of ECU)

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "bank"
        End Get
    End Property

    ''' <summary>A new bank of the site with floors numbered 1 to numberOfFloors.</summary>
    Friend Sub New(site As Site, name As String, numberOfFloors As Integer)
        MyBase.New()
        SetValue("site_id", site.ID, "SiteID")
        SetValue("name", name, NameOf(Me.Name))
        _floors = New MTObservableCollection(Of Floor)
        For number = 1 To numberOfFloors
            _floors.Add(New Floor(Me, number))
        Next
    End Sub

    Friend Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    Public Property Name As String
        Get
            Return GetValue(Of String)("name")
        End Get
        Set(value As String)
            SetValue("name", value)
        End Set
    End Property

    ''' <summary>The bank's floors, by number.</summary>
    Public ReadOnly Property Floors As MTObservableCollection(Of Floor)
        Get
            If _floors Is Nothing Then
                _floors = New MTObservableCollection(Of Floor)(LoadFloors())
            End If
            Return _floors
        End Get
    End Property

    ''' <summary>The elevator control units that serve the bank (none before it is saved).</summary>
    Public ReadOnly Property ECUs As MTObservableCollection(Of ECU)
        Get
            If _ecus Is Nothing Then
                _ecus = New MTObservableCollection(Of ECU)(LoadECUs())
            End If
            Return _ecus
        End Get
    End Property

    Private Function LoadFloors() As IEnumerable(Of Floor)
        If IsNew Then Return New List(Of Floor)
        Return From r As DataRow In Db.Table("SELECT * FROM floor WHERE bank_id = @p0 ORDER BY number", ID).Rows
               Select New Floor(Me, r)
    End Function

    Private Function LoadECUs() As IEnumerable(Of ECU)
        If IsNew Then Return New List(Of ECU)
        Return From r As DataRow In Db.Table("SELECT p.* FROM panel p JOIN bank_ecu b ON b.panel_id = p.id WHERE b.bank_id = @p0 ORDER BY p.name", ID).Rows
               Select New ECU(r)
    End Function

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        If String.IsNullOrWhiteSpace(Name) Then errors.Add(New ValvivioValidationError(Me, "An elevator bank must have a name.", NameOf(Name)))
        If Floors.Count = 0 Then errors.Add(New ValvivioValidationError(Me, "An elevator bank must have at least one floor.", NameOf(Floors)))
        For Each f In Floors
            f.Validate(errors)
        Next
    End Sub

    ''' <summary>
    ''' Saves the bank and its floors: in the given transaction when there is one (the caller
    ''' commits it), else in a transaction of its own.
    ''' </summary>
    Public Overloads Sub Save(transaction As DbTransaction)
        If transaction Is Nothing Then
            Save()
            Return
        End If
        Dim errors As New List(Of ValvivioValidationError)
        Validate(errors)
        If errors.Count > 0 Then Throw New ValvivioValidationException(errors)
        Dim conn = CType(transaction.Connection, NpgsqlConnection)
        SaveRow(conn)
        SaveChildren(conn)
        AcceptChanges()
    End Sub

    Protected Overrides Sub SaveChildren(conn As NpgsqlConnection)
        If _floors Is Nothing Then Return
        For Each f In _floors
            f.SaveWith(conn)
        Next
    End Sub

    Protected Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _floors Is Nothing Then Return
        For Each f In _floors
            f.AcceptSaved()
        Next
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If _floors Is Nothing Then Return
        For Each f In _floors
            f.RejectChanges()
        Next
    End Sub

    ''' <summary>
    ''' Reads the bank, its floors and its ECUs again. Inside a transaction that is still open
    ''' (transaction not Nothing) the store is not read: its rows are not the store's yet.
    ''' </summary>
    Public Overloads Sub Refresh(keepChanges As Boolean, transaction As DbTransaction)
        If transaction IsNot Nothing Then Return
        Refresh(keepChanges)
    End Sub

    Public Overrides Sub Refresh(keepChanges As Boolean)
        Dim oldName = Name
        MyBase.Refresh(keepChanges)
        If Name <> oldName Then OnPropertyChanged(NameOf(Name))
        If IsNew Then Return
        If _floors IsNot Nothing Then Merge(_floors, LoadFloors().ToList(), keepChanges)
        If _ecus IsNot Nothing Then Merge(_ecus, LoadECUs().ToList(), keepChanges)
    End Sub

    ''' <summary>Refreshes the items still in the store, drops the others and adds the new ones.</summary>
    Private Shared Sub Merge(Of T As UniqueBase)(list As MTObservableCollection(Of T), fresh As List(Of T), keepChanges As Boolean)
        For Each item In list.ToList()
            Dim match = fresh.FirstOrDefault(Function(f) f.ID = item.ID)
            If match Is Nothing Then
                If Not (item.IsNew AndAlso keepChanges) Then list.Remove(item)
            Else
                item.Refresh(keepChanges)
                fresh.Remove(match)
            End If
        Next
        For Each item In fresh
            list.Add(item)
        Next
    End Sub

End Class

''' <summary>The elevator banks of a site.</summary>
Public Class SiteBanks
    Inherits EntityList(Of Bank)

    Private ReadOnly _site As Site

    Friend Sub New(site As Site)
        MyBase.New(Function() From r As DataRow In Db.Table("SELECT * FROM bank WHERE site_id = @p0 ORDER BY name", site.ID).Rows
                              Select New Bank(r))
        _site = site
    End Sub

    ''' <summary>A new, unsaved bank of the site with the given number of floors, added to the list.</summary>
    Public Function Create(numberOfFloors As Integer) As Bank
        Dim bank As New Bank(_site, "Bank " & (Count + 1), numberOfFloors)
        Add(bank)
        Return bank
    End Function

End Class
