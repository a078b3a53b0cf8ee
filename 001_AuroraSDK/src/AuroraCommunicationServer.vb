' Wraps a CommunicationServer entry from the shared ApplicationSettings.CommunicationServers
' collection as a bindable object. It keeps its own copy of each setting, tracks whether the user
' changed it, and reports per-property errors through IDataErrorInfo. Each setter stores the value
' locally, pushes it into the wrapped server and records any exception text as that property's
' error, so a rejected value stays visible beside its message. Changes raised by the wrapped
' server flow back through CommunicationServerPropertyChanged, which adopts them when nothing is
' modified locally and re-asserts the local value otherwise. The get, create, save, delete and
' refresh operations each call AuroraUser.CheckThreadUser and bracket their work with the current
' user's StartBaseClassOperation and EndBaseClassOperation.
Imports Valvivio
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Security.Principal
Imports System.Threading
Imports AuroraSDK.Enums

Public Class AuroraCommunicationServer
    Implements INotifyPropertyChanged
    Implements IDataErrorInfo
    Implements IEquatable(Of AuroraCommunicationServer)
    Implements IEquatable(Of Guid)
    Implements IDisposable

#Region "Member Variables"

    ''' <summary>
    ''' The wrapped settings object. Every getter falls back to it, every setter writes through to
    ''' it, and its PropertyChanged event is handled while this wrapper is alive. Dispose sets it to
    ''' Nothing.
    ''' </summary>
    Private _communicationServer As CommunicationServer
    ''' <summary>
    ''' Local copies of the wrapped server's settings, filled in the constructor. They can hold a
    ''' value the wrapped server refused, and the getters return them, so a bound control keeps
    ''' showing what was typed while that property's error is pending.
    ''' </summary>
    Private _name As String
    Private _listenPort As Integer
    Private _encryptionLength As AESKeyLength
    Private _encryptionKey As String
    Private _outputFilePath As String
    Private _udpRemoteHost As String
    ''' <summary>
    ''' Nothing here means no local value, and the matching getter then reads the port from the
    ''' wrapped server again.
    ''' </summary>
    Private _udpRemotePort As Integer?
    Private _udpLocalHost As String
    Private _udpLocalPort As Integer?
    ''' <summary>
    ''' Local dirty flag. Every setter sets it, even when the value is unchanged. ClearWasModified
    ''' clears it after Save or Undo, and ResolveWasModified and ResetMembersFromBase re-sync it
    ''' from the wrapped server's own WasModified.
    ''' </summary>
    Private _wasModified As Boolean
    ''' <summary>
    ''' Maps a property name to its first error message. Setter exceptions and validation results
    ''' both land here, and IDataErrorInfo, HasErrors and Save all read it.
    ''' </summary>
    Private _propertyErrors As New Dictionary(Of String, String)

#End Region

#Region "Public Properties"

#Region "Unique Identifier"

    ''' <summary>
    ''' Returns the server's unique identifier. Will never change, even after being modified.
    ''' </summary>
    Public ReadOnly Property ID As Guid
        Get
            ' Equality and the hash code are based on this value, so two wrappers of the same
            ' server compare equal.
            Return _communicationServer.ID
        End Get
    End Property

#End Region

