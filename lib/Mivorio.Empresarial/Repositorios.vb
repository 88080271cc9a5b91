Imports Mivorio.Empresarial.BD
Imports Mivorio.Empresarial.BD.Tabelas

Imports Mivorio.Empresarial.BD.Tabelas.Nfe
Imports Mivorio.Empresarial.BD.Tabelas.ServerApp
Imports Mivorio.Empresarial.BD.Tabelas.Sistemas
Imports Mivorio.Empresarial.DBO
Imports Mivorio.Empresarial.Entities.Entidades
Imports Mivorio.Empresarial.Entities.Faturamento
Imports Mivorio.Empresarial.Entities.Filial
Imports Mivorio.Empresarial.Entities.Financeiro

Namespace Mivorio.Empresarial.Repositorio.Faturamentos

    Public Class FaturamentoRepositorio

        Public Function ObterPagamentoParcelaNotaFiscal(codigoLancamento As Integer) As List(Of PagamentoParcela)
            Throw New NotImplementedException()
        End Function

        Public Function ObterFormaPagamento(codigoFormaPagamento As Integer) As FormaPagamento
            Throw New NotImplementedException()
        End Function

        Public Sub AtualizarQuantidadeDeParcelas(codigoLancamento As Integer, quantidade As Integer)
            Throw New NotImplementedException()
        End Sub

        Public Function ObterLancamento(origem As OrigemPagamento, codigoLancamento As Integer) As ILancamentoFiscal
            Throw New NotImplementedException()
        End Function

        Public Function ObterLancamento(Of T)(codigoLancamento As Integer) As T
            Throw New NotImplementedException()
        End Function

        Public Function BuscarEntidadeLancamento(codigoEntidade As Integer) As Entidade
            Throw New NotImplementedException()
        End Function

        Public Function BuscarPagamentosAtivos(origem As OrigemPagamento, codigoLancamento As Integer) As List(Of Pagamento)
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Repositorio.Financeiro

    Public Class FinanceiroRepositorio
        Private ReadOnly _repositorio As DBO.RepositorioBase

        Public Sub New(repositorio As DBO.RepositorioBase)
            _repositorio = repositorio
        End Sub

        Public Function ObterConfiguracoesFaturamento(codigoEmpresa As Integer, codigoFilial As Integer) As FaturamentoConfiguracao
            Throw New NotImplementedException()
        End Function

        Public Function ObterCarteira(codigoCarteira As Integer) As Carteira
            Throw New NotImplementedException()
        End Function

        Public Function ObterConvenio(codigoConvenio As Integer) As Convenio
            Throw New NotImplementedException()
        End Function

        Public Function ObterFormaPagamento(codigoFormaPagamento As Integer) As FormaPagamento
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Repositorio.ConfiguracoesEmpresa

    Public Class EmpresaRepositorio
        Private ReadOnly _contexto As BancoContexto

        Public Sub New(contexto As BancoContexto)
            _contexto = contexto
        End Sub

        Public Function BuscarEmpresa(codigoEmpresa As Integer) As Empresa
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Repositorio.Padroes

    Public Class PadroesRepositorio
        Private ReadOnly _repositorio As DBO.RepositorioBase

        Public Sub New(repositorio As DBO.RepositorioBase)
            _repositorio = repositorio
        End Sub

        Public Function ObterConfiguracoesPadraoSistema() As ConfiguracoesPadraoSistema
            Dim linha = _repositorio.BuscarPorQuery("SELECT X_CONTABILIZAR, X_FECHAR_SERVER_APP FROM TBL_CONFIGURACOES_PADRAO_SISTEMA ORDER BY CD_ID")
            If linha Is Nothing Then Return New ConfiguracoesPadraoSistema()
            Return New ConfiguracoesPadraoSistema With {.Contabilizar = CBool(linha.X_CONTABILIZAR), .FecharApp = CBool(linha.X_FECHAR_SERVER_APP)}
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Repositorio.FilialRepositorio

    Public Class FilialRepositorio
        Private ReadOnly _repositorio As DBO.RepositorioBase

        Public Sub New()
            Me.New(RepositorioBaseEmpresarial.ObterInstancia())
        End Sub

        Public Sub New(repositorio As DBO.RepositorioBase)
            _repositorio = repositorio
        End Sub

        ' The note series with this code, or Nothing.
        Public Function ObterSerieNota(codigoSerie As Integer) As SerieNota
            Dim linha = _repositorio.BuscarPorQuery("SELECT CD_SERIE, DS_ESPECIE FROM TBL_SERIES_NOTAS WHERE CD_SERIE = ?", codigoSerie)
            If linha Is Nothing Then Return Nothing
            Return New SerieNota With {.Codigo = CInt(linha.CD_SERIE), .Especie = CStr(linha.DS_ESPECIE)}
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Repositorio.ServerApp

    Public Class BuscarServerAppServico
        Private ReadOnly _contexto As BancoContexto

        Public Sub New(contexto As BancoContexto)
            _contexto = contexto
        End Sub

        ' The certificate serial and note series of TBL_CONFIGURACOES_SERVER_APP, or Nothing without a row.
        Public Function ObterConfiguracao() As ConfiguracoesServerApp
            Dim linha = New DBO.RepositorioBase(_contexto.ConnectionString).BuscarPorQuery("SELECT DS_SERIE_CERTIFICADO, CD_SERIE FROM TBL_CONFIGURACOES_SERVER_APP ORDER BY CD_ID")
            If linha Is Nothing Then Return Nothing
            Return New ConfiguracoesServerApp With {.SerieCertificado = If(IsDBNull(linha.DS_SERIE_CERTIFICADO), Nothing, CStr(linha.DS_SERIE_CERTIFICADO)),
                                                    .CodigoSerie = If(IsDBNull(linha.CD_SERIE), CType(Nothing, Integer?), CInt(linha.CD_SERIE))}
        End Function

        Public Function ObterConfiguracaoServerApp() As ConfiguracoesServerApp
            Return ObterConfiguracao()
        End Function

        Public Sub AtualizarConfiguracoesServerApp(configuracoes As ConfiguracoesServerApp)
            Call New DBO.RepositorioBase(_contexto.ConnectionString).ExecutarComando("UPDATE TBL_CONFIGURACOES_SERVER_APP SET DS_SERIE_CERTIFICADO = ?, CD_SERIE = ?",
                                                                          configuracoes.SerieCertificado, If(configuracoes.CodigoSerie, CObj(DBNull.Value)))
        End Sub

    End Class

End Namespace

Namespace Mivorio.Empresarial.Repositorio.Nfe.Configuracoes

    Public Class BuscarNfeConfiguracaoServico
        Private ReadOnly _contexto As BancoContexto

        Public Sub New(contexto As BancoContexto)
            _contexto = contexto
        End Sub

        Public Function BuscarConfiguracoesNfe(codigoFilial As Integer) As ConfiguracoesNfe
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Repositorio.Materiais

    Public Class MaterialRepositorio
        Private ReadOnly _repositorio As DBO.RepositorioBase

        Public Sub New(repositorio As DBO.RepositorioBase)
            _repositorio = repositorio
        End Sub
    End Class

End Namespace
