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

    ''' <summary>
    ''' Reads billing notes, their payments and parcels, forms of payment and entities, and writes a
    ''' note's parcel count. Every query goes through the repository set at construction, with
    ''' values bound to the ? placeholders in argument order.
    ''' </summary>
    Public Class FaturamentoRepositorio
        ''' <summary>
        ''' Set from RepositorioBaseEmpresarial.ObterInstancia() when the object is built. No
        ''' constructor accepts another repository, so callers such as
        ''' FinanceiroRepositorio.ObterFormaPagamento reach this one even when they hold their own.
        ''' </summary>
        Private ReadOnly _repositorio As DBO.RepositorioBase = RepositorioBaseEmpresarial.ObterInstancia()

        ' The parcels of the note's payment, in order.
        Public Function ObterPagamentoParcelaNotaFiscal(codigoLancamento As Integer) As List(Of PagamentoParcela)
            ' Only VL_PARCELA is read, as Decimal, and each value becomes a PagamentoParcela
            ' carrying just Valor. The origin is fixed to the integer of
            ' OrigemPagamento.NotaFiscal, so a code of another origin finds nothing, and a note
            ' without payment rows gives an empty list. When a note has several payments, their
            ' parcels are merged into one list ordered only by NR_PARCELA.
            Return _repositorio.BuscarTodosPorQuery(Of Decimal)("SELECT PA.VL_PARCELA FROM TBL_PAGAMENTOS_LANCAMENTOS_PARCELAS PA JOIN TBL_PAGAMENTOS_LANCAMENTOS P ON P.CD_PAGAMENTO = PA.CD_PAGAMENTO " &
                                                                "WHERE P.CD_ORIGEM = ? AND P.CD_LANCAMENTO = ? ORDER BY PA.NR_PARCELA", CInt(OrigemPagamento.NotaFiscal), codigoLancamento).
                Select(Function(valor) New PagamentoParcela With {.Valor = valor}).ToList()
        End Function

        ' The form of payment with this code, or Nothing.
        Public Function ObterFormaPagamento(codigoFormaPagamento As Integer) As FormaPagamento
            ' SELECT * returns a row whose columns are read by name when accessed. A renamed or
            ' dropped column therefore fails only when its property is read below, not when the
            ' query runs.
            Dim linha = _repositorio.BuscarPorQuery("SELECT * FROM TBL_FORMAS_PAGAMENTO WHERE CD_FORMA_PAGAMENTO = ?", codigoFormaPagamento)
            If linha Is Nothing Then Return Nothing
            ' These four columns are converted without a DBNull check, unlike the nullable ones in
            ' ObterLancamento. A NULL in any of them makes the conversion throw instead of giving
            ' a default.
            Return New FormaPagamento With {.Descricao = CStr(linha.DS_FORMA_PAGAMENTO), .TipoPagamento = CInt(linha.NR_TIPO_PAGAMENTO),
                                            .FormaPagamentoNfe = CInt(linha.NR_FORMA_PAGAMENTO_NFE), .VerificarParcelas = CBool(linha.X_VERIFICAR_PARCELAS)}
        End Function

        ''' <summary>
        ''' Overwrites NR_PARCELAS of the note with this code. Nothing here reads how many rows
        ''' changed, so an unknown code passes without notice.
        ''' </summary>
        Public Sub AtualizarQuantidadeDeParcelas(codigoLancamento As Integer, quantidade As Integer)
            ' The placeholders are positional: quantidade fills SET and codigoLancamento fills
            ' WHERE. Swapping the arguments would update the note whose code equals the count.
            _repositorio.ExecutarComando("UPDATE TBL_NOTAS_FATURAMENTO SET NR_PARCELAS = ? WHERE CD_LANCAMENTO = ?", quantidade, codigoLancamento)
        End Sub

        ' The document a payment is of: its form of payment and value. Only billing notes are fiscal documents here.
        Public Function ObterLancamento(origem As OrigemPagamento, codigoLancamento As Integer) As ILancamentoFiscal
            ' Every origin except NotaFiscal throws before any query runs, with the enum member's
            ' name in the message.
            If origem <> OrigemPagamento.NotaFiscal Then Throw New ArgumentException("Origem de pagamento sem lançamento fiscal: " & origem.ToString())
            ' Delegates to the generic overload with T fixed to the NotaFiscal entity, so the
            ' reading and null handling live in one place.
            Return ObterLancamento(Of Entities.Faturamento.NotaFiscal.NotaFiscal)(codigoLancamento)
        End Function

        ' The billing note with this code: its payment and marketplace intermediary.
        Public Function ObterLancamento(Of T)(codigoLancamento As Integer) As T
            Dim nota = _repositorio.BuscarPorQuery("SELECT CD_FORMA_PAGAMENTO, VL_TOTAL, X_INTERMEDIADOR_MARKETPLACE, CD_ENTIDADE_INTERMEDIADOR FROM TBL_NOTAS_FATURAMENTO WHERE CD_LANCAMENTO = ?", codigoLancamento)
            ' A missing note throws rather than returning Nothing, unlike the other lookups of
            ' this class.
            If nota Is Nothing Then Throw New ArgumentException("Nota fiscal " & codigoLancamento & " não encontrada.")
            ' The object built is always a NotaFiscal, boxed with CObj and then converted to T, so
            ' a T that NotaFiscal cannot convert to fails at run time with an invalid cast. A NULL
            ' CD_FORMA_PAGAMENTO becomes 0 and a NULL CD_ENTIDADE_INTERMEDIADOR becomes Nothing.
            ' VL_TOTAL and X_INTERMEDIADOR_MARKETPLACE are converted without that check.
            Return CType(CObj(New Entities.Faturamento.NotaFiscal.NotaFiscal With {
                .Codigo = codigoLancamento, .CodigoFormaPagamento = If(IsDBNull(nota.CD_FORMA_PAGAMENTO), 0, CInt(nota.CD_FORMA_PAGAMENTO)), .Valor = CDec(nota.VL_TOTAL),
                .IntermediadorMarketPlace = CBool(nota.X_INTERMEDIADOR_MARKETPLACE),
                .CodigoEntidadeIntermediador = If(IsDBNull(nota.CD_ENTIDADE_INTERMEDIADOR), CType(Nothing, Integer?), CInt(nota.CD_ENTIDADE_INTERMEDIADOR))}), T)
        End Function

        ''' <summary>
        ''' The entity with this code, or Nothing when no row matches.
        ''' </summary>
        Public Function BuscarEntidadeLancamento(codigoEntidade As Integer) As Entidade
            Dim linha = _repositorio.BuscarPorQuery("SELECT CD_ENTIDADE, DS_NOME, NR_CNPJCPF FROM TBL_ENTIDADES WHERE CD_ENTIDADE = ?", codigoEntidade)
            If linha Is Nothing Then Return Nothing
            ' A NULL NR_CNPJCPF becomes an empty string, so callers get "" rather than Nothing for
            ' an entity without a document number. The number is passed on as stored.
            Return New Entidade With {.Codigo = CInt(linha.CD_ENTIDADE), .Nome = CStr(linha.DS_NOME), .NumeroCPFCNPJ = If(IsDBNull(linha.NR_CNPJCPF), "", CStr(linha.NR_CNPJCPF))}
        End Function

        ' The payments of the document.
        Public Function BuscarPagamentosAtivos(origem As OrigemPagamento, codigoLancamento As Integer) As List(Of Pagamento)
            ' Every payment row of this origin and document is returned in CD_PAGAMENTO order,
            ' each reduced to its form of payment and value; no rows gives an empty list. A NULL
            ' CD_FORMA_PAGAMENTO makes CInt throw here, whereas ObterLancamento maps it to 0.
            Return _repositorio.BuscarTodosPorQuery("SELECT CD_FORMA_PAGAMENTO, VL_PAGAMENTO FROM TBL_PAGAMENTOS_LANCAMENTOS WHERE CD_ORIGEM = ? AND CD_LANCAMENTO = ? ORDER BY CD_PAGAMENTO", CInt(origem), codigoLancamento).
                Select(Function(p) New Pagamento With {.CodigoFormaPagamento = CInt(p.CD_FORMA_PAGAMENTO), .Valor = CDec(p.VL_PAGAMENTO)}).ToList()
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Repositorio.Financeiro

    ''' <summary>
    ''' Financial lookups used by billing: branch billing settings, wallets, bank agreements and
    ''' forms of payment.
    ''' </summary>
    Public Class FinanceiroRepositorio
        Private ReadOnly _repositorio As DBO.RepositorioBase

        ''' <summary>
        ''' Keeps the given repository. Every query of this class except ObterFormaPagamento runs
        ''' through it.
        ''' </summary>
        Public Sub New(repositorio As DBO.RepositorioBase)
            _repositorio = repositorio
        End Sub

        ' The branch's billing settings, or Nothing when it has none.
        Public Function ObterConfiguracoesFaturamento(codigoEmpresa As Integer, codigoFilial As Integer) As FaturamentoConfiguracao
            ' Filtered by company and branch together. A branch with no row gets Nothing, so
            ' callers check for it before reading DeduzirPercentualDescontoFinanceiro.
            Dim linha = _repositorio.BuscarPorQuery("SELECT X_DEDUZIR_PERCENTUAL_DESCONTO_FINANCEIRO FROM TBL_NOTAS_FATURAMENTO_CONFIGURACOES WHERE CD_EMPRESA = ? AND CD_FILIAL = ?", codigoEmpresa, codigoFilial)
            If linha Is Nothing Then Return Nothing
            Return New FaturamentoConfiguracao With {.DeduzirPercentualDescontoFinanceiro = CBool(linha.X_DEDUZIR_PERCENTUAL_DESCONTO_FINANCEIRO)}
        End Function

        ' The wallet with this code; a note without one gets a wallet without agreement.
        Public Function ObterCarteira(codigoCarteira As Integer) As Carteira
            ' A Carteira is built even when no wallet row matches, so callers test CodigoConvenio,
            ' not the Carteira, for Nothing. CodigoConvenio holds whatever BuscarPorQuery(Of
            ' String) yields for no row.
            Return New Carteira With {.CodigoConvenio = _repositorio.BuscarPorQuery(Of String)("SELECT CD_CONVENIO FROM TBL_CARTEIRAS WHERE CD_CARTEIRA = ?", codigoCarteira)}
        End Function

        ' The bank agreement with this code, or Nothing.
        Public Function ObterConvenio(codigoConvenio As Integer) As Convenio
            Dim linha = _repositorio.BuscarPorQuery("SELECT NR_NOSSO_NUMERO_INI FROM TBL_CONVENIOS WHERE CD_CONVENIO = ?", codigoConvenio)
            If linha Is Nothing Then Return Nothing
            ' NR_NOSSO_NUMERO_INI is taken with CStr rather than as a number, so its stored
            ' characters are passed on unchanged.
            Return New Convenio With {.NossoNumeroIni = CStr(linha.NR_NOSSO_NUMERO_INI)}
        End Function

        ''' <summary>
        ''' Answers from a new FaturamentoRepositorio, which queries through
        ''' RepositorioBaseEmpresarial.ObterInstancia() rather than the repository given to this
        ''' class's constructor.
        ''' </summary>
        Public Function ObterFormaPagamento(codigoFormaPagamento As Integer) As FormaPagamento
            Return New Faturamentos.FaturamentoRepositorio().ObterFormaPagamento(codigoFormaPagamento)
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Repositorio.ConfiguracoesEmpresa

    ''' <summary>
    ''' Reads a company row through a connection built from the context's connection string.
    ''' </summary>
    Public Class EmpresaRepositorio
        Private ReadOnly _contexto As BancoContexto

        Public Sub New(contexto As BancoContexto)
            _contexto = contexto
        End Sub

        ' The company with this code, or Nothing.
        Public Function BuscarEmpresa(codigoEmpresa As Integer) As Empresa
            ' A new RepositorioBase is created from the context's ConnectionString on each call;
            ' nothing is kept between calls.
            Dim linha = New DBO.RepositorioBase(_contexto.ConnectionString).BuscarPorQuery("SELECT * FROM TBL_EMPRESAS WHERE CD_EMPRESA = ?", codigoEmpresa)
            If linha Is Nothing Then Return Nothing
            ' Only DS_EMPRESA is guarded, with NULL becoming "". The two transparency-law numbers
            ' are converted directly, so a NULL in either throws.
            Return New Empresa With {.Codigo = CInt(linha.CD_EMPRESA), .Nome = If(IsDBNull(linha.DS_EMPRESA), "", CStr(linha.DS_EMPRESA)),
                                     .MetodoGerarObservacaoLeiTransparencia = CInt(linha.NR_METODO_OBSERVACAO_LEI_TRANSPARENCIA),
                                     .PadraoLeiTransparencia = CInt(linha.NR_PADRAO_LEI_TRANSPARENCIA)}
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Repositorio.Padroes

    Public Class PadroesRepositorio
        Private ReadOnly _repositorio As DBO.RepositorioBase

        Public Sub New(repositorio As DBO.RepositorioBase)
            _repositorio = repositorio
        End Sub

        ''' <summary>
        ''' Never returns Nothing. The row that comes first in CD_ID order supplies both flags, and
        ''' an empty table gives a new ConfiguracoesPadraoSistema with both flags False.
        ''' </summary>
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

        ''' <summary>
        ''' The parameterless form uses RepositorioBaseEmpresarial.ObterInstancia(). The other
        ''' constructor lets a caller supply the repository instead.
        ''' </summary>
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
            ' CD_SERIE and DS_ESPECIE are converted without a DBNull check.
            Return New SerieNota With {.Codigo = CInt(linha.CD_SERIE), .Especie = CStr(linha.DS_ESPECIE)}
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Repositorio.ServerApp

    ''' <summary>
    ''' Reads and writes the server app configuration through a new RepositorioBase per call, built
    ''' from the context's connection string.
    ''' </summary>
    Public Class BuscarServerAppServico
        Private ReadOnly _contexto As BancoContexto

        Public Sub New(contexto As BancoContexto)
            _contexto = contexto
        End Sub

        ' The certificate serial and note series of TBL_CONFIGURACOES_SERVER_APP, or Nothing without a row.
        Public Function ObterConfiguracao() As ConfiguracoesServerApp
            ' ORDER BY CD_ID puts the lowest CD_ID first when the table holds more than one row.
            Dim linha = New DBO.RepositorioBase(_contexto.ConnectionString).BuscarPorQuery("SELECT DS_SERIE_CERTIFICADO, CD_SERIE FROM TBL_CONFIGURACOES_SERVER_APP ORDER BY CD_ID")
            If linha Is Nothing Then Return Nothing
            ' NULL columns map to Nothing, so a configuration without a certificate or series has
            ' Nothing in SerieCertificado and CodigoSerie rather than "" or 0.
            Return New ConfiguracoesServerApp With {.SerieCertificado = If(IsDBNull(linha.DS_SERIE_CERTIFICADO), Nothing, CStr(linha.DS_SERIE_CERTIFICADO)),
                                                    .CodigoSerie = If(IsDBNull(linha.CD_SERIE), CType(Nothing, Integer?), CInt(linha.CD_SERIE))}
        End Function

        ''' <summary>
        ''' Gives the same result as ObterConfiguracao by forwarding the call.
        ''' </summary>
        Public Function ObterConfiguracaoServerApp() As ConfiguracoesServerApp
            Return ObterConfiguracao()
        End Function

        Public Sub AtualizarConfiguracoesServerApp(configuracoes As ConfiguracoesServerApp)
            ' The UPDATE has no WHERE, so every row of the table receives these two values. A
            ' CodigoSerie of Nothing is sent as DBNull.Value (boxed with CObj so If can return
            ' either), so a NULL read by ObterConfiguracao is written back as NULL.
            Call New DBO.RepositorioBase(_contexto.ConnectionString).ExecutarComando("UPDATE TBL_CONFIGURACOES_SERVER_APP SET DS_SERIE_CERTIFICADO = ?, CD_SERIE = ?",
                                                                          configuracoes.SerieCertificado, If(configuracoes.CodigoSerie, CObj(DBNull.Value)))
        End Sub

    End Class