#Region "UI Display Name"

    ''' <summary>
    ''' Returns or sets the name of the communication server. Maximum size is 128 characters.
    ''' </summary>
    Public Property Name As String
        Get
            ' Lazy fallback: a Nothing or empty local value is refilled from the wrapped server
            ' and cached, so reading the property can change the field it returns.
            If String.IsNullOrEmpty(_name) Then
                _name = _communicationServer.Name
            End If

            Return _name
        End Get
        Set(value As String)
            ' The value is kept locally and marked modified before the write-through. If the
            ' wrapped server throws, the rejected text therefore still shows, and the exception
            ' message becomes this property's error. Any earlier error is dropped first, so a
            ' successful write clears it. Name and WasModified are announced whether the write
            ' succeeded or not.
            _wasModified = True
            _name = value

            If _propertyErrors.ContainsKey(NameOf(Name)) Then
                _propertyErrors.Remove(NameOf(Name))
            End If

            Try
                _communicationServer.Name = value
            Catch ex As Exception
                _propertyErrors.Add(NameOf(Name), ex.Message)
            End Try

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Name)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

#End Region

#Region "Server Configuration"

    ''' <summary>
    ''' Unique TCP port to listen on for incoming Door Access Control device traffic. Ports below 1024
    ''' generally require administrator access to run the Door Access Control Server. By default, the
    ''' Door Access Control software uses port 3001. Valid values are 1 to 65535. The default is port 3001.
    ''' </summary>
    Public Property ListenPort As Integer
        Get
            ' For an Integer, Nothing is 0, so a stored port of 0 counts as unset and is re-read
            ' from the wrapped server on each access.
            If _listenPort = Nothing Then
                _listenPort = _communicationServer.ListenPort
            End If

            Return _listenPort
        End Get
        Set(value As Integer)
            _wasModified = True
            _listenPort = value

            If _propertyErrors.ContainsKey(NameOf(ListenPort)) Then
                _propertyErrors.Remove(NameOf(ListenPort))
            End If

            Try
                ' Example: setting 70000 keeps _listenPort at 70000. If the wrapped server throws,
                ' its message is stored under ListenPort, and Item("ListenPort") returns it until
                ' the next set, ResetMembersFromBase or ClearErrors.
                _communicationServer.ListenPort = value
            Catch ex As Exception
                _propertyErrors.Add(NameOf(ListenPort), ex.Message)
            End Try

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ListenPort)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    Public Property EncryptionLength As AESKeyLength
        Get
            ' Nothing compares as the enum's zero value here, so that value is treated as unset
            ' and re-read from the wrapped server.
            If _encryptionLength = Nothing Then
                _encryptionLength = _communicationServer.EncryptionLength
            End If

            Return _encryptionLength
        End Get
        Set(value As AESKeyLength)
            _wasModified = True
            _encryptionLength = value

            If _propertyErrors.ContainsKey(NameOf(EncryptionLength)) Then
                _propertyErrors.Remove(NameOf(EncryptionLength))
            End If

            Try
                _communicationServer.EncryptionLength = value
            Catch ex As Exception
                _propertyErrors.Add(NameOf(EncryptionLength), ex.Message)
            End Try

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(EncryptionLength)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    Public Property EncryptionKey As String
        Get
            ' As with Name, a Nothing or empty key counts as unset and is re-read from the wrapped
            ' server until it holds text.
            If String.IsNullOrEmpty(_encryptionKey) Then
                _encryptionKey = _communicationServer.EncryptionKey
            End If

            Return _encryptionKey
        End Get
        Set(value As String)
            _wasModified = True
            _encryptionKey = value

            If _propertyErrors.ContainsKey(NameOf(EncryptionKey)) Then
                _propertyErrors.Remove(NameOf(EncryptionKey))
            End If

            Try
                _communicationServer.EncryptionKey = value
            Catch ex As Exception
                _propertyErrors.Add(NameOf(EncryptionKey), ex.Message)
            End Try

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(EncryptionKey)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    ''' <summary>
    ''' Returns or sets the output file folder path. This is the location that events are written to. Maximum
    ''' length is 512 characters.
    ''' </summary>
    Public Property OutputFilePath As String
        Get
            If String.IsNullOrEmpty(_outputFilePath) Then
                _outputFilePath = _communicationServer.OutputFilePath
            End If

            Return _outputFilePath
        End Get
        Set(value As String)
            _wasModified = True
            _outputFilePath = value

            If _propertyErrors.ContainsKey(NameOf(OutputFilePath)) Then
                _propertyErrors.Remove(NameOf(OutputFilePath))
            End If

            Try
                _communicationServer.OutputFilePath = value
            Catch ex As Exception
                _propertyErrors.Add(NameOf(OutputFilePath), ex.Message)
            End Try

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(OutputFilePath)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    ''' <summary>
    ''' Returns or sets hostname or IP address of the SDK system. Maximum size is 128 characters.
    ''' </summary>
    Public Property UDPRemoteHost As String
        Get
            If String.IsNullOrEmpty(_udpRemoteHost) Then
                _udpRemoteHost = _communicationServer.UDPRemoteHost
            End If

            Return _udpRemoteHost
        End Get
        Set(value As String)
            _wasModified = True
            _udpRemoteHost = value

            If _propertyErrors.ContainsKey(NameOf(UDPRemoteHost)) Then
                _propertyErrors.Remove(NameOf(UDPRemoteHost))
            End If

            Try
                _communicationServer.UDPRemoteHost = value
            Catch ex As Exception
                _propertyErrors.Add(NameOf(UDPRemoteHost), ex.Message)
            End Try

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(UDPRemoteHost)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    ''' <summary>
    ''' Returns or sets the UDP port on the SDK system where events are sent. Valid range is 0 to 65535.
    ''' </summary>
    Public Property UDPRemotePort As Integer?
        Get
            ' Unlike ListenPort, the nullable ports use Is Nothing, so 0 is a real cached value
            ' and only a missing value triggers a reload.
            If _udpRemotePort Is Nothing Then
                _udpRemotePort = _communicationServer.UDPRemotePort
            End If

            Return _udpRemotePort
        End Get
        Set(value As Integer?)
            _wasModified = True
            _udpRemotePort = value

            If _propertyErrors.ContainsKey(NameOf(UDPRemotePort)) Then
                _propertyErrors.Remove(NameOf(UDPRemotePort))
            End If

            Try
                _communicationServer.UDPRemotePort = value
            Catch ex As Exception
                _propertyErrors.Add(NameOf(UDPRemotePort), ex.Message)
            End Try

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(UDPRemotePort)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    ''' <summary>
    ''' Returns or sets host name or IP address of the Door Access Control Server. Maximum
    ''' size is 128 characters.
    ''' </summary>
    Public Property UDPLocalHost As String
        Get
            If String.IsNullOrEmpty(_udpLocalHost) Then
                _udpLocalHost = _communicationServer.UDPLocalHost
            End If

            Return _udpLocalHost
        End Get
        Set(value As String)
            _wasModified = True
            _udpLocalHost = value

            If _propertyErrors.ContainsKey(NameOf(UDPLocalHost)) Then
                _propertyErrors.Remove(NameOf(UDPLocalHost))
            End If

            Try
                _communicationServer.UDPLocalHost = value
            Catch ex As Exception
                _propertyErrors.Add(NameOf(UDPLocalHost), ex.Message)
            End Try

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(UDPLocalHost)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

    ''' <summary>
    ''' Returns or sets the UDP port that events are received on by the Door Access Control Server. Valid
    ''' range is 0 to 65535.
    ''' </summary>
    Public Property UDPLocalPort As Integer?
        Get
            If _udpLocalPort Is Nothing Then
                _udpLocalPort = _communicationServer.UDPLocalPort
            End If

            Return _udpLocalPort
        End Get
        Set(value As Integer?)
            _wasModified = True
            _udpLocalPort = value

            If _propertyErrors.ContainsKey(NameOf(UDPLocalPort)) Then
                _propertyErrors.Remove(NameOf(UDPLocalPort))
            End If

            Try
                _communicationServer.UDPLocalPort = value
            Catch ex As Exception
                _propertyErrors.Add(NameOf(UDPLocalPort), ex.Message)
            End Try

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(UDPLocalPort)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End Set
    End Property

