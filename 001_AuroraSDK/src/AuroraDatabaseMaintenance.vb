' Reads and writes the database backup location through Valvivio.DatabaseMaintenance for the
' thread's user. Each method first calls AuroraUser.CheckThreadUser. When the thread's
' CurrentPrincipal is an AuroraUser, the Valvivio call is placed between StartBaseClassOperation
' and EndBaseClassOperation, and the end call sits in Finally so it runs even when the call fails.
' A SecurityException from Valvivio is replaced by one that names the Master user.
Imports System.Threading.Thread
Imports System.Security

''' <summary>
''' Provides the interface for database Maintenance procedures.
''' </summary>
''' <remarks></remarks>
Public Class AuroraDatabaseMaintenance

    ''' <summary>
    ''' Get the database backup location.
    ''' </summary>
    ''' <returns>Database backup location.</returns>
    Public Shared Function GetDatabaseBackupLocation() As String

        AuroraUser.CheckThreadUser()

        Dim dbBackupLocation As String

        Dim currentUser As AuroraUser = TryCast(CurrentPrincipal, AuroraUser)
        ' TryCast gives Nothing for any other principal type, so both bracketing calls are skipped
        ' and the Valvivio call runs without them.
        If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()
        Try
            dbBackupLocation = Valvivio.DatabaseMaintenance.GetDatabaseBackupLocation
        Catch ex As SecurityException
            Throw New SecurityException("Only Master user can view the Aurora database backup location.")
        Catch ex As Exception
            Throw ex
        Finally
            If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
        End Try
        Return dbBackupLocation
    End Function

    ''' <summary>
    ''' Set the database backup location.
    ''' </summary>
    ''' <param name="newDatabaseBackupLocation">New database backup location.</param>
    Public Shared Sub SetDatabaseBackupLocation(ByVal newDatabaseBackupLocation As String)
        AuroraUser.CheckThreadUser()

        Dim currentUser As AuroraUser = TryCast(CurrentPrincipal, AuroraUser)
        If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()
        Try
            ' A null or empty location is sent as "L" instead of being passed through.
            If newDatabaseBackupLocation Is Nothing OrElse String.IsNullOrEmpty(newDatabaseBackupLocation) Then
                newDatabaseBackupLocation = "L"
            End If
            Valvivio.DatabaseMaintenance.SetDatabaseBackupLocation(newDatabaseBackupLocation)
        Catch ex As SecurityException
            Throw New SecurityException("Only Master user can change the Aurora database backup location.")
        Catch ex As Exception
            Throw ex
        Finally
            If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
        End Try
    End Sub

End Class
