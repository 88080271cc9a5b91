Imports LinqToDB.Configuration
Imports Mivorio.Empresarial.BD.Tabelas.MercosMobile

Namespace Mivorio.Empresarial.BD

    ''' <summary>
    ''' Abstraction of the two database services BancoContexto provides: running a command and
    ''' handing out a connection the caller opens for itself.
    ''' </summary>
    Public Interface IBancoContexto
        Sub ExecutarComando(sql As String)
        Function ObterNovaConexao() As ADODB.Connection
    End Interface

    ''' <summary>
    ''' The ERP's database context: the connection options the program built, its tables and commands.
    ''' </summary>
    Public Class BancoContexto
        Implements IBancoContexto

        ''' <summary>
        ''' Repository built on the context's connection string; every command and table read of
        ''' this class goes through it.
        ''' </summary>
        Private ReadOnly _repositorio As DBO.RepositorioBase

        Public ReadOnly Property ConnectionString As String

        Public Sub New(opcoes As LinqToDbConnectionOptions)
            ConnectionString = opcoes.ConnectionString
            ' Sets the shared default, so every RepositorioBaseEmpresarial created afterwards
            ' (ObterInstancia included) reaches this same database. Building a second context with
            ' other options repoints those later instances too.
            DBO.RepositorioBaseEmpresarial.ConnectionStringPadrao = ConnectionString
            _repositorio = New DBO.RepositorioBase(ConnectionString)
        End Sub

        Public Sub ExecutarComando(sql As String) Implements IBancoContexto.ExecutarComando
            _repositorio.ExecutarComando(sql)
        End Sub

        ''' <summary>A new open connection to the same database.</summary>
        Public Function ObterNovaConexao() As ADODB.Connection Implements IBancoContexto.ObterNovaConexao
            ' The returned connection is already open and belongs to the caller, who must close
            ' it; unlike the repository's own calls, nothing closes it here.
            Dim cn As New ADODB.Connection
            cn.ConnectionString = ConnectionString
            cn.Open()
            Return cn
        End Function

        ''' <summary>The rows of TBL_EMPRESAS_ECOMMERCE_LOG_ERROS.</summary>
        Public ReadOnly Property EmpresasEcommerceLogErros As IEnumerable(Of EmpresaEcommerceLogErro)
            Get
                ' Each read of the property runs the query again and materialises the whole table
                ' into a list; columns are read late-bound by name from the LinhaConsulta rows.
                Return _repositorio.BuscarTodosPorQuery("SELECT * FROM TBL_EMPRESAS_ECOMMERCE_LOG_ERROS ORDER BY CD_ID").
                    Select(Function(linha) New EmpresaEcommerceLogErro With {
                        .Codigo = CInt(linha.CD_ID), .CodigoEmpresa = CInt(linha.CD_EMPRESA), .CodigoFilial = CInt(linha.CD_FILIAL),
                        .CodigoRegistro = Texto(linha.CD_REGISTRO), .CodigoRegistroPai = Texto(linha.CD_REGISTRO_PAI),
                        .Erro = Texto(linha.DS_ERRO), .Retorno = Texto(linha.DS_RETORNO), .TipoServico = Texto(linha.DS_TIPO_SERVICO),
                        .DataCadastro = Data(linha.DT_CADASTRO), .DataAtualizacao = Data(linha.DT_ATUALIZACAO)}).ToList()
            End Get
        End Property

        ''' <summary>
        ''' A DBNull column becomes Nothing instead of making CStr fail.
        ''' </summary>
        Private Shared Function Texto(valor As Object) As String
            Return If(IsDBNull(valor), Nothing, CStr(valor))
        End Function

        ''' <summary>
        ''' DBNull gives an empty Date? rather than an exception from CDate.
        ''' </summary>
        Private Shared Function Data(valor As Object) As Date?
            Return If(IsDBNull(valor), CType(Nothing, Date?), CDate(valor))
        End Function

    End Class

End Namespace