#End Region

#Region "DAT Factory Defaults"

    ''' <summary>
    ''' Reflects only the local flag. It can differ from the wrapped server's WasModified until
    ''' ResolveWasModified or ResetMembersFromBase re-syncs them.
    ''' </summary>
    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

#End Region

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Friend, so instances are created only inside this assembly, as GetCommunicationServers and
    ''' CreateCommunicationServer do. Each wrapper holds its own subscription to the wrapped
    ''' server's PropertyChanged, which Dispose removes.
    ''' </summary>
    Friend Sub New(communicationServer As CommunicationServer)
        AuroraUser.CheckThreadUser()

        _communicationServer = communicationServer
        AddHandler _communicationServer.PropertyChanged, AddressOf CommunicationServerPropertyChanged
        _name = communicationServer.Name
        _listenPort = communicationServer.ListenPort
        _encryptionLength = communicationServer.EncryptionLength
        _encryptionKey = communicationServer.EncryptionKey
        _outputFilePath = communicationServer.OutputFilePath
        _udpRemoteHost = communicationServer.UDPRemoteHost
        _udpRemotePort = communicationServer.UDPRemotePort
        _udpLocalHost = communicationServer.UDPLocalHost
        _udpLocalPort = communicationServer.UDPLocalPort
    End Sub

#End Region

#Region "Public Methods"

#Region "Query"

    ''' <summary>
    ''' Builds a new wrapper for every entry in the shared collection on each call. Wrappers from
    ''' two calls are therefore distinct objects that still compare equal by ID. Returns Nothing,
    ''' not an empty collection, when the shared collection itself is Nothing.
    ''' </summary>
    Public Shared Function GetCommunicationServers() As ObservableCollection(Of AuroraCommunicationServer)
        AuroraUser.CheckThreadUser()

        Dim currentUser = TryCast(Thread.CurrentPrincipal, AuroraUser)
        Dim communicationServers As ObservableCollection(Of AuroraCommunicationServer) = Nothing

        If currentUser IsNot Nothing Then
            currentUser.StartBaseClassOperation()
        End If

        Try
            If ApplicationSettings.CommunicationServers IsNot Nothing Then
                communicationServers = New ObservableCollection(Of AuroraCommunicationServer)(
                    ApplicationSettings.CommunicationServers.
                        Select(Function(cs) New AuroraCommunicationServer(cs)))
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If currentUser IsNot Nothing Then
                currentUser.EndBaseClassOperation()
            End If
        End Try

        Return communicationServers
    End Function

