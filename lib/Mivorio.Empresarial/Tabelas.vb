Namespace Mivorio.Empresarial.BD.Tabelas

    ''' <summary>A row of TBL_LANCAMENTOS_SERIE.</summary>
    Public Class LancamentosSerie
        ''' <summary>
        ''' The only column of the row mapped by this class.
        ''' </summary>
        Public Property ChaveNfe As String
    End Class

End Namespace

Namespace Mivorio.Empresarial.BD.Tabelas.MercosMobile

    ''' <summary>A row of TBL_EMPRESAS_ECOMMERCE_LOG_ERROS.</summary>
    Public Class EmpresaEcommerceLogErro
        Public Property Codigo As Integer
        Public Property CodigoEmpresa As Integer
        Public Property CodigoFilial As Integer
        Public Property CodigoRegistro As String
        Public Property CodigoRegistroPai As String
        Public Property Erro As String
        Public Property Retorno As String
        ''' <summary>
        ''' Nullable, so a NULL date stays Nothing instead of becoming a default date.
        ''' </summary>
        Public Property DataCadastro As Date?
        ''' <summary>
        ''' Nullable for the same reason as DataCadastro.
        ''' </summary>
        Public Property DataAtualizacao As Date?
        Public Property TipoServico As String
    End Class

End Namespace

Namespace Mivorio.Empresarial.BD.Tabelas.Faturamento.Pedidos

    ''' <summary>The order settings of a branch, Mercos integration included.</summary>
    Public Class ConfiguracaoPedido
        Public Property MobileChaveAplicacao As String
        Public Property MobileChaveEmpresa As String
        Public Property IntegrarProdutosMercos As Boolean
        Public Property IntegrarPromocoesMercos As Boolean
        Public Property ExportarClientesMercos As Boolean
        Public Property ImportarClientesMercos As Boolean
        Public Property IntegrarFinanceiroMercos As Boolean
        Public Property IntegrarEstoqueMercos As Boolean
        Public Property IntegrarPedidosMercos As Boolean
        Public Property IntegrarNotasFiscaisMercos As Boolean
        ''' <summary>
        ''' Nullable, so "not set" stays distinct from every integer value.
        ''' </summary>
        Public Property IntegracaoAutomatizada As Integer?
        ''' <summary>
        ''' Nullable; Nothing means no time is set.
        ''' </summary>
        Public Property HoraIntegracaoAutomatizadaMercos As Date?
    End Class

    ''' <summary>A row of TBL_PEDIDOS_ITENS.</summary>
    Public Class PedidoItem
        Public Property CodigoPedido As Integer
        Public Property CodigoItem As Integer
        Public Property CodigoMaterial As Integer
    End Class

End Namespace

Namespace Mivorio.Empresarial.BD.Tabelas.ServerApp

    ''' <summary>A row of TBL_CONFIGURACOES_SERVER_APP.</summary>
    Public Class ConfiguracoesServerApp
        ''' <summary>
        ''' BuscarServerAppServico.ObterConfiguracao turns a NULL column into Nothing. On update, a
        ''' Nothing CodigoSerie is written back as DBNull.
        ''' </summary>
        Public Property SerieCertificado As String
        Public Property CodigoSerie As Integer?
    End Class

End Namespace

Namespace Mivorio.Empresarial.BD.Tabelas.Sistemas

    ''' <summary>A row of TBL_CONFIGURACOES_PADRAO_SISTEMA.</summary>
    Public Class ConfiguracoesPadraoSistema
        ''' <summary>
        ''' Both default to False, which is what PadroesRepositorio returns when its table has no
        ''' rows.
        ''' </summary>
        Public Property Contabilizar As Boolean
        Public Property FecharApp As Boolean
    End Class

End Namespace

Namespace Mivorio.Empresarial.BD.Tabelas

    ''' <summary>A row of TBL_EMPRESAS.</summary>
    Public Class Empresa
        ''' <summary>
        ''' EmpresaRepositorio sets Nome to "" when DS_EMPRESA is NULL, so a loaded Empresa never
        ''' has Nothing here.
        ''' </summary>
        Public Property Codigo As Integer
        Public Property Nome As String
        Public Property MetodoGerarObservacaoLeiTransparencia As Integer
        Public Property PadraoLeiTransparencia As Integer
    End Class

End Namespace

Namespace Mivorio.Empresarial.BD.Tabelas.Nfe

    ''' <summary>The NF-e settings of a branch.</summary>
    Public Class ConfiguracoesNfe
        ''' <summary>
        ''' Filled from X_RECEPCAO_NFE_EVENTOS for one branch by BuscarNfeConfiguracaoServico.
        ''' </summary>
        Public Property RecepcaoNfeEventos As Boolean
    End Class

End Namespace
