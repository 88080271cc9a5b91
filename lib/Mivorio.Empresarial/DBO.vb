Imports System.Dynamic

Namespace Mivorio.Empresarial.DBO

    ''' <summary>
    ''' Data access of the framework: runs SQL on a connection of its own, through ADODB.
    ''' </summary>
    Public Class RepositorioBase

        Private ReadOnly _connectionString As String

        Public Sub New(connectionString As String)
            _connectionString = connectionString
        End Sub

        ''' <summary>
        ''' Each call opens a fresh connection, which the caller has to close.
        ''' </summary>
        Protected Function AbrirConexao() As ADODB.Connection
            Dim cn As New ADODB.Connection
            cn.ConnectionString = _connectionString
            cn.Open()
            Return cn
        End Function

        ''' <summary>Runs SQL; its "?" placeholders take the parameters in order.</summary>
        Public Sub ExecutarComando(sql As String, ParamArray parametros As Object())
            ' The connection lives only for this one command and is closed in Finally even when
            ' the SQL fails, so no call shares a connection or a transaction with another.
            Dim cn = AbrirConexao()
            Try
                ' A call with no extra arguments gets an empty array, not Nothing, so the SQL goes
                ' straight to the connection; with arguments a command binds them.
                If parametros.Length = 0 Then
                    cn.Execute(sql)
                Else
                    Comando(cn, sql, parametros).Execute()
                End If
            Finally
                cn.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Parameters bind by position: the names p0, p1… only label them, so the argument order
        ''' must follow the order of the "?" in the SQL. A value used in two places must be passed
        ''' twice.
        ''' </summary>
        Friend Shared Function Comando(cn As ADODB.Connection, sql As String, ParamArray parametros As Object()) As ADODB.Command
            Dim cmd As New ADODB.Command With {.ActiveConnection = cn, .CommandText = sql}
            For i = 0 To parametros.Length - 1
                cmd.Parameters.AddWithValue("p" & i, parametros(i))
            Next
            Return cmd
        End Function

        Public Sub Query(sql As String)
            ExecutarComando(sql)
        End Sub

        ''' <summary>
        ''' Reads the whole result into memory before the connection closes, so callers can
        ''' enumerate the rows afterwards. Each row keeps the columns in select order.
        ''' </summary>
        Private Function Consultar(sql As String, parametros As Object()) As List(Of Dictionary(Of String, Object))
            Dim linhas As New List(Of Dictionary(Of String, Object))
            Dim cn = AbrirConexao()
            Try
                Dim rs = Comando(cn, sql, parametros).Execute()
                Do While Not rs.EOF
                    ' Case-insensitive keys, so cd_id and CD_ID find the same column; when two
                    ' columns share a name, the later one overwrites the earlier.
                    Dim linha As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i = 0 To rs.Fields.Count - 1
                        linha(rs.Fields(i).Name) = rs.Fields(i).Value
                    Next
                    linhas.Add(linha)
                    rs.MoveNext()
                Loop
                rs.Close()
            Finally
                cn.Close()
            End Try
            Return linhas
        End Function

        Private Shared Function Converter(Of T)(valor As Object) As T
            ' Nothing or DBNull returns Nothing, which for a value type is its default: for
            ' Integer, a NULL result reads as 0.
            If valor Is Nothing OrElse IsDBNull(valor) Then Return Nothing
            Return CType(valor, T)
        End Function

        ''' <summary>The first column of the first row, or Nothing when there is no row.</summary>
        Public Function BuscarPorQuery(Of T)(sql As String, ParamArray parametros As Object()) As T
            Dim linhas = Consultar(sql, parametros)
            ' No row gives T's default as well, e.g. 0 for Integer, the same as a NULL value.
            If linhas.Count = 0 Then Return Nothing
            ' Values.First() is the first column in select order, whatever its name.
            Return Converter(Of T)(linhas(0).Values.First())
        End Function

        ''' <summary>The first row, its columns read as members, or Nothing when there is no row.</summary>
        Public Function BuscarPorQuery(sql As String, ParamArray parametros As Object()) As Object
            ' The SQL itself is not limited; every row is read and only the first is kept.
            Return BuscarTodosPorQuery(sql, parametros).FirstOrDefault()
        End Function

        ''' <summary>The first column of every row.</summary>
        Public Function BuscarTodosPorQuery(Of T)(sql As String, ParamArray parametros As Object()) As IEnumerable(Of T)
            ' ToList takes a snapshot, since the connection is already closed when the caller
            ' enumerates.
            Return Consultar(sql, parametros).Select(Function(linha) Converter(Of T)(linha.Values.First())).ToList()
        End Function

        ''' <summary>Every row, its columns read as members.</summary>
        Public Function BuscarTodosPorQuery(sql As String, ParamArray parametros As Object()) As IEnumerable(Of Object)
            ' Wrapping each dictionary in LinhaConsulta lets callers write linha.CD_ID late-bound.
            Return Consultar(sql, parametros).Select(Function(linha) CObj(New LinhaConsulta(linha))).ToList()
        End Function

    End Class

    ''' <summary>A row whose columns are read late-bound by name, in any case.</summary>
    Public Class LinhaConsulta
        Inherits DynamicObject

        Private ReadOnly _valores As Dictionary(Of String, Object)

        Public Sub New(valores As Dictionary(Of String, Object))
            _valores = valores
        End Sub

        Public ReadOnly Property Valores As Dictionary(Of String, Object)
            Get
                Return _valores
            End Get
        End Property

        ''' <summary>
        ''' An unknown column name returns False, so late-bound access to it throws at run time
        ''' instead of yielding Nothing.
        ''' </summary>
        Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
            Return _valores.TryGetValue(binder.Name, result)
        End Function
    End Class

    ''' <summary>The repository of the ERP's own database, the one the program connected to.</summary>
    Public Class RepositorioBaseEmpresarial
        Inherits RepositorioBase

        ''' <summary>
        ''' Shared and set by BancoContexto; an instance reads it once, at construction, and keeps
        ''' that string even if the property changes later.
        ''' </summary>
        Public Shared Property ConnectionStringPadrao As String

        Public Sub New()
            MyBase.New(ConnectionStringPadrao)
        End Sub

        ''' <summary>
        ''' Creates a new instance on each call; nothing is cached.
        ''' </summary>
        Public Shared Function ObterInstancia() As RepositorioBaseEmpresarial
            Return New RepositorioBaseEmpresarial()
        End Function
    End Class

End Namespace

Namespace Mivorio.Empresarial.Repositorio

    ''' <summary>
    ''' Same repository under the Repositorio namespace, with no members of its own.
    ''' </summary>
    Public Class RepositorioBase
        Inherits DBO.RepositorioBaseEmpresarial
    End Class

End Namespace