#End Region

#Region "Create"

    ''' <summary>
    ''' A Nothing or empty name is rejected before any operation starts. The server is created in
    ''' the shared collection, configured, wrapped and then saved. Because the wrapper is built
    ''' before Save, its local fields already hold the configured values. Omitted arguments give
    ''' port 3001 and AES256.
    ''' </summary>
    Public Shared Function CreateCommunicationServer(name As String, Optional listenPort As Integer = 3001,
                                                     Optional encryptionLength As AESKeyLength = AESKeyLength.AES256) As AuroraCommunicationServer
        AuroraUser.CheckThreadUser()

        If String.IsNullOrEmpty(name) Then
            Throw New ArgumentException("You must supply a host (name)", "Name")
        End If

        Dim newCommunicationServer As AuroraCommunicationServer = Nothing
        ' The principal is captured up front and handed back to EndBaseClassOperation, whereas
        ' Save, Refresh and GetCommunicationServers use the parameterless overload.
        Dim currentPrincipal As IPrincipal = Thread.CurrentPrincipal
        Dim currentUser = AuroraUser.GetCurrentAuroraUser()

        If currentUser IsNot Nothing Then
            currentUser.StartBaseClassOperation()
        End If

        ' A failure is held until the operation is ended, so EndBaseClassOperation runs before the
        ' exception reaches the caller.
        Dim thrownException As Exception = Nothing
        Dim newValue As CommunicationServer = Nothing

        Try
            newValue = ApplicationSettings.CommunicationServers.Create()
            newValue.Name = name
            newValue.ListenPort = listenPort
            newValue.EncryptionLength = encryptionLength
            newCommunicationServer = New AuroraCommunicationServer(newValue)
            ApplicationSettings.CommunicationServers.Save()
        Catch ex As Exception
            thrownException = ex
            ' The refused server leaves the shared list, so that it does not block later saves.
            If newValue IsNot Nothing AndAlso newValue.IsNew Then ApplicationSettings.CommunicationServers.Remove(newValue)
        End Try

        If currentUser IsNot Nothing Then
            currentUser.EndBaseClassOperation(currentPrincipal)
        End If

        If thrownException IsNot Nothing Then
            Throw thrownException
        Else
            Return newCommunicationServer
        End If
    End Function

#End Region

#Region "Save"

    ''' <summary>
    ''' Validates first, then saves through the shared collection. The local dirty flag is cleared
    ''' only after that save returns.
    ''' </summary>
    Public Sub Save()
        AuroraUser.CheckThreadUser()

        Dim currentUser = TryCast(Thread.CurrentPrincipal, AuroraUser)

        If currentUser IsNot Nothing Then
            currentUser.StartBaseClassOperation()
        End If

        Dim thrownException As Exception = Nothing

        Try
            ' CheckForErrors returns True when any property error is recorded, including errors
            ' left by setters. A value the wrapped server refused therefore blocks the save even
            ' if Validate reports nothing. The thrown message embeds [Error], one line per
            ' property.
            If Not CheckForErrors(thrownException) = True Then
                Valvivio.ApplicationSettings.CommunicationServers.Save()
                ClearWasModified()
            Else
                Throw New ValidationException(
                    String.Format("Could not save the communication server.{0}Please correct the following" +
                        " validation errors and try again: {0}{1}",
                        Environment.NewLine, [Error]))
            End If
        Catch ex As ValvivioConcurrencyException
            ' A concurrency conflict is replaced by a message that tells the user to refresh and
            ' decide whose changes to keep, the choice Refresh(keepChanges) takes.
            Throw New ValvivioConcurrencyException("Could not save the communication server. Another user has" +
                " made modifications to communication server that you have also modified. Please refresh the" +
                " communication server and indicate if you want to keep your changes or take the other user's" +
                " changes.")
        Catch ex As Exception
            thrownException = ex
            Throw thrownException
        Finally
            If currentUser IsNot Nothing Then
                currentUser.EndBaseClassOperation()
            End If
        End Try
    End Sub

#End Region

