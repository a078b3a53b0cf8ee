Namespace DAL

    ''' <summary>
    ''' The store: PostgreSQL through Npgsql, read and written as DataTables with parameterised
    ''' commands. Values are passed as @p0, @p1, ... in the order given.
    ''' </summary>
    Public NotInheritable Class Db

        ''' <summary>
        ''' Read by ConnectionString only when the program's configuration has no connection string
        ''' named Aurora.
        ''' </summary>
        Private Const DefaultConnectionString As String = "Host=localhost;Database=aurora;Username=aurora;Password=aurora"
        ''' <summary>
        ''' Set once the schema script has run in this process. It is read outside SchemaLock as a
        ''' fast path and read again inside it, so two threads that both see False run the script
        ''' only once.
        ''' </summary>
        Private Shared _schemaReady As Boolean
        Private Shared ReadOnly SchemaLock As New Object

        Private Sub New()
        End Sub

        ''' <summary>The connection string named Aurora in the program's .config, else the local default.</summary>
        Public Shared ReadOnly Property ConnectionString As String
            Get
                Dim setting = System.Configuration.ConfigurationManager.ConnectionStrings("Aurora")
                Return If(setting IsNot Nothing, setting.ConnectionString, DefaultConnectionString)
            End Get
        End Property

        ''' <summary>An open connection, with the schema applied once per process.</summary>
        Public Shared Function Open() As NpgsqlConnection
            ' Every failure path below disposes the connection, so the caller owns and must
            ' dispose it only once Open returns.
            Dim conn As New NpgsqlConnection(ConnectionString)
            Try
                ' Npgsql, socket and timeout failures become
                ' ValvivioDatabaseConnectionLostException, which DatabaseState.CheckConnection
                ' turns into False.
                conn.Open()
            Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex Is Net.Sockets.SocketException OrElse TypeOf ex Is TimeoutException
                conn.Dispose()
                Throw New ValvivioDatabaseConnectionLostException("Unable to connect to the Aurora database.", ex)
            End Try
            Try
                ' A failing schema script disposes the connection and rethrows, and _schemaReady
                ' stays False, so the next Open runs the script again.
                EnsureSchema(conn)
            Catch
                conn.Dispose()
                Throw
            End Try
            Return conn
        End Function

        Private Shared Sub EnsureSchema(conn As NpgsqlConnection)
            If _schemaReady Then Return
            SyncLock SchemaLock
                If _schemaReady Then Return
                Dim script As String
                ' The script is the embedded resource Valvivio.Schema.sql. It is sent as one
                ' command between the advisory lock and unlock, so all three run on the same
                ' session.
                Using stream = GetType(Db).Assembly.GetManifestResourceStream("Valvivio.Schema.sql"), reader As New IO.StreamReader(stream)
                    script = reader.ReadToEnd()
                End Using
                ' Every statement of the script is idempotent; the lock keeps two processes apart.
                Using cmd As New NpgsqlCommand("SELECT pg_advisory_lock(7301); " & script & "; SELECT pg_advisory_unlock(7301);", conn)
                    cmd.ExecuteNonQuery()
                End Using
                ' Reached only after the whole script succeeded.
                _schemaReady = True
            End SyncLock
        End Sub

        Public Shared Function Command(conn As NpgsqlConnection, sql As String, ParamArray args() As Object) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sql, conn)
            ' A call that passes Nothing as the only ParamArray argument arrives here as args =
            ' Nothing. It still binds @p0, to DBNull, instead of binding no parameter.
            If args Is Nothing Then args = New Object() {Nothing}
            For i = 0 To args.Length - 1
                ' Names follow argument order: Command(conn, "DELETE FROM credential WHERE id =
                ' @p0", id) binds id as p0.
                cmd.Parameters.AddWithValue("p" & i, ToDbValue(args(i)))
            Next
            Return cmd
        End Function

        Friend Shared Function ToDbValue(value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            ' Enums are stored as their number: a value whose underlying integer is 2 is written
            ' as the integer 2.
            If TypeOf value Is [Enum] Then Return Convert.ToInt32(value)
            Return value
        End Function

        ''' <summary>Rows of a query, with the key and schema of the table they come from.</summary>
        Public Shared Function Table(sql As String, ParamArray args() As Object) As DataTable
            ' Each call opens and closes its own connection, so Table, Execute and Scalar never
            ' join a caller's transaction. Work inside a transaction uses Command on the caller's
            ' connection instead.
            Using conn = Open(), cmd = Command(conn, sql, args), adapter As New NpgsqlDataAdapter(cmd)
                Dim dt As New DataTable
                ' AddWithKey brings the source table's primary key and column nullability into dt,
                ' which the loop below relies on.
                adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                Try
                    adapter.Fill(dt)
                Catch ex As PostgresException
                    Throw New ValvivioDatabaseException(ex.Message, ex)
                End Try
                ' The store enforces NOT NULL; here a value may be missing until the entity is validated.
                For Each col As DataColumn In dt.Columns
                    ' The NOT NULL rule is kept in the column's "NotNull" extended property before
                    ' AllowDBNull is relaxed.
                    col.ExtendedProperties("NotNull") = Not col.AllowDBNull
                    col.AllowDBNull = True
                Next
                Return dt
            End Using
        End Function

        Public Shared Function Execute(sql As String, ParamArray args() As Object) As Integer
            Using conn = Open(), cmd = Command(conn, sql, args)
                Try
                    ' The number of rows affected.
                    Return cmd.ExecuteNonQuery()
                Catch ex As PostgresException
                    Throw New ValvivioDatabaseException(ex.Message, ex)
                End Try
            End Using
        End Function

        Public Shared Function Scalar(sql As String, ParamArray args() As Object) As Object
            Using conn = Open(), cmd = Command(conn, sql, args)
                Try
                    Dim value = cmd.ExecuteScalar()
                    ' With no row ExecuteScalar returns Nothing, and with a NULL first column it
                    ' returns DBNull. The caller gets Nothing in both cases.
                    Return If(value Is DBNull.Value, Nothing, value)
                Catch ex As PostgresException
                    Throw New ValvivioDatabaseException(ex.Message, ex)
                End Try
            End Using
        End Function

    End Class

    Public NotInheritable Class DbExtensions

        Private Sub New()
        End Sub

        Public NotInheritable Class DatabaseState

            Private Sub New()
            End Sub

            ''' <summary>True when the store answers.</summary>
            Public Shared Function CheckConnection() As Boolean
                Try
                    Using conn = Db.Open()
                        ' Open either returns an opened connection or throws. Other failures, such
                        ' as an error in the schema script, propagate instead of giving False.
                        Return conn.State = ConnectionState.Open
                    End Using
                Catch ex As ValvivioDatabaseConnectionLostException
                    Return False
                End Try
            End Function

        End Class

    End Class

End Namespace
