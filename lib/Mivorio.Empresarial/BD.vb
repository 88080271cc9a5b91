Imports LinqToDB.Configuration
Imports Mivorio.Empresarial.BD.Tabelas.MercosMobile

Namespace Mivorio.Empresarial.BD

    Public Interface IBancoContexto
        Sub ExecutarComando(sql As String)
        Function ObterNovaConexao() As ADODB.Connection
    End Interface

    ''' <summary>
    ''' The ERP's database context: the connection options the program built, its tables and commands.
    ''' </summary>
    Public Class BancoContexto
        Implements IBancoContexto

        Private ReadOnly _repositorio As DBO.RepositorioBase

        Public ReadOnly Property ConnectionString As String

        Public Sub New(opcoes As LinqToDbConnectionOptions)
            ConnectionString = opcoes.ConnectionString
            DBO.RepositorioBaseEmpresarial.ConnectionStringPadrao = ConnectionString
            _repositorio = New DBO.RepositorioBase(ConnectionString)
        End Sub

        Public Sub ExecutarComando(sql As String) Implements IBancoContexto.ExecutarComando
            _repositorio.ExecutarComando(sql)
        End Sub

        ''' <summary>A new open connection to the same database.</summary>
        Public Function ObterNovaConexao() As ADODB.Connection Implements IBancoContexto.ObterNovaConexao
            Dim cn As New ADODB.Connection
            cn.ConnectionString = ConnectionString
            cn.Open()
            Return cn
        End Function

        Public ReadOnly Property EmpresasEcommerceLogErros As IEnumerable(Of EmpresaEcommerceLogErro)
            Get
                Throw New NotImplementedException()
            End Get
        End Property

    End Class

End Namespace