#Region "Delete"

    ''' <summary>
    ''' A disposed wrapper throws, while a wrapper whose wrapped server is already Nothing returns
    ''' quietly. On success the entry is removed from the shared collection, the collection is
    ''' saved, and this wrapper is disposed, which unsubscribes it. Any failure is rethrown only
    ''' after the operation has been ended.
    ''' </summary>
    Public Sub Delete()
        If disposedValue Then
            Throw New ObjectDisposedException("AuroraCommunicationServer")
        End If

        AuroraUser.CheckThreadUser()

        If _communicationServer Is Nothing Then
            Exit Sub
        End If

        Dim currentPrincipal As IPrincipal = Thread.CurrentPrincipal
        Dim currentUser = AuroraUser.GetCurrentAuroraUser()

        If currentUser IsNot Nothing Then
            currentUser.StartBaseClassOperation()
        End If

        Dim thrownException As Exception = Nothing

        Try
            Valvivio.ApplicationSettings.CommunicationServers.Remove(_communicationServer)
            Valvivio.ApplicationSettings.CommunicationServers.Save()
            Dispose()
        Catch ex As Exception
            thrownException = ex
        Finally
            If currentUser IsNot Nothing Then
                currentUser.EndBaseClassOperation(currentPrincipal)
            End If

            If thrownException IsNot Nothing Then
                Throw thrownException
            End If
        End Try
    End Sub

#End Region

#Region "Refresh"

    Public Sub Refresh()
        Refresh(False)
    End Sub

    ''' <summary>
    ''' Runs on the whole shared collection, not on this entry alone, and passes keepChanges
    ''' straight through. Any PropertyChanged the wrapped server raises as a result reaches this
    ''' wrapper through CommunicationServerPropertyChanged.
    ''' </summary>
    Public Sub Refresh(keepChanges As Boolean)
        AuroraUser.CheckThreadUser()

        Dim currentUser = TryCast(Thread.CurrentPrincipal, AuroraUser)

        If currentUser IsNot Nothing Then
            currentUser.StartBaseClassOperation()
        End If

        Try
            ApplicationSettings.CommunicationServers.Refresh(keepChanges)
        Catch ex As Exception
            Throw ex
        Finally
            If currentUser IsNot Nothing Then
                currentUser.EndBaseClassOperation()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Forces every local field back to the wrapped server's value. A property that currently has
    ''' an error raises no event here, because ClearErrors at the end raises one for it anyway.
    ''' Example: ListenPort was set to 70000 and has an error, while the base still holds 3001. The
    ''' field becomes 3001 with no event, then ClearErrors removes the error and raises ListenPort
    ''' once, followed by Error.
    ''' </summary>
    Protected Friend Sub ResetMembersFromBase()
        ' String.Compare treats Nothing and an empty string as different, so a change between the
        ' two is copied and announced.
        If String.Compare(_name, _communicationServer.Name) <> 0 Then
            _name = _communicationServer.Name

            If Not _propertyErrors.ContainsKey(NameOf(Name)) Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Name)))
            End If
        End If

        If _listenPort <> _communicationServer.ListenPort Then
            _listenPort = _communicationServer.ListenPort

            If Not _propertyErrors.ContainsKey(NameOf(ListenPort)) Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ListenPort)))
            End If
        End If

        If Not _encryptionLength = _communicationServer.EncryptionLength Then
            _encryptionLength = _communicationServer.EncryptionLength

            If Not _propertyErrors.ContainsKey(NameOf(EncryptionLength)) Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(EncryptionLength)))
            End If
        End If

        If String.Compare(_encryptionKey, _communicationServer.EncryptionKey) <> 0 Then
            _encryptionKey = _communicationServer.EncryptionKey

            If Not _propertyErrors.ContainsKey(NameOf(EncryptionKey)) Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(EncryptionKey)))
            End If
        End If

        If String.Compare(_outputFilePath, _communicationServer.OutputFilePath) <> 0 Then
            _outputFilePath = _communicationServer.OutputFilePath

            If Not _propertyErrors.ContainsKey(NameOf(OutputFilePath)) Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(OutputFilePath)))
            End If
        End If

        If String.Compare(_udpRemoteHost, _communicationServer.UDPRemoteHost) <> 0 Then
            _udpRemoteHost = _communicationServer.UDPRemoteHost

            If Not _propertyErrors.ContainsKey(NameOf(UDPRemoteHost)) Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(UDPRemoteHost)))
            End If
        End If

        ' Nullable.Equals counts two missing values as equal, and a missing value as unequal to
        ' any port.
        If Not Nullable.Equals(_udpRemotePort, _communicationServer.UDPRemotePort) Then
            _udpRemotePort = _communicationServer.UDPRemotePort

            If Not _propertyErrors.ContainsKey(NameOf(UDPRemotePort)) Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(UDPRemotePort)))
            End If
        End If

        If String.Compare(_udpLocalHost, _communicationServer.UDPLocalHost) <> 0 Then
            _udpLocalHost = _communicationServer.UDPLocalHost

            If Not _propertyErrors.ContainsKey(NameOf(UDPLocalHost)) Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(UDPLocalHost)))
            End If
        End If

        If Not Nullable.Equals(_udpLocalPort, _communicationServer.UDPLocalPort) Then
            _udpLocalPort = _communicationServer.UDPLocalPort

            If Not _propertyErrors.ContainsKey(NameOf(UDPLocalPort)) Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(UDPLocalPort)))
            End If
        End If

        ' WasModified is announced whenever the two flags differed, regardless of pending errors.
        If _wasModified <> _communicationServer.WasModified Then
            _wasModified = _communicationServer.WasModified

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End If

        If _propertyErrors.Keys.Count > 0 Then
            ClearErrors()

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf([Error])))
        End If
    End Sub

    ''' <summary>
    ''' Acts only when locally modified. The flag is cleared before RejectChanges, so that if the
    ''' wrapped server raises PropertyChanged while reverting, the handler takes its unmodified
    ''' branch and adopts the reverted values instead of writing the local ones back.
    ''' ResetMembersFromBase then copies every field and clears all errors, covering properties that
    ''' no event reported.
    ''' </summary>
    Public Sub Undo()
        If _wasModified Then
            ClearWasModified()
            _communicationServer.RejectChanges()
            ResetMembersFromBase()
        End If
    End Sub

    ''' <summary>
    ''' Raises WasModified only on an actual change from True to False.
    ''' </summary>
    Protected Friend Sub ClearWasModified()
        If _wasModified Then
            _wasModified = False
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        End If
    End Sub

    Protected Friend Sub ResolveWasModified()
        '  This means the user has reset the value of a property that they changed and the
        '  SDK has marked the object as modified.
        If _propertyErrors.Count > 0 Then
            ' A pending error forces the flag on, because a value the wrapped server refused can
            ' leave it unmodified while the local field differs. WasModified is raised here even
            ' if the flag was already True.
            _wasModified = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
        Else
            ' Without errors, the local flag simply mirrors the wrapped server's flag.
            If _wasModified <> _communicationServer.WasModified Then
                _wasModified = _communicationServer.WasModified
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WasModified)))
            End If
        End If
    End Sub

