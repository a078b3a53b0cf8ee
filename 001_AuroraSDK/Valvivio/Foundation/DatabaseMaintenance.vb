Imports System.Security

''' <summary>Where the database backups go; only the Master user may read or change it.</summary>
Public NotInheritable Class DatabaseMaintenance

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Throws SecurityException when the thread has no ValvivioPrincipal or it is not the Master
    ''' user. Both public methods call this before touching the table.
    ''' </summary>
    Private Shared Sub CheckMaster()
        Dim p = ValvivioPrincipal.Current
        If p Is Nothing OrElse Not p.IsMaster Then Throw New SecurityException("Only the Master user may do this.")
    End Sub

    Public Shared Function GetDatabaseBackupLocation() As String
        CheckMaster()
        Return CStr(Db.Scalar("SELECT backup_location FROM database_maintenance"))
    End Function

    Public Shared Sub SetDatabaseBackupLocation(newDatabaseBackupLocation As String)
        CheckMaster()
        ' No WHERE clause, so every row of database_maintenance gets the location, and last_update
        ' gets the database server's clock.
        Db.Execute("UPDATE database_maintenance SET backup_location = @p0, last_update = clock_timestamp()", newDatabaseBackupLocation)
    End Sub

End Class