End Namespace

Namespace Mivorio.Empresarial.Repositorio.Nfe.Configuracoes

    ''' <summary>
    ''' NF-e settings per branch, read through a new RepositorioBase built from the context's
    ''' connection string on each call.
    ''' </summary>
    Public Class BuscarNfeConfiguracaoServico
        Private ReadOnly _contexto As BancoContexto

        Public Sub New(contexto As BancoContexto)
            _contexto = contexto
        End Sub

        ' The branch's NF-e settings, or Nothing when it has none.
        Public Function BuscarConfiguracoesNfe(codigoFilial As Integer) As ConfiguracoesNfe
            Dim linha = New DBO.RepositorioBase(_contexto.ConnectionString).BuscarPorQuery("SELECT X_RECEPCAO_NFE_EVENTOS FROM TBL_NFE_CONFIGURACOES WHERE CD_FILIAL = ?", codigoFilial)
            If linha Is Nothing Then Return Nothing
            ' Only X_RECEPCAO_NFE_EVENTOS is read; a NULL there makes CBool throw.
            Return New ConfiguracoesNfe With {.RecepcaoNfeEventos = CBool(linha.X_RECEPCAO_NFE_EVENTOS)}
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Repositorio.Materiais

    ''' <summary>
    ''' Stores the repository given to its constructor; the class declares no queries of its own.
    ''' </summary>
    Public Class MaterialRepositorio
        Private ReadOnly _repositorio As DBO.RepositorioBase

        Public Sub New(repositorio As DBO.RepositorioBase)
            _repositorio = repositorio
        End Sub
    End Class

End Namespace