#End Region

#End Region

#Region "INotifyPropertyChanged Interface"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Handles changes raised by the wrapped server. For each known property, an unmodified wrapper
    ''' adopts the new value. A modified wrapper whose value differs re-applies its own value
    ''' through the public setter, which writes it into the wrapped server again, records any error
    ''' and raises the events. Example: another user's ListenPort of 3005 arrives. With no local
    ''' edits, _listenPort moves from 3001 to 3005 and ListenPort is raised. After a local edit to
    ''' 4000, the setter pushes 4000 back instead.
    ''' </summary>
    Private Sub CommunicationServerPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim propertyHasChanged As Boolean

        Select Case e.PropertyName
            Case NameOf(Name)
                ' VB's = on strings treats Nothing and an empty string as equal, so a switch
                ' between them is not adopted here, unlike in ResetMembersFromBase.
                If Not _wasModified AndAlso Not _name = _communicationServer.Name Then
                    _name = _communicationServer.Name
                    propertyHasChanged = True
                ElseIf Not _name = _communicationServer.Name Then
                    Me.Name = _name
                End If
            Case NameOf(ListenPort)
                If Not _wasModified AndAlso Not _listenPort = _communicationServer.ListenPort Then
                    _listenPort = _communicationServer.ListenPort
                    propertyHasChanged = True
                ElseIf Not _listenPort = _communicationServer.ListenPort Then
                    Me.ListenPort = _listenPort
                End If
            Case NameOf(EncryptionLength)
                If Not _wasModified AndAlso Not _encryptionLength = _communicationServer.EncryptionLength Then
                    _encryptionLength = _communicationServer.EncryptionLength
                    propertyHasChanged = True
                ElseIf Not _encryptionLength = _communicationServer.EncryptionLength Then
                    Me.EncryptionLength = _encryptionLength
                End If
            Case NameOf(EncryptionKey)
                If Not _wasModified AndAlso Not _
                      _encryptionKey = _communicationServer.EncryptionKey Then

                    _encryptionKey = _communicationServer.EncryptionKey
                    propertyHasChanged = True
                ElseIf Not _encryptionKey = _communicationServer.EncryptionKey Then
                    Me.EncryptionKey = _encryptionKey
                End If
            Case NameOf(OutputFilePath)
                If Not _wasModified AndAlso Not _
                      _outputFilePath = _communicationServer.OutputFilePath Then

                    _outputFilePath = _communicationServer.OutputFilePath
                    propertyHasChanged = True
                ElseIf Not _outputFilePath = _communicationServer.OutputFilePath Then
                    Me.OutputFilePath = _outputFilePath
                End If
            Case NameOf(UDPRemoteHost)
                If Not _wasModified AndAlso Not _
                      _udpRemoteHost = _communicationServer.UDPRemoteHost Then

                    _udpRemoteHost = _communicationServer.UDPRemoteHost
                    propertyHasChanged = True
                ElseIf Not _udpRemoteHost = _communicationServer.UDPRemoteHost Then
                    Me.UDPRemoteHost = _udpRemoteHost
                End If
            Case NameOf(UDPRemotePort)
                If Not _wasModified AndAlso Not _
                      Nullable.Equals(_udpRemotePort, _communicationServer.UDPRemotePort) Then

                    _udpRemotePort = _communicationServer.UDPRemotePort
                    propertyHasChanged = True
                ElseIf Not Nullable.Equals(_udpRemotePort, _communicationServer.UDPRemotePort) Then
                    Me.UDPRemotePort = _udpRemotePort
                End If
            Case NameOf(UDPLocalHost)
                If Not _wasModified AndAlso Not _
                      _udpLocalHost = _communicationServer.UDPLocalHost Then

                    _udpLocalHost = _communicationServer.UDPLocalHost
                    propertyHasChanged = True
                ElseIf Not _udpLocalHost = _communicationServer.UDPLocalHost Then
                    Me.UDPLocalHost = _udpLocalHost
                End If
            Case NameOf(UDPLocalPort)
                If Not _wasModified AndAlso Not _
                      Nullable.Equals(_udpLocalPort, _communicationServer.UDPLocalPort) Then

                    _udpLocalPort = _communicationServer.UDPLocalPort
                    propertyHasChanged = True
                ElseIf Not Nullable.Equals(_udpLocalPort, _communicationServer.UDPLocalPort) Then
                    Me.UDPLocalPort = _udpLocalPort
                End If
        End Select

        ' Only adopted values reach this block; re-applied local values already raised their own
        ' events through the setter.
        If propertyHasChanged = True Then
            ' An unmodified wrapper rejects pending changes in the wrapped server so its
            ' WasModified matches the local flag. Errors left from earlier edits are then dropped,
            ' since the adopted value replaces the values that caused them.
            If Not _wasModified And _communicationServer.WasModified Then
                _communicationServer.RejectChanges()
            End If

            If Not _wasModified And _propertyErrors.Count > 0 Then
                _propertyErrors.Clear()
            End If

            '  Only fire the property changed event if the property exists in this SDK object.
            If TypeDescriptor.GetProperties(Me)(e.PropertyName) IsNot Nothing Then
                If _propertyErrors.ContainsKey(e.PropertyName) Then
                    _propertyErrors.Remove(e.PropertyName)
                End If

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
            End If
        End If
    End Sub

