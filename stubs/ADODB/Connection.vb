' Stand-in for Microsoft ADO (the ADODB COM library) over PostgreSQL/Npgsql: the Connection.
' It takes the ADO connection string the program builds (Provider=SQLOLEDB.1;Password=...;
' User ID=...;Initial Catalog=...;Data Source=host[\instance][,port]), opens an Npgsql
' connection with DateStyle 'ISO, DMY', rewrites the SQL Server dialect (SqlServerDialect.vb)
' and reads every result fully into memory (a client cursor). BACKUP DATABASE x TO DISK = 'file'
' runs PostgreSQL's pg_dump into the file.

Imports System.Collections.Generic
Imports Npgsql

Namespace ADODB

    Public Class Connection

        Private _cn As NpgsqlConnection
        Private _tx As NpgsqlTransaction
        Private ReadOnly _procKinds As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Kept as given, password included (Persist Security Info).</summary>
        Public Property ConnectionString As String = ""
        Public Property ConnectionTimeout As Integer = 15
        Public Property CommandTimeout As Integer = 30
        ''' <summary>
        ''' Never read: every result is loaded whole into memory even with adUseServer, which is
        ''' also ADO's default.
        ''' </summary>
        Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer

        ''' <summary>
        ''' Setting it does not switch the connection's database as it does in ADO; Open only stores
        ''' the catalog from the connection string here.
        ''' </summary>
        Public Property DefaultDatabase As String

        Public ReadOnly Property State As Integer
            Get
                Return If(_cn Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        Public Sub Open(Optional ConnectionString As String = Nothing)
            If _cn IsNot Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
            If Not String.IsNullOrEmpty(ConnectionString) Then Me.ConnectionString = ConnectionString
            Dim b = ToNpgsql(Me.ConnectionString)
            Dim cn As New NpgsqlConnection(b.ConnectionString)
            cn.Open()
            Using cmd As New NpgsqlCommand("SET DateStyle = 'ISO, DMY'", cn)
                cmd.ExecuteNonQuery()
            End Using
            _cn = cn
            DefaultDatabase = b.Database
        End Sub

        Public Sub Close()
            If _cn Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            _cn.Close()
            _cn = Nothing
            _tx = Nothing
        End Sub

        Public Function Execute(CommandText As String) As Recordset
            Dim backup = Text.RegularExpressions.Regex.Match(CommandText, "^\s*BACKUP\s+DATABASE\s+\[?(\w+)\]?\s+TO\s+DISK\s*=\s*'([^']+)'", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If backup.Success Then Return Copiar(backup.Groups(1).Value, backup.Groups(2).Value.Replace("\"c, "/"c))
            Return Run(Rewrite(CommandText), Nothing)
        End Function

        ''' <summary>BACKUP DATABASE ... TO DISK: PostgreSQL's pg_dump writes the database to the file.</summary>
        Friend Function Copiar(database As String, arquivo As String) As Recordset
            Dim b = ToNpgsql(ConnectionString)
            Dim info As New Diagnostics.ProcessStartInfo("pg_dump", String.Format("-h {0} -p {1} -U ""{2}"" --no-owner -f ""{3}"" ""{4}""", b.Host, b.Port, b.Username, arquivo, database)) With {
                .UseShellExecute = False, .RedirectStandardError = True}
            info.EnvironmentVariables("PGPASSWORD") = b.Password
            Using dump = Diagnostics.Process.Start(info)
                Dim erros = dump.StandardError.ReadToEnd()
                dump.WaitForExit()
                If dump.ExitCode <> 0 Then Throw New InvalidOperationException(erros)
            End Using
            Return New Recordset With {.ActiveConnection = Me}
        End Function

        Friend Function Rewrite(sql As String, Optional positional As Boolean = False) As String
            Return SqlServerDialect.Rewrite(sql, AddressOf ProcKind, positional)
        End Function

        ''' <summary>
        ''' Always returns 1, where ADO returns the nesting level; a second call while a transaction
        ''' is open goes to Npgsql, which does not nest transactions.
        ''' </summary>
        Public Function BeginTrans() As Integer
            _tx = Opened().BeginTransaction()
            Return 1
        End Function

        Public Sub CommitTrans()
            If _tx Is Nothing Then Throw New InvalidOperationException("No transaction is active.")
            _tx.Commit()
            _tx = Nothing
        End Sub

        Public Sub RollbackTrans()
            If _tx Is Nothing Then Throw New InvalidOperationException("No transaction is active.")
            _tx.Rollback()
            _tx = Nothing
        End Sub

        Private Function Opened() As NpgsqlConnection
            If _cn Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            Return _cn
        End Function

        ''' <summary>
        ''' Runs PostgreSQL text and reads the first result that has columns into a Recordset
        ''' (closed when there is none). Inside a transaction each statement runs under a savepoint,
        ''' so that a failed statement leaves the transaction usable, as on SQL Server.
        ''' </summary>
        Friend Function Run(sql As String, parameters As IEnumerable(Of NpgsqlParameter), Optional into As Recordset = Nothing) As Recordset
            Dim rs = If(into, New Recordset)
            Using cmd As New NpgsqlCommand(sql, Opened(), _tx)
                cmd.CommandTimeout = Math.Max(0, CommandTimeout)
                If parameters IsNot Nothing Then
                    For Each p In parameters
                        cmd.Parameters.Add(p)
                    Next
                End If
                If _tx IsNot Nothing Then _tx.Save("adodb_stmt")
                Try
                    Using rd = cmd.ExecuteReader()
                        Do
                            If rd.FieldCount > 0 Then
                                rs.Load(rd)
                                Exit Do
                            End If
                        Loop While rd.NextResult()
                    End Using
                    If _tx IsNot Nothing Then _tx.Release("adodb_stmt")
                Catch When _tx IsNot Nothing
                    _tx.Rollback("adodb_stmt")
                    Throw
                End Try
            End Using
            rs.ActiveConnection = Me
            Return rs
        End Function

        ''' <summary>"p" for a PostgreSQL procedure (CALL), "f" for a function (SELECT * FROM).</summary>
        Private Function ProcKind(name As String) As String
            Dim kind As String = Nothing
            If Not _procKinds.TryGetValue(name, kind) Then
                Using cmd As New NpgsqlCommand("SELECT prokind::text FROM pg_proc WHERE proname = lower(@n) ORDER BY prokind DESC LIMIT 1", Opened(), _tx)
                    cmd.Parameters.AddWithValue("n", name)
                    kind = If(TryCast(cmd.ExecuteScalar(), String), "p")
                End Using
                _procKinds(name) = kind
            End If
            Return kind
        End Function

        ''' <summary>Maps the ADO / SqlClient keys to Npgsql's; Data Source may be "host[\instance][,port]".</summary>
        Private Function ToNpgsql(ado As String) As NpgsqlConnectionStringBuilder
            Dim b As New NpgsqlConnectionStringBuilder With {.Port = 5432}
            For Each part In ado.Split(";"c)
                Dim i = part.IndexOf("="c)
                If i < 0 Then Continue For
                Dim value = part.Substring(i + 1).Trim()
                Select Case part.Substring(0, i).Trim().ToLowerInvariant()
                    Case "data source", "server", "host", "address", "addr"
                        Dim hostPort = value.Split(","c)
                        If hostPort.Length > 1 Then b.Port = CInt(hostPort(1).Trim())
                        Dim host = hostPort(0).Split("\"c)(0).Trim()
                        b.Host = If(host = "." OrElse host.ToLowerInvariant() = "(local)", "localhost", host)
                    Case "port" : b.Port = CInt(value)
                    Case "initial catalog", "database" : b.Database = value
                    Case "user id", "uid", "user", "username" : b.Username = value
                    Case "password", "pwd" : b.Password = value
                End Select
            Next
            b.Timeout = Math.Min(Math.Max(ConnectionTimeout, 0), 1024)
            ' master.sysprocesses (sqlserver_compat.sql) reads program_name|hostprocess from here.
            Dim entry = Reflection.Assembly.GetEntryAssembly()
            Dim app = If(entry Is Nothing, "ADODB", entry.GetName().Name)
            b.ApplicationName = app & "|" & Diagnostics.Process.GetCurrentProcess().Id
            Return b
        End Function

    End Class

End Namespace