#End Region

#Region "IEquatable Interface"

    ''' <summary>
    ''' A Nothing argument goes to Object.Equals, which returns False; otherwise only the IDs are
    ''' compared.
    ''' </summary>
    Public Overloads Function Equals(other As AuroraCommunicationServer) As Boolean _
      Implements IEquatable(Of AuroraCommunicationServer).Equals

        If other Is Nothing Then
            Return MyBase.Equals(other)
        Else
            Return Object.Equals(Me.ID, other.ID)
        End If
    End Function

    ''' <summary>
    ''' Lets a wrapper be matched directly against a Guid, for example when searching a list by ID.
    ''' </summary>
    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Object.Equals(Me.ID, other)
    End Function

    ''' <summary>
    ''' Accepts either a wrapper or a raw CommunicationServer and compares IDs. Because other is
    ''' typed Object, other.ID is resolved late-bound, so the same line serves both types. Any other
    ''' type is never equal.
    ''' </summary>
    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then
            Return MyBase.Equals(other)
        ElseIf TypeOf (other) IsNot AuroraCommunicationServer AndAlso
                  TypeOf (other) IsNot CommunicationServer Then

            Return False
        Else
            Return Object.Equals(Me.ID, other.ID)
        End If
    End Function

    ''' <summary>
    ''' Hashes the ID so that hash-based collections agree with the ID-based Equals overloads.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode()
    End Function

#End Region

#Region "IDataErrorInfo Interface"

    ''' <summary>
    ''' Builds one line per recorded error in the form "(server name) property: message". Example:
    ''' Name "Main" with a ListenPort error "Out of range" gives "(Main) ListenPort: Out of range"
    ''' followed by a newline. With no errors the result is an empty string. Reading Name here can
    ''' itself refill _name from the wrapped server.
    ''' </summary>
    ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Dim sb As New Text.StringBuilder

            For Each key As String In _propertyErrors.Keys
                sb.AppendLine(
                    String.Format(
                        "({2}) {0}: {1}", key, _propertyErrors.Item(key), Name))
            Next

            Return sb.ToString
        End Get
    End Property

    ''' <summary>
    ''' Returns String.Empty for a property with no recorded error, which bindings read as valid.
    ''' </summary>
    ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors.Item(propertyName)
            Else
                Return String.Empty
            End If
        End Get
    End Property

#End Region

#Region "Helper/Public Methods"

    ''' <summary>
    ''' Runs the wrapped server's validation inside a base-class operation, which adds newly
    ''' reported errors to _propertyErrors and raises their property events before the count is
    ''' read. Errors already recorded are never removed here. A property therefore stays in error
    ''' until a setter, ClearErrors or a reset clears it.
    ''' </summary>
    Public ReadOnly Property HasErrors As Boolean
        Get
            AuroraUser.CheckThreadUser()

            Dim currentUser = TryCast(Thread.CurrentPrincipal, AuroraUser)
            Dim caughtEx As Exception = Nothing

            If currentUser IsNot Nothing Then
                currentUser.StartBaseClassOperation()
            End If

            ' CheckForErrors throws its own failures, so the operation is ended in Finally.
            Try
                CheckForErrors(caughtEx)
            Finally
                If currentUser IsNot Nothing Then
                    currentUser.EndBaseClassOperation()
                End If
            End Try

            If caughtEx IsNot Nothing Then
                Throw caughtEx
            End If

            Return _propertyErrors.Count > 0
        End Get
    End Property

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Collects the wrapped server's validation results. A single result can name several
    ''' properties, and each receives the same message through ErrorDetected. The return value
    ''' counts setter errors as well as validation ones. When the wrapped server is Nothing, no
    ''' validation runs and only existing errors count.
    ''' </summary>
    Friend Function CheckForErrors(caughtEx As Exception) As Boolean
        If _communicationServer IsNot Nothing Then
            Try
                Dim resultErrors As New List(Of ValvivioValidationError)
                _communicationServer.Validate(resultErrors)

                For Each errorResult In resultErrors
                    For Each propertyName In errorResult.PropertyNames
                        ErrorDetected(propertyName, errorResult.ErrorMessage)
                    Next
                Next
            Catch ex As Exception
                caughtEx = ex
            End Try

            If caughtEx IsNot Nothing Then
                Throw caughtEx
            End If
        End If

        Return _propertyErrors.Count > 0
    End Function

    ''' <summary>
    ''' The first message recorded for a property wins, and blank messages are ignored. Names that
    ''' are not properties of this class, checked through TypeDescriptor, are dropped, so only this
    ''' class's property names appear in Error. Raising the property's name makes bound controls
    ''' query Item again.
    ''' </summary>
    Friend Sub ErrorDetected(propertyName As String, errorMessage As String)
        If Not _propertyErrors.ContainsKey(propertyName) And
            Not String.IsNullOrWhiteSpace(errorMessage) Then

            If Not TypeDescriptor.GetProperties(Me)(propertyName) Is Nothing Then
                If Not _propertyErrors.ContainsKey(propertyName) Then
                    _propertyErrors(propertyName) = errorMessage
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
                End If
            End If
        End If
    End Sub

    Friend Sub ClearErrors()
        ' Keys are copied before Clear so that each property that had an error can still be
        ' announced afterwards, letting bound controls drop their error display.
        Dim propertyNames As List(Of String) = _propertyErrors.Keys.ToList

        _propertyErrors.Clear()

        For Each propertyName In propertyNames
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        Next
    End Sub

#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Set by Dispose(Boolean) on every call. Delete checks it to refuse work on a disposed
    ''' wrapper.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Unhooking the handler stops the wrapped server, which can stay in the shared collection,
        ' from calling back into this wrapper. The reference is then released.
        If Not Me.disposedValue Then
            If disposing Then
                If _communicationServer IsNot Nothing Then
                    RemoveHandler _communicationServer.PropertyChanged, AddressOf CommunicationServerPropertyChanged

                    _communicationServer = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
        GC.Collect()
    End Sub

#End Region

End Class
