' Invoices grouped sales notes in batch and reverses a note whose invoicing throws. FaturarNotas
' passes each Liberado note to Faturar, which checks stock, numbers the note in its series,
' recalculates kardex cost, writes tax observations, builds payment, titles, accounting, credit
' limit and bank slip, then submits the NF-e. An exception there sends the note to
' CancelarLancamento, which reverses financial, kardex and order links only if no title is settled
' and the stored status is Faturado. Faturar first sets the per-note fields and the shared
' Variaveis codes that the helpers read. Most helpers log failures through _buscaLogServico rather
' than throw.
Imports Mivorio.Empresarial
Imports Mivorio.Empresarial.BD
Imports Mivorio.Empresarial.BD.Tabelas
Imports Mivorio.Empresarial.Negocios
Imports Mivorio.Empresarial.Negocios.Financeiro
Imports Mivorio.Empresarial.Utilitarios.Enums
Imports Mivorio.Empresarial.Utilitarios.Enums.Faturamento
Imports Mivorio.Empresarial.Entities.Faturamento
Imports Mivorio.Empresarial.Entities.Faturamento.Pagamento
Imports ADODB
Imports Ninject
Imports Mivorio.Empresarial.Repositorio
Imports Mivorio.Empresarial.Entities.Faturamento.Enumeradores
Imports Mivorio.Empresarial.Entities.Faturamento.NotaFiscal
Imports Mivorio.Empresarial.Entities.Faturamento.Atendimento_Agil
Imports Mivorio.Empresarial.Repositorio.Faturamentos
Imports Mivorio.Empresarial.Repositorio.Nfe.Configuracoes
Imports ExportBoleto
Imports Mivorio.Empresarial.Negocios.Cadastros
Imports Mivorio.Empresarial.Repositorio.Materiais

''' <summary>
''' Keeps per-note state in instance fields and in the shared Variaveis module. Each Faturar call
''' overwrites both, so notes are handled one after another in list order. A helper called on its
''' own works with whatever note was set last.
''' </summary>
Public Class FaturamentoAgrupadoServico

#Region "Declaraçoes"

    ''' <summary>
    ''' Built once per instance; each dependency that takes a BancoContexto resolves it from
    ''' IoC.Kernel at construction. This service supplies the already-invoiced check, the return
    ''' messages, the item list and the status update, which Faturar calls in that order.
    ''' </summary>
    Dim _faturamentoAgrupadoAutomaticoServico As New Negocios.Faturamento.FaturamentoAgrupadoAutomaticoServico(IoC.Kernel.Get(Of BancoContexto))
    Dim _faturamentoRepositorio As New FaturamentoRepositorio
    Dim _financeiroRepositorio As New Repositorio.Financeiro.FinanceiroRepositorio(Global.Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia)
    Dim _empresaRepositorio As New Repositorio.ConfiguracoesEmpresa.EmpresaRepositorio(IoC.Kernel.Get(Of BancoContexto))
    Dim _padroesRepositorio As New Repositorio.Padroes.PadroesRepositorio(Global.Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia)
    Dim _filialRepositorio As New Repositorio.FilialRepositorio.FilialRepositorio
    Dim _buscarIntegracaoWelvedexServico As New Repositorio.ServerApp.BuscarServerAppServico(IoC.Kernel.Get(Of BancoContexto))
    Dim _buscarNfeConfiguracaoServico As New BuscarNfeConfiguracaoServico(IoC.Kernel.Get(Of BancoContexto))
    Private _materialRepositorio As New MaterialRepositorio(Global.Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia)
    ''' <summary>
    ''' Replaced by each GerarPagamentoAutomaticamente and ExcluirPagamento call. Both use
    ''' OrigemPagamento.NotaFiscal and TipoPagamento.Vista for the given lancamento, and the field
    ''' holds only the most recent service.
    ''' </summary>
    Dim _lancamentoServico As Negocios.Faturamento.PagamentoLancamentoServico

    ''' <summary>
    ''' Code of the note being processed, set at the start of Faturar. Many helpers log against it
    ''' instead of a parameter, so a helper run before any Faturar call logs against 0.
    ''' </summary>
    Dim _codigoLancamento As Integer = 0
    Dim _buscaLogServico As BuscaLogServico = New BuscaLogServico(IoC.Kernel.Get(Of BancoContexto), ConexaoBd.nomeBancoDeDados)

    ''' <summary>
    ''' NAME is passed as the form argument of the recordset helpers in the cancellation path.
    ''' NOMEFORMULARIO and NOMETABELA tag every log entry written by this class.
    ''' </summary>
    Const NAME As String = "FaturamentoAgrupadoServico"
    Const NOMEFORMULARIO As String = "frm_Notas_Faturamento"
    Const NOMETABELA As String = "TBL_NOTAS_FATURAMENTO"

    ''' <summary>
    ''' Per-note company, branch and user copies set by Faturar. RetornaDataUltimaNotaEmitida,
    ''' CalcularImpostosCumulativos, AtualizarObservacaoLeiTransparenciaTotalizada, the bank slip
    ''' step and the logs read these rather than Variaveis.
    ''' </summary>
    Dim _codigoEmpresa As Integer = 0
    Dim _codigoFilial As Integer = 0
    Dim _controlePorAlmoxarifado As Boolean = False
    ''' <summary>
    ''' Set by Get_Classificacao_Entidade and read right after by gerarObservacaoDIFAL; it decides
    ''' whether the DIFAL observation lines are appended for the current note.
    ''' </summary>
    Dim _geraGrupoDifalNfe As Boolean = False
    Dim _codigoUsuario As Integer = 0

#End Region

    ''' <summary>
    ''' Filters the list to Liberado notes and invoices them one by one in list order. Faturar's
    ''' Boolean result is discarded, so the caller gets True even when every note fails, and an
    ''' empty list does no work. The outcome for each note shows only in the database status and the
    ''' log. A Nothing list throws.
    ''' </summary>
    Public Function FaturarNotas(notas As List(Of NotaFiscal)) As Boolean

        notas.Where(Function(x) x.Status = EStatusLancamento.Liberado).ToList().ForEach(Function(x) Faturar(x))

        Return True
    End Function

#Region "Métodos Privados"

    ''' <summary>
    ''' Runs the invoicing pipeline for one note. A False return never undoes earlier steps; only an
    ''' exception that reaches the Catch, such as the parcel mismatch Throw or a failure in
    ''' GerarFinanceiro, triggers CancelarLancamento. Steps that catch their own errors (payment,
    ''' accounting, observations, NF-e) log the error and let the run continue. The Gera_NFe result
    ''' is ignored, so True means the pipeline reached its end, not that an NF-e was accepted.
    ''' </summary>
    Private Function Faturar(ByVal notaFiscal As NotaFiscal) As Boolean

        Try

            Dim Cod_Condicao_Pgto As String = String.Empty
            Dim Cod_Tipo_Preco As String = String.Empty
            Dim movimenta_credito As Boolean = False
            Dim numeroDocumento As String = String.Empty
            Dim SqlNota As String = String.Empty

            ' Queried before the shared context below is set. Its result is used only afterwards,
            ' to stop on a series record that already holds an NFe key.
            Dim objLancamentoSerieAtual As LancamentosSerie = Me._faturamentoAgrupadoAutomaticoServico.VerificaNotaFaturada(notaFiscal)

            ' Both copies must be set before any helper runs. Verifica_Estoque_Material, the
            ' configuration readers and Gravar_Lancamento_Serie read Variaveis, while other
            ' helpers and every log read the instance fields.
            Variaveis.Codigo_Empresa = notaFiscal.CodigoEmpresa
            Me._codigoEmpresa = notaFiscal.CodigoEmpresa
            Variaveis.Codigo_Filial = notaFiscal.CodigoFilial
            Me._codigoFilial = notaFiscal.CodigoFilial
            Me._codigoUsuario = notaFiscal.CodigoUsuario
            Variaveis.Codigo_Usuario = notaFiscal.CodigoUsuario
            Me._codigoLancamento = notaFiscal.Codigo

            ' Checked after the context is set, so even a skipped note leaves Variaveis and the
            ' fields pointing at it.
            If notaFiscal.Status = EStatusLancamento.Faturado Then Return False
            ' A series record that already carries an NFe key stops the run before renumbering, so
            ' a note is not numbered or submitted a second time.
            If Not objLancamentoSerieAtual Is Nothing Then
                If Not String.IsNullOrEmpty(objLancamentoSerieAtual.ChaveNfe) Then Return False
            End If

            'inserindo mensagens de retorno no sistema
            _faturamentoAgrupadoAutomaticoServico.GeraMensagens(notaFiscal.Codigo)

            ' Checks stock for each item in order. The first failing item returns False before any
            ' numbering, after Verifica_Estoque_Material has logged it and written
            ' TMP_VALIDACAO_ESTOQUE rows. Items are checked with atualizarLotes False and no order
            ' to exclude.
            For Each item In Me._faturamentoAgrupadoAutomaticoServico.ObterNotasFaturamentoItens(notaFiscal.Codigo)

                If Not Verifica_Estoque_Material(item.CodigoCme, item.CodigoMaterial, notaFiscal.CodigoFilial, item.Quantidade, item.CodigoLote, item.CodigoAlmoxarifado, False, 0, False) Then
                    Return False
                End If

                ' Overwritten on each pass, so the last item's MovimentaLimiteCredito decides the
                ' value later given to GerarFinanceiro; with no items it stays False.
                movimenta_credito = item.MovimentaLimiteCredito

                If item.Exportacao Then Cod_Condicao_Pgto = ""

            Next

            numeroDocumento = notaFiscal.NumeroDocumento
            ' A zero or negative number is blanked so that Documento_NotaFiscal_Numero sees a
            ' non-numeric value and allocates the next one from the series. For example, "0"
            ' becomes "" and receives the last number plus one, while "125" is kept and only a new
            ' NSU is issued. A blank or non-numeric NumeroDocumento makes CDbl throw, which
            ' reaches the Catch and runs CancelarLancamento. The allocated number goes to this
            ' local and to the database, not to notaFiscal.
            If CDbl(numeroDocumento) <= 0 Then numeroDocumento = String.Empty

            'BUSCAR PROXIMO NÚMERO DA NOTA
            If Documento_NotaFiscal_Numero(True, numeroDocumento, notaFiscal.CodigoFilial, notaFiscal.CodigoSerieNotaFiscal, notaFiscal.Codigo, notaFiscal.CodigoEmpresa) = 0 Then Return False

            ' notaFiscal is replaced by the object returned here. The later Faturado check before
            ' the bank slip reads this returned status, not the one the caller passed.
            If notaFiscal.Status = EStatusLancamento.Liberado Or notaFiscal.Status = EStatusLancamento.FaturadoComErros Then
                notaFiscal = _faturamentoAgrupadoAutomaticoServico.AtualizarStatusNotaFiscal(notaFiscal)
            End If

            'ATUALIZAR CÁLCULO DO CUSTO DA NOTA NO KARDEX
            Dim TbCusto_Calcula As New ADODB.Recordset
            ' Recalculates cost once per item row through PROCEDURE_CALCULA_ESTOQUE, passing
            ' company, origin code 41, lancamento, item CD_ID, the emission date as yyMMdd, branch
            ' and material. CancelarLancamento repeats this call and then deletes kardex rows with
            ' CD_ORIGEM 41 for the same lancamento.
            With TbCusto_Calcula
                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = CursorLocationEnum.adUseClient

                SqlNota = "SELECT DBO.TBL_NOTAS_FATURAMENTO.CD_LANCAMENTO, DBO.TBL_NOTAS_FATURAMENTO_ITENS.CD_ID, DBO.TBL_NOTAS_FATURAMENTO.DT_EMISSAO, " &
                          "DBO.TBL_NOTAS_FATURAMENTO.CD_FILIAL, DBO.TBL_NOTAS_FATURAMENTO.CD_EMPRESA, DBO.TBL_NOTAS_FATURAMENTO_ITENS.CD_MATERIAL " &
                          "FROM DBO.TBL_NOTAS_FATURAMENTO INNER JOIN " &
                          "DBO.TBL_NOTAS_FATURAMENTO_ITENS ON DBO.TBL_NOTAS_FATURAMENTO.CD_LANCAMENTO = DBO.TBL_NOTAS_FATURAMENTO_ITENS.CD_LANCAMENTO " &
                          "WHERE(DBO.TBL_NOTAS_FATURAMENTO.CD_LANCAMENTO = " & notaFiscal.Codigo & ")"
                Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, "", 0, TbCusto_Calcula, SqlNota)
                SqlNota = String.Empty
                ' With no item rows the loop is skipped, and the recordset is still closed below.
                If .RecordCount > 0 Then

                    Do While Not .EOF
                        ConexaoBd.CnBanco.Execute("PROCEDURE_CALCULA_ESTOQUE " & .Fields("CD_EMPRESA").Value & ", 41," & .Fields("CD_LANCAMENTO").Value & ", " & .Fields("CD_ID").Value & ", '" & Format(.Fields("DT_EMISSAO").Value, "yyMMdd") & "', " & .Fields("CD_FILIAL").Value & ", " & .Fields("CD_MATERIAL").Value)
                        .MoveNext()
                    Loop

                End If
                .Close()
            End With
            ' The next three steps keep this order. The cumulative-tax step may rewrite DS_OBS;
            ' the transparency step then reads that text through RetornarObservacaoExistente and
            ' appends to it; and the payment step must create the parcels read just below.
            TbCusto_Calcula = Nothing

            'Calcular Impostos Cumulativos
            CalcularImpostosCumulativos(notaFiscal.Codigo)

            'atualizando observação com mensagens de lei da transparencia - Impostos Totalizados
            AtualizarObservacaoLeiTransparenciaTotalizada(notaFiscal.Codigo, notaFiscal.CodigoEntidade, If(RetornarObservacaoExistente(notaFiscal.Codigo), ""))

            'Gerando pagamento automaticamente
            GerarPagamentoAutomaticamente(notaFiscal.Codigo)

            ' Read after GerarPagamentoAutomaticamente so it sees the parcels just generated. The
            ' same list sets the stored parcel count and gates the credit-limit procedure further
            ' down. A Nothing formaPagamento throws on the next line and ends in
            ' CancelarLancamento.
            Dim pagamentoParcelaNotaFiscal = _faturamentoRepositorio.ObterPagamentoParcelaNotaFiscal(notaFiscal.Codigo)
            Dim formaPagamento = _faturamentoRepositorio.ObterFormaPagamento(notaFiscal.CodigoFormaPagamento)

            ' Only installment payment forms are checked. A parcelado form with no parcels logs
            ' and returns False without cancelling.
            If formaPagamento.TipoPagamento = TipoPagamento.Parcelado Then
                If pagamentoParcelaNotaFiscal.Count <= 0 Then
                    _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Parcelas Financeiras não foram Geradas! Verifique o detalhamento de Parcelas. Processo não Pode Continuar.")
                    Return False
                End If

                ' When VerificarParcelas is on, the parcels must sum exactly to the target, so one
                ' cent off fails. With discount deduction enabled, the target is Valor minus the
                ' financial discount percent minus service and product retentions. For example,
                ' Valor 1000 with a 2% discount, 30 of service retentions and 0 of product
                ' retentions gives 1000 - 20 - 30 = 950. A mismatch there returns False; in the
                ' plain comparison it throws, which runs CancelarLancamento.
                If formaPagamento.VerificarParcelas Then
                    Dim valorTotalParcelas As Decimal = pagamentoParcelaNotaFiscal.Select(Function(x) x.Valor).Sum()
                    Dim configuracaoFaturamento As FaturamentoConfiguracao = _financeiroRepositorio.ObterConfiguracoesFaturamento(notaFiscal.CodigoEmpresa, notaFiscal.CodigoFilial)

                    ' A missing configuration falls through to the plain comparison of Valor
                    ' against the parcel sum.
                    If configuracaoFaturamento IsNot Nothing AndAlso configuracaoFaturamento.DeduzirPercentualDescontoFinanceiro = True Then
                        'Parcelas na configuração de parâmetros do faturamento podem deduzir o percentual de desconto.
                        If Not valorTotalParcelas = notaFiscal.Valor - notaFiscal.Valor * (notaFiscal.PercentualDescontoFinanceiro / 100) - notaFiscal.ValorRetencoesServicos - notaFiscal.ValorRetencoesProdutos Then
                            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Valor das Parcelas não Confere com Total da Nota Fiscal.")
                            Return False
                        End If
                    ElseIf notaFiscal.Valor <> valorTotalParcelas Then
                        ' Unlike the deduction branch, this mismatch is thrown after logging, so
                        ' the Catch also runs CancelarLancamento for the note.
                        _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Valor das Parcelas não Confere com Total da Nota Fiscal.")
                        Throw New Exception("Valor das Parcelas não Confere com Total da Nota Fiscal.")
                    End If
                End If
            End If

            'Gerando Financeiro
            Me.GerarFinanceiro(notaFiscal.Codigo, movimenta_credito)

            'Contabilização
            Gera_Contabilizacao(notaFiscal.Codigo, notaFiscal.CodigoFilial, notaFiscal.CodigoFormaPagamento)

            'Atualizando número de parcelas na nota de venda
            _faturamentoRepositorio.AtualizarQuantidadeDeParcelas(notaFiscal.Codigo, pagamentoParcelaNotaFiscal.Count)

            'LIMITE DE CREDITO FINANCEIRO
            If pagamentoParcelaNotaFiscal.Count > 0 Then
                ' Runs only when at least one parcel exists. It follows GerarFinanceiro,
                ' Gera_Contabilizacao and the stored parcel count, all taken from the same list.
                ConexaoBd.CnBanco.Execute(String.Format("SP_GERA_LIMITE_CREDITO {0}, 1, 0, 0, {1}, {2}", notaFiscal.Codigo, notaFiscal.CodigoUsuario, notaFiscal.CodigoEntidade))
            End If

            'Gerando arquivo de cobrança bancária automatico se estiver faturado
            If notaFiscal.Status = EStatusLancamento.Faturado Then

                ' Bank slip generation depends on the status returned by
                ' AtualizarStatusNotaFiscal. If ObterCarteira gives Nothing, this line throws and
                ' the note ends in CancelarLancamento; a non-numeric convenio code skips the slip.
                Dim codigoConvenio = _financeiroRepositorio.ObterCarteira(notaFiscal.CodigoCarteira).CodigoConvenio

                If IsNumeric(codigoConvenio) Then
                    ' The convenio's NossoNumeroIni is the starting number passed to
                    ' Gerar_Boleto_Bancario. The company name goes into the shared
                    ' Variaveis._nomeEmpresa just before the slip is built.
                    Dim nossoNumero As String = _financeiroRepositorio.ObterConvenio(codigoConvenio).NossoNumeroIni

                    'Setando variável de nomeEmpresa
                    Variaveis._nomeEmpresa = _empresaRepositorio.BuscarEmpresa(Me._codigoEmpresa).Nome

                    'Gerando arquivo de cobrança bancária na remessa
                    Call New Boleto(notaFiscal).Gerar_Boleto_Bancario(codigoConvenio, nossoNumero, 1, True, False, notaFiscal.Codigo, 0, False, False)

                    ' Runs after the slip is generated, with the same convenio code and the note's
                    ' user.
                    ConexaoBd.CnBanco.Execute(String.Format("SP_BOLETOS_AVALISTA_CEDENTE {0},{1}", codigoConvenio, notaFiscal.CodigoUsuario))
                End If

            End If

            ' Stores the note total and emission date as the customer's last sale. Replace turns a
            ' culture decimal comma into the dot that SQL expects: 1234,5 becomes 1234.5.
            ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_ENTIDADES SET VL_ULTIMA_VENDA = " & Replace(CDbl(notaFiscal.Valor), ",", ".") _
                                      & ", DT_ULTIMA_VENDA = '" & Format(notaFiscal.DataEmissao, "yyMMdd") & "' WHERE CD_ENTIDADE = " & notaFiscal.CodigoEntidade)

            'Inserindo observação do DIFAL nas observações da nota
            Me._uf = Global.Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia.BuscarPorQuery(Of String)("SELECT DS_UF FROM DBO.SEL_EMPRESAS_FILIAIS WHERE CD_EMPRESA = ? AND CD_FILIAL = ?", notaFiscal.CodigoEmpresa, notaFiscal.CodigoFilial)
            ' _uf must be set just before this call, because Get_Classificacao_Entidade and
            ' ValidaUfEnderecoEntrega compare the customer and delivery UFs against it.
            gerarObservacaoDIFAL(notaFiscal.CodigoEntidade, notaFiscal.Codigo)

            'Inserindo observação do FCP ST nas observações da nota
            gerarObservacaoFCPST(notaFiscal.Codigo)

            'Gerar NFE
            If IsNumeric(notaFiscal.NumeroDocumento) Then Gera_NFe(notaFiscal)

        Catch ex As Exception
            ' Only exceptions that escape a step reach here; steps that catch and log their own
            ' errors do not trigger cancellation.
            CancelarLancamento(notaFiscal)
            Return False
        End Try

        ' Reached even when Gera_NFe returned False, or was skipped because the note number is not
        ' numeric.
        Return True

    End Function

#End Region

#Region "Métodos de Cancelamento"

    ''' <summary>
    ''' Reverses an invoiced note in stages. Each guard logs and leaves the note untouched: an
    ''' imported document, a settled receivable or GNRE title, or a stored status other than
    ''' Faturado. Once ExcluirFinanceiro succeeds, it sets status code 4, reverses kardex and cost
    ''' rows, clears delivery, cost, message, credit and contract links, flags order and quote links
    ''' as cancelled, drops cumulative retentions when configured, recomputes each material's last
    ''' sale date and finally removes the payment. An exception at any point is logged and the
    ''' remaining steps are skipped.
    ''' </summary>
    Private Sub CancelarLancamento(ByVal notaFiscal As NotaFiscal)

        Dim sql As String = ""
        Dim TbLancamentosVenda As ADODB.Recordset
        Dim TbCustoCalcula As Recordset
        Dim Ds_Impostos_Cumulativos As Boolean = False
        Dim Tb_Parametros As Data.DataSet
        Dim listaItens As List(Of String)
        Dim cod_GNRE As String

        Try
            sql = ""

            ' Receives the notaFiscal Faturar holds, which may be the object returned by
            ' AtualizarStatusNotaFiscal. A Nothing value ends the cancellation without a log.
            If notaFiscal Is Nothing Then Return

            'VERIFICANDO SE A NOTA PODE SER CANCELADA
            If notaFiscal.Status = EStatusLancamento.Importado Then
                ' This check uses the in-memory status; the Faturado check further down reads the
                ' stored status instead.
                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, notaFiscal.Codigo, "CancelarLancamento: ATENÇÃO! DOCUMENTO IMPORTADO - IMPOSSÍVEL CONTINUAR")
                Exit Sub
            End If

            'VERIFICANDO SE O LANCAMENTO JÁ FOI BAIXADO NO FINANCEIRO
            TbLancamentosVenda = New ADODB.Recordset

            ' Only the first receivable title of the note has its CD_LANCAMENTO checked against
            ' the settlements table. A settled title stops the cancellation before anything is
            ' changed.
            With TbLancamentosVenda

                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = CursorLocationEnum.adUseClient

                sql = String.Format("SELECT CD_LANCAMENTO " &
                                    "FROM DBO.TBL_FINANCEIRO_TITULOS_ARECEBER " &
                                    "WHERE (CD_NOTA_FATURAMENTO = {0})", notaFiscal.Codigo)
                Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, NAME, 0, TbLancamentosVenda, sql)

                sql = String.Empty

                If .RecordCount > 0 Then

                    Dim TbBaixas As New ADODB.Recordset

                    With TbBaixas

                        .ActiveConnection = ConexaoBd.CnBanco
                        .CursorLocation = CursorLocationEnum.adUseClient

                        sql = "SELECT CD_LANCAMENTO " &
                                    "FROM DBO.TBL_FINANCEIRO_TITULOS_ARECEBER_BAIXAS " &
                                    "WHERE (CD_LANCAMENTO = " & TbLancamentosVenda.Fields("CD_LANCAMENTO").Value & ")"

                        Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, NAME, 0, TbBaixas, sql)

                        sql = String.Empty

                        ' A settlement row for that title stops the cancellation, and both
                        ' recordsets are closed before leaving.
                        If .RecordCount > 0 Then
                            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, System.Reflection.MethodBase.GetCurrentMethod().Name & ": Atenção! Titulo já baixado pelo Financeiro! Para Cancelar Cancele a Baixa do Titulo.")
                            .Close()
                            TbLancamentosVenda.Close()
                            Exit Sub
                        End If
                        .Close()

                    End With
                    TbBaixas = Nothing

                End If

                ' Busca_Campo_Tabela returns "" when the note has no GNRE row, and "" fails
                ' IsNumeric, so the GNRE check below is skipped.
                cod_GNRE = Busca_Campo_Tabela(System.Reflection.MethodBase.GetCurrentMethod().Name, NAME, "CD_GNRE", "TBL_NOTAS_FATURAMENTO_GNRE",
                                              "CD_LANCAMENTO = " & notaFiscal.Codigo, "", "")

                'IDENTIFICANDO A EXISTENCIA DE GNRE
                If IsNumeric(cod_GNRE) Then

                    ' The outer recordset is reused for the GNRE titles, so it is closed first if
                    ' the earlier query left it open.
                    If .State = ObjectStateEnum.adStateOpen Then .Close()

                    sql = "SELECT CD_LANCAMENTO " &
                          "FROM DBO.TBL_FINANCEIRO_TITULOS_ARECEBER " &
                          "WHERE (CD_GNRE = " & cod_GNRE & ")"

                    Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, NAME, 0, TbLancamentosVenda, sql)

                    sql = String.Empty

                    ' As with the note titles, only the first GNRE title's settlements are
                    ' checked.
                    If .RecordCount > 0 Then

                        Dim TbBaixas_Gnre As New ADODB.Recordset

                        With TbBaixas_Gnre

                            .ActiveConnection = ConexaoBd.CnBanco
                            .CursorLocation = CursorLocationEnum.adUseClient

                            sql = "SELECT CD_LANCAMENTO " &
                                    "FROM DBO.TBL_FINANCEIRO_TITULOS_ARECEBER_BAIXAS " &
                                    "WHERE (CD_LANCAMENTO = " & TbLancamentosVenda.Fields("CD_LANCAMENTO").Value & ")"

                            Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, NAME, 0, TbBaixas_Gnre, sql)

                            sql = String.Empty

                            If .RecordCount > 0 Then
                                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, System.Reflection.MethodBase.GetCurrentMethod().Name & ": Atenção! Titulo já baixado pelo Financeiro da GNRE! Para Cancelar Cancele a Baixa do Titulo da GNRE.")
                                .Close()
                                TbLancamentosVenda.Close()
                                Exit Sub
                            End If
                            .Close()

                        End With
                        TbBaixas_Gnre = Nothing

                    End If

                End If

                ' Closes whichever query the recordset last held, either note titles or GNRE
                ' titles.
                .Close()

            End With
            TbLancamentosVenda = Nothing

            'VERIFICANDO SE O DOCUMENTO ESTÁ COM O STATUS PARA CANCELAMENTO
            If Documento_Status(notaFiscal.Codigo) <> EStatusLancamento.Faturado Then
                ' The check uses CD_STATUS re-read from the table, not notaFiscal.Status. A note
                ' the pipeline never marked Faturado in the database is left as is.
                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, notaFiscal.Codigo, "CancelarLancamento: O STATUS DO DOCUMENTO NÃO PERMITE O CANCELAMENTO.")
                Exit Sub
            End If

            'Excluindo Financeiro
            If Not ExcluirFinanceiro(notaFiscal.Codigo) Then Exit Sub

            'ATUALIZANDO STATUS
            ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET CD_STATUS = 4 " &
                                      "WHERE (CD_LANCAMENTO = " & notaFiscal.Codigo & ")")

            'ATUALIZANDO CUSTO DESDOBRADO DA FICHA MESTRE
            TbCustoCalcula = New ADODB.Recordset

            ' For each item row the cost procedure runs first, then the four kardex deletes. The
            ' deletes filter only by origin 41 and lancamento, so the first row removes every
            ' kardex line of the note and later rows delete nothing. The lot and almoxarifado
            ' recalculations run after the deletes on each row, so they see the kardex without
            ' this note.
            With TbCustoCalcula
                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = CursorLocationEnum.adUseClient

                sql = "SELECT DBO.TBL_NOTAS_FATURAMENTO.CD_LANCAMENTO, DBO.TBL_NOTAS_FATURAMENTO_ITENS.CD_ID, DBO.TBL_NOTAS_FATURAMENTO_ITENS.CD_ALMOXARIFADO, " &
                      "DBO.TBL_NOTAS_FATURAMENTO_ITENS.CD_LOTE, DBO.TBL_NOTAS_FATURAMENTO.DT_EMISSAO, " &
                      "DBO.TBL_NOTAS_FATURAMENTO.CD_FILIAL, DBO.TBL_NOTAS_FATURAMENTO.CD_EMPRESA, DBO.TBL_NOTAS_FATURAMENTO_ITENS.CD_MATERIAL " &
                      "FROM DBO.TBL_NOTAS_FATURAMENTO INNER JOIN " &
                      "DBO.TBL_NOTAS_FATURAMENTO_ITENS ON DBO.TBL_NOTAS_FATURAMENTO.CD_LANCAMENTO = DBO.TBL_NOTAS_FATURAMENTO_ITENS.CD_LANCAMENTO " &
                      "WHERE(DBO.TBL_NOTAS_FATURAMENTO.CD_LANCAMENTO = " & notaFiscal.Codigo & ")"
                Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, NAME, 0, TbCustoCalcula, sql)
                sql = String.Empty
                If .RecordCount > 0 Then

                    Do While Not .EOF ' Executa o loop até o fim do arquivo.

                        'ATUALIZANDO CALCULO DE CUSTO
                        ConexaoBd.CnBanco.Execute("PROCEDURE_CALCULA_ESTOQUE " & .Fields("CD_EMPRESA").Value & ", 41," & .Fields("CD_LANCAMENTO").Value & ", " & .Fields("CD_ID").Value & ", '" & Format(.Fields("DT_EMISSAO").Value, "yyMMdd") & "', " & .Fields("CD_FILIAL").Value & ", " & .Fields("CD_MATERIAL").Value)

                        'EXCLUINDO KARDEX DO CUSTO MÉDIO
                        ConexaoBd.CnBanco.Execute("DELETE FROM  	DBO.TBL_MATERIAIS_KARDEX_CUSTO  			  " &
                                                  "WHERE (CD_ORIGEM = 41) AND (CD_LANCAMENTO = " & notaFiscal.Codigo & ")")

                        'EXCLUINDO KARDEX DO ESTOQUE
                        ConexaoBd.CnBanco.Execute("DELETE FROM  	DBO.TBL_MATERIAIS_KARDEX_ESTOQUE  			  " &
                                                  "WHERE (CD_ORIGEM = 41) AND (CD_LANCAMENTO = " & notaFiscal.Codigo & ")")

                        'EXCLUINDO KARDEX DO ESTOQUE POR LOTES
                        ConexaoBd.CnBanco.Execute("DELETE FROM  	DBO.TBL_MATERIAIS_KARDEX_ESTOQUE_LOTES  	  " &
                                                  "WHERE (CD_ORIGEM = 41) AND (CD_LANCAMENTO = " & notaFiscal.Codigo & ")")

                        'EXCLUINDO KARDEX DO ESTOQUE POR ALMOXARIFADO
                        ConexaoBd.CnBanco.Execute("DELETE FROM  	DBO.TBL_MATERIAIS_KARDEX_ESTOQUE_ALMOXARIFADO" &
                                                  " WHERE (CD_ORIGEM = 41) AND (CD_LANCAMENTO = " & notaFiscal.Codigo & ")")

                        'ATUALIZANDO ESTOQUE E CUSTO POR LOTES
                        If IsNumeric(.Fields("CD_LOTE").Value) Then ConexaoBd.CnBanco.Execute("SP_CALCULA_ESTOQUE_LOTES " & .Fields("CD_LOTE").Value & ", " & .Fields("CD_MATERIAL").Value)

                        'ATUALIZANDO O ESTOQUE POR ALMOXARIFADO
                        If IsNumeric(.Fields("CD_ALMOXARIFADO").Value) Then ConexaoBd.CnBanco.Execute("SP_CALCULA_ESTOQUE_ALMOXARIFADO " & .Fields("CD_ALMOXARIFADO").Value & ", " & .Fields("CD_MATERIAL").Value)

                        ' Logs each row's count, lancamento, lot and almoxarifado as a trace of
                        ' the reversal.
                        _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, notaFiscal.Codigo, "CancelarLancamento: " &
                                     vbCrLf & "TbEstoque_Calcula" & .RecordCount & "|" &
                                     vbCrLf & "CD_LANCAMENTO" & .Fields("CD_LANCAMENTO").Value & "|" &
                                     vbCrLf & "CD_LANCAMENTO" & notaFiscal.Codigo & vbCrLf & "CD_LOTE" & .Fields("CD_LOTE").Value & "|" &
                                     vbCrLf & "CD_ALMOXARIFADO" & .Fields("CD_ALMOXARIFADO").Value & "|")

                        .MoveNext()
                    Loop

                End If
                .Close()
            End With
            TbCustoCalcula = Nothing

            ' Removes the delivery control rows tied to the note. The deletes that follow cover
            ' unfolded costs of CD_ORIGEM 2, return messages and credit-limit entries recorded for
            ' it.
            ConexaoBd.CnBanco.Execute(String.Format("DELETE FROM DBO.TBL_CONTROLE_ENTREGAS " &
                                                    "WHERE CD_NOTA_FATURAMENTO = {0}", notaFiscal.Codigo))

            ConexaoBd.CnBanco.Execute(String.Format("DELETE FROM DBO.TBL_CUSTOS_DESDOBRADOS " &
                                                    "WHERE CD_LANCAMENTO = {0} AND CD_ORIGEM = 2", notaFiscal.Codigo))

            ConexaoBd.CnBanco.Execute(String.Format("DELETE FROM DBO.TBL_NOTAS_FATURAMENTO_MENSAGENS " &
                                                    "WHERE CD_LANCAMENTO = {0}", notaFiscal.Codigo))

            ConexaoBd.CnBanco.Execute(String.Format("DELETE FROM DBO.TBL_ENTIDADES_LIMITE_CREDITO " &
                                                    "WHERE CD_LANCAMENTO_FATURAMENTO = {0}", notaFiscal.Codigo))

            ' Order and quote links are kept but flagged with X_CANCELADO = 1 rather than deleted,
            ' for items and services alike.
            ConexaoBd.CnBanco.Execute(String.Format("UPDATE DBO.TBL_PEDIDOS_ITENS_FATURAMENTO SET X_CANCELADO = 1 " &
                                    "WHERE CD_LANCAMENTO_FATURAMENTO = {0}", notaFiscal.Codigo))

            ConexaoBd.CnBanco.Execute(String.Format("UPDATE DBO.TBL_PEDIDOS_SERVICOS_FATURAMENTO SET X_CANCELADO = 1 " &
                                    "WHERE CD_LANCAMENTO_FATURAMENTO = {0}", notaFiscal.Codigo))

            ConexaoBd.CnBanco.Execute(String.Format("UPDATE DBO.TBL_ORCAMENTOS_ITENS_FATURAMENTO SET X_CANCELADO = 1 " &
                                    "WHERE CD_LANCAMENTO_FATURAMENTO = {0}", notaFiscal.Codigo))

            ConexaoBd.CnBanco.Execute(String.Format("UPDATE DBO.TBL_ORCAMENTOS_SERVICOS_FATURAMENTO SET X_CANCELADO = 1 " &
                                    "WHERE CD_LANCAMENTO_FATURAMENTO = {0}", notaFiscal.Codigo))

            'Limpando tabela TBL_NOTAS_FATURAMENTO_CONTRATOS_VINCULADOS, caso exista pedidos vinculados.
            ConexaoBd.CnBanco.Execute(String.Format("DELETE FROM TBL_NOTAS_FATURAMENTO_CONTRATOS_VINCULADOS " &
                                    "WHERE CD_LANCAMENTO = {0}", notaFiscal.Codigo))

            'Verificando se somente recolhedora dentro do estado executa estorno de impostos cumulativos sempre que cancelar uma nota de venda
            Ds_Impostos_Cumulativos = False
            ' X_REGRA_PIS_COFINS_CSLL_CUMULATIVA is read as text and converted with CType, which
            ' accepts "True"/"False" and numeric text such as "1" or "0". Only a True value
            ' deletes the note's cumulative retention rows.
            Tb_Parametros = Funcoes.Get_Configuracoes_Impostos()

            If ((Tb_Parametros.Tables.Count > 0 And Tb_Parametros.Tables(0).Rows.Count > 0)) Then
                Ds_Impostos_Cumulativos = CType(Tb_Parametros.Tables(0).Rows(0).Item("X_REGRA_PIS_COFINS_CSLL_CUMULATIVA").ToString(), Boolean)
            End If

            'ATUALIZANDO CALCULO DOS IMPOSTOS CUMULATIVOS 
            If Ds_Impostos_Cumulativos Then

                'ATUALIZANDO CALCULO DOS IMPOSTOS CUMULATIVOS 
                ConexaoBd.CnBanco.Execute("DELETE FROM DBO.TBL_NOTAS_FATURAMENTO_RETENCAO_IMPOSTOS_CUMULATIVO " &
                                          "WHERE CD_LANCAMENTO = " & notaFiscal.Codigo)

            End If

            ' For each material on the note, the last sale date is recomputed from the remaining
            ' notes and PDV coupons. RetornaDataUltimaNotaEmitida returns Nothing when nothing
            ' remains, and IsDBNull(Nothing) is False, so the update still runs and writes NULL.
            ' The lookup query runs up to three times per material.
            listaItens = Funcoes.RetornaItensNota(notaFiscal.Codigo, True)

            If listaItens.Count > 0 Then

                For Each itemNota In listaItens

                    If Not IsDBNull(RetornaDataUltimaNotaEmitida(itemNota)) Then

                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_MATERIAIS SET DT_ULTIMA_VENDA = " & If(IsNothing(RetornaDataUltimaNotaEmitida(itemNota)) = True, "NULL", "'" & RetornaDataUltimaNotaEmitida(itemNota) & "'") & " WHERE CD_MATERIAL =  " & itemNota)
                    End If
                Next

            End If

            'VERIFICANDO EXISTENCIA DE PAGAMENTO 
            ExcluirPagamento(notaFiscal.Codigo)

        Catch ex As Exception
            ' The single Catch covers the whole method, so an error midway skips every later step,
            ' including ExcluirPagamento.
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, notaFiscal.Codigo, "CancelarLancamento: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the note's CD_STATUS as a Byte. When no row exists, reading the field fails, the
    ''' error is logged and the function returns its default 0; a status above 255 ends the same
    ''' way.
    ''' </summary>
    Private Function Documento_Status(ByVal codigoLancamento As Integer) As Byte

        Try

            Dim sql As String
            Dim tbNota As ADODB.Recordset
            tbNota = New ADODB.Recordset
            Dim codigoStatus As Byte

            sql = ""

            With tbNota
                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = CursorLocationEnum.adUseClient

                sql = String.Format("SELECT CD_STATUS " &
                      "FROM DBO.TBL_NOTAS_FATURAMENTO " &
                      "WHERE (CD_LANCAMENTO = {0})", codigoLancamento)
                Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, NAME, 0, tbNota, sql)

                sql = String.Empty

                codigoStatus = .Fields("CD_STATUS").Value

                .Close()
            End With
            tbNota = Nothing

            Return codigoStatus

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, codigoLancamento, "Documento_Status: " & ex.Message)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Irá excluir o financeiro
    ''' </summary>
    ''' <param name="codigoLancamento"></param>
    ''' <returns></returns>
    Private Function ExcluirFinanceiro(codigoLancamento As Integer) As Boolean

        Try

            ' A fresh FinanceiroNotaFiscalServico is built for the lancamento on every call.
            ' Reaching Return True means ExcluirLancamentosFinanceiro completed without throwing.
            Call New Negocios.Financeiro.FinanceiroNotaFiscalServico(Global.Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia, codigoLancamento) _
            .ExcluirLancamentosFinanceiro()

            Return True
        Catch ex As Entities.Excecoes.TituloBaixadoExcecao
            ' A settled title and any other failure both return False, logged, and
            ' CancelarLancamento stops at that point.
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, codigoLancamento, "ExcluirFinanceiro: " & ex.Message)
            Return False
        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, codigoLancamento, "ExcluirFinanceiro: " & ex.Message)
            Return False
        End Try

    End Function

#Region "Pagamento"

    ''' <summary>
    ''' Finds the latest remaining sale date of a material in the current company and branch. It
    ''' takes the newest note with status code 2 whose CME has X_ESTOQUE set, and the newest PDV
    ''' coupon with status code 2. The outer query formats both as yyyyMMdd text and keeps the
    ''' greater; fixed-width text of that form sorts in date order. The cancelled note already has
    ''' status code 4 when this runs, so it is left out.
    ''' </summary>
    Private Function RetornaDataUltimaNotaEmitida(codigoItem As String) As String

        Dim sql As New Text.StringBuilder
        sql.AppendLine("SELECT TOP 1 FORMAT(DT_EMISSAO, 'yyyyMMdd') FROM(")
        sql.AppendLine("SELECT * FROM (SELECT TOP 1 DT_EMISSAO FROM TBL_NOTAS_FATURAMENTO")
        sql.AppendLine("INNER JOIN TBL_NOTAS_FATURAMENTO_ITENS")
        sql.AppendLine("ON TBL_NOTAS_FATURAMENTO.CD_LANCAMENTO = TBL_NOTAS_FATURAMENTO_ITENS.CD_LANCAMENTO")
        sql.AppendLine("INNER JOIN TBL_CME")
        sql.AppendLine("ON TBL_NOTAS_FATURAMENTO_ITENS.CD_CME = TBL_CME.CD_CME")
        sql.AppendLine($"WHERE TBL_NOTAS_FATURAMENTO_ITENS.CD_MATERIAL = {codigoItem}")
        sql.AppendLine("AND TBL_NOTAS_FATURAMENTO.CD_STATUS = 2")
        sql.AppendLine("AND TBL_CME.X_ESTOQUE = 1")
        sql.AppendLine($"AND TBL_NOTAS_FATURAMENTO.CD_EMPRESA =  {_codigoEmpresa} AND TBL_NOTAS_FATURAMENTO.CD_FILIAL = {_codigoFilial}")
        sql.AppendLine("ORDER BY 1 DESC) AS NOTAS")
        sql.AppendLine("")
        sql.AppendLine("UNION ALL")
        sql.AppendLine("")
        sql.AppendLine("SELECT * FROM (SELECT TOP 1 DT_CUPOM_FISCAL AS DT_EMISSAO FROM TBL_PDV")
        sql.AppendLine("INNER JOIN TBL_PDV_ITENS")
        sql.AppendLine("ON TBL_PDV.CD_PDV = TBL_PDV_ITENS.CD_PDV")
        sql.AppendLine($"WHERE TBL_PDV_ITENS.CD_MATERIAL = {codigoItem}")
        sql.AppendLine("AND TBL_PDV.CD_STATUS = 2")
        sql.AppendLine($"AND CD_EMPRESA =  {_codigoEmpresa} AND CD_FILIAL = {_codigoFilial}")
        sql.AppendLine("ORDER BY 1 DESC) AS CUPONS) AS TABELA")
        sql.AppendLine("ORDER BY 1 DESC")

        Dim repositorio As New Repositorio.RepositorioBase
        Dim retorno As String = repositorio.BuscarPorQuery(Of String)(sql.ToString())

        ' Whether BuscarPorQuery gives Nothing or "" for no row, the VB comparison Nothing = "" is
        ' True, so both map to Nothing.
        If retorno = "" Then
            Return Nothing
        Else
            Return retorno
        End If
    End Function

    ''' <summary>
    ''' Last step of CancelarLancamento; a failure here is only logged.
    ''' </summary>
    Private Sub ExcluirPagamento(ByVal codigoLancamento As Integer)

        Try

            ' Built with the same OrigemPagamento.NotaFiscal and TipoPagamento.Vista arguments as
            ' GerarPagamentoAutomaticamente, so it addresses the payment that method created.
            _lancamentoServico = New Negocios.Faturamento.PagamentoLancamentoServico(OrigemPagamento.NotaFiscal, TipoPagamento.Vista, codigoLancamento)
            _lancamentoServico.ExcluirPagamento()

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, codigoLancamento, "ExcluirPagamento: " & ex.Message)
        End Try

    End Sub

#End Region


    ''' <summary>
    ''' No Try here, so an exception from financial generation reaches Faturar's Catch and cancels
    ''' the note. movimentaCredito is the last item's flag collected by Faturar.
    ''' </summary>
    Private Sub GerarFinanceiro(ByVal codigoLancamento As Integer, ByVal movimentaCredito As Boolean)

        Dim financeiroServico As New Negocios.Financeiro.FinanceiroNotaFiscalServico(Global.Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia, codigoLancamento)

        financeiroServico.GerarFinanceiro(movimentaCredito)

    End Sub

    ''' <summary>
    ''' Posts accounting for the note only when all three codes are numeric and the system default
    ''' Contabilizar is on. Faturar passes Integer codes, which VB converts to String. Errors are
    ''' logged against the note, and Faturar continues.
    ''' </summary>
    Private Sub Gera_Contabilizacao(ByVal Cod_Lancamento_NF As String, ByVal Cod_Filial As String, ByVal Cod_Forma_Pagamento As String)

        Dim con As nMivorioEmpresarial_Arquivos.Contabilizacao.Contabilizacao

        Try

            If Not IsNumeric(Cod_Lancamento_NF) Then Exit Sub
            If Not IsNumeric(Cod_Filial) Then Exit Sub
            If Not IsNumeric(Cod_Forma_Pagamento) Then Exit Sub

            If Not _padroesRepositorio.ObterConfiguracoesPadraoSistema.Contabilizar Then Exit Sub

            con = New nMivorioEmpresarial_Arquivos.Contabilizacao.Contabilizacao(ConexaoBd.CnBanco, nMivorioEmpresarial_Arquivos.Contabilizacao.OrigemContabilizacao.NotaFiscalDeVenda, Cod_Lancamento_NF)

            con.ProcessarLancamento()

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, CType(Cod_Lancamento_NF, Integer), String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the material may leave stock, or False after logging and writing a
    ''' TMP_VALIDACAO_ESTOQUE row for the user. Up to three checks apply: by lot, by almoxarifado,
    ''' and a plain total when neither applies. Each check fails when available stock is below the
    ''' requested quantity. When both configuration flags are on, it also fails when available minus
    ''' requested minus open order quantity is negative. An exception is logged and the function
    ''' returns its default False.
    ''' </summary>
    Public Function Verifica_Estoque_Material(ByVal Cd_CME As Long, ByVal Cd_Material As Long, ByVal Cd_Filial As Long, ByVal Nr_Quantidade As String, ByVal Cod_Lote As String, ByVal Cod_Almoxarifado As String, Optional ByVal validaDiferenca As Boolean = False, Optional ByVal codigoPedido As Integer = 0, Optional ByVal atualizarLotes As Boolean = False) As Boolean

        Try
            Dim Sql As String

            ' Non-numeric lot or almoxarifado codes become "0". The later CType and CInt
            ' conversions then succeed, and the lot and almoxarifado checks are skipped.
            If Not IsNumeric(Cod_Lote) Then Cod_Lote = "0"
            If Not IsNumeric(Cod_Almoxarifado) Then Cod_Almoxarifado = "0"

            Dim Estoque_Valida_Quantidade_Outras_Pedidos_Anterior As Boolean = False
            Dim Estoque_Valida_Quantidade_Outras_Pedidos_Faturamento As Boolean = False

            ' Reads the pedidos flag X_VALIDA_ESTOQUE_QUANTIDADE_PEDIDO_ANTERIOR and the
            ' orçamentos flag X_VALIDAR_ESTOQUE_GERAR_PEDIDO for the Variaveis branch and company.
            ' Both must be True for the open-orders comparison, and an empty result leaves a flag
            ' False.
            Dim Tb_Configuracoes As Data.DataSet = Get_Configuracoes_Pedidos()

            ' INFORMACOES DE PEDIDOS
            If (Tb_Configuracoes.Tables.Count > 0 AndAlso Tb_Configuracoes.Tables(0).Rows.Count > 0) Then
                Estoque_Valida_Quantidade_Outras_Pedidos_Anterior = CType(Tb_Configuracoes.Tables(0).Rows(0).Item("X_VALIDA_ESTOQUE_QUANTIDADE_PEDIDO_ANTERIOR").ToString(), Boolean)
            End If

            Tb_Configuracoes = Get_Configuracoes_Orcamentos()

            ' INFORMACOES DE  ORCAMENTOS
            If (Tb_Configuracoes.Tables.Count > 0 AndAlso Tb_Configuracoes.Tables(0).Rows.Count > 0) Then
                Estoque_Valida_Quantidade_Outras_Pedidos_Faturamento = CType(Tb_Configuracoes.Tables(0).Rows(0).Item("X_VALIDAR_ESTOQUE_GERAR_PEDIDO").ToString(), Boolean)
            End If

            Dim valida_estoque As Boolean = True
            Dim tem_estoque As Boolean = False

            ' A positive CME code reads X_ESTOQUE from TBL_CME and converts that text to Boolean.
            ' When the flag is off, the material skips every check and passes. A CME code of zero
            ' or less always runs the checks.
            If Cd_CME > 0 Then
                tem_estoque = Busca_Campo_Tabela(System.Reflection.MethodBase.GetCurrentMethod().Name, "", "X_ESTOQUE", "TBL_CME", "CD_CME = " & Cd_CME, "", "")
            Else
                tem_estoque = True
            End If

            If tem_estoque Then
                Dim TbDadosEstoque As New ADODB.Recordset
                Sql = ""
                TbDadosEstoque.ActiveConnection = ConexaoBd.CnBanco
                TbDadosEstoque.CursorLocation = CursorLocationEnum.adUseClient


                Dim filtroPedidoAnterior As String = ""
                ' Excludes one order from the open-orders sum. Faturar passes 0, so every open
                ' order counts.
                If codigoPedido > 0 Then
                    filtroPedidoAnterior = $" AND CD_PEDIDO <> {codigoPedido} "
                End If


                ' The lot check runs only when automatic lot lookup is configured as 0 or
                ' atualizarLotes is True. Faturar passes False, so with automatic lookup
                ' configured, an item with lot 5 is not checked here. Because it has a lot, it is
                ' also excluded from the plain check below, so it passes.
                If CType(Cod_Lote, Integer) > 0 Then
                    If _
                            BuscarConfiguracaoFaturamentoBuscaLotesAutomaticamente() = 0 _
                            OrElse atualizarLotes Then

                        If TbDadosEstoque.State = ObjectStateEnum.adStateOpen Then TbDadosEstoque.Close()
                        Sql = "SELECT CD_LOTE, DS_LOTE, CD_MATERIAL, DS_MATERIAL, " &
                              "SUM(NR_ENTRADA) - SUM(NR_SAIDA) AS NR_ESTOQUE_DISPONIVEL " &
                              "FROM DBO.SEL_MATERIAIS_KARDEX_ESTOQUE_LOTES " &
                              "WHERE (CD_MATERIAL = " & Cd_Material & ") AND (CD_LOTE = " & Cod_Lote & ") AND (CD_FILIAL = " & Cd_Filial & ") AND (CD_EMPRESA = " & Variaveis.Codigo_Empresa & ") " &
                              "GROUP BY CD_LOTE, DS_LOTE, CD_MATERIAL, DS_MATERIAL"

                        Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, "", 0, TbDadosEstoque, Sql)
                        Sql = String.Empty

                        ' Sums NR_QUANTIDADE of open order items (finalization, lost and quote
                        ' flags all 0) for this material and lot in the Variaveis company and
                        ' branch. The result is text, "0" when there are none.
                        Dim SomaOutrosPedidos As String = Sum_Campo_Tabela("NR_QUANTIDADE", "SEL_PEDIDOS_ITENS", "CD_MATERIAL = " & Cd_Material & " AND X_FINALIZACAO = 0 AND X_PERDIDO = 0 AND X_ORCAMENTO = 0 AND CD_EMPRESA = " & Variaveis.Codigo_Empresa & " AND CD_FILIAL = " & Variaveis.Codigo_Filial & " AND CD_LOTE = " & Cod_Lote & filtroPedidoAnterior)

                        If TbDadosEstoque.RecordCount > 0 Then

                            ' Diferenca uses late-bound arithmetic on the field and two strings.
                            ' Available 10, requested "4" and open orders "3" give 10 - 4 - 3 = 3,
                            ' which passes; open orders "7" give -1, which fails only if both
                            ' configuration flags are on. Available 3 against requested 4 fails
                            ' the first test regardless of flags.
                            Dim Diferenca As Object = TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value - Nr_Quantidade - SomaOutrosPedidos

                            If CDbl(TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value) < CDbl(Nr_Quantidade) Then
                                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Verifica_Estoque_Material: " & vbCrLf & "PRODUTO: " & TbDadosEstoque.Fields("CD_MATERIAL").Value & " - " & TbDadosEstoque.Fields("DS_MATERIAL").Value & vbCrLf & vbCrLf & "LOTE: " & TbDadosEstoque.Fields("CD_LOTE").Value & " - " & TbDadosEstoque.Fields("DS_LOTE").Value & vbCrLf & vbCrLf & "Estoque Disponível: " & TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value & "  Quantidade Solicitada: " & Nr_Quantidade & vbCrLf)

                                ' Descriptions go through TextoSql and numbers through Replace of
                                ' the decimal comma, so the row keeps valid SQL literals. The row
                                ' carries user, material, lot, quantities and the difference.
                                ConexaoBd.CnBanco.Execute("INSERT INTO DBO.TMP_VALIDACAO_ESTOQUE (    CD_USUARIO,             CD_MATERIAL,                            DS_MATERIAL,                           CD_LOTE,                           DS_LOTE,                          NR_QUANTIDADE_DISPONIVEL,                                                NR_QUANTIDADE_SOLICITADA,                       NR_QUANTIDADE_OUTROS_PEDIDOS,                             VL_DIFERENCA) " &
                                                                                  "VALUES                                      (" & Variaveis.Codigo_Usuario & ", " & TbDadosEstoque.Fields("CD_MATERIAL").Value & ", '" & TextoSql(TbDadosEstoque.Fields("DS_MATERIAL").Value) & "', " & TbDadosEstoque.Fields("CD_LOTE").Value & ", '" & TextoSql(TbDadosEstoque.Fields("DS_LOTE").Value) & "', " & Replace(CDbl(TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value), ",", ".") & ", " & Replace(CDbl(Nr_Quantidade), ",", ".") & ", " & Replace(CDbl(SomaOutrosPedidos), ",", ".") & ", " & Replace(CDbl(Diferenca), ",", ".") & ")")
                                valida_estoque = False
                            ElseIf (Estoque_Valida_Quantidade_Outras_Pedidos_Anterior And Estoque_Valida_Quantidade_Outras_Pedidos_Faturamento) = True And Diferenca < 0 Then

                                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Verifica_Estoque_Material:" & vbCrLf & "PRODUTO: " & TbDadosEstoque.Fields("CD_MATERIAL").Value & " - " & TbDadosEstoque.Fields("DS_MATERIAL").Value & vbCrLf & vbCrLf & "Estoque Disponível: " & TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value & "   Quantidade Solicitada: " & Nr_Quantidade & vbCrLf & vbCrLf & "Quantidade Outros Pedidos: " & SomaOutrosPedidos & "  Diferença: " & Diferenca)
                                ConexaoBd.CnBanco.Execute("INSERT INTO DBO.TMP_VALIDACAO_ESTOQUE (    CD_USUARIO,             CD_MATERIAL,                            DS_MATERIAL,                           CD_LOTE,                           DS_LOTE,                          NR_QUANTIDADE_DISPONIVEL,                                                NR_QUANTIDADE_SOLICITADA,                       NR_QUANTIDADE_OUTROS_PEDIDOS,                             VL_DIFERENCA) " &
                                                                                  "VALUES                                      (" & Variaveis.Codigo_Usuario & ", " & TbDadosEstoque.Fields("CD_MATERIAL").Value & ", '" & TextoSql(TbDadosEstoque.Fields("DS_MATERIAL").Value) & "', " & TbDadosEstoque.Fields("CD_LOTE").Value & ", '" & TextoSql(TbDadosEstoque.Fields("DS_LOTE").Value) & "', " & Replace(CDbl(TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value), ",", ".") & ", " & Replace(CDbl(Nr_Quantidade), ",", ".") & ", " & Replace(CDbl(SomaOutrosPedidos), ",", ".") & ", " & Replace(CDbl(Diferenca), ",", ".") & ")")
                                valida_estoque = False
                            End If
                        Else
                            ' No kardex row for the lot means zero availability, which always
                            ' fails. Requested 4 with open orders 3 records a difference of 0 - 4
                            ' - 3 = -7.
                            Dim DiferencaZerada As Double = 0 - Nr_Quantidade - SomaOutrosPedidos

                            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Verifica_Estoque_Material:" & vbCrLf & "PRODUTO: " & Cd_Material & vbCrLf & vbCrLf & "LOTE: " & Cod_Lote & vbCrLf & vbCrLf & "Estoque Disponível: 0,00     Quantidade Solicitada: " & Nr_Quantidade & vbCrLf)
                            ConexaoBd.CnBanco.Execute("INSERT INTO DBO.TMP_VALIDACAO_ESTOQUE (    CD_USUARIO,             CD_MATERIAL,      DS_MATERIAL,                    CD_LOTE,       DS_LOTE,                    NR_QUANTIDADE_DISPONIVEL, NR_QUANTIDADE_SOLICITADA,                        NR_QUANTIDADE_OUTROS_PEDIDOS,                             VL_DIFERENCA) " &
                                                                              "VALUES                                      (" & Variaveis.Codigo_Usuario & ", " & Cd_Material & ", 'NAO ENCONTRADO NO ESTOQUE', " & Cod_Lote & ", 'NAO ENCONTRADO NO ESTOQUE', 0,                    " & Replace(CDbl(Nr_Quantidade), ",", ".") & ", " & Replace(CDbl(SomaOutrosPedidos), ",", ".") & ", " & Replace(CDbl(DiferencaZerada), ",", ".") & ")")
                            valida_estoque = False
                        End If

                    End If

                End If

                If _controlePorAlmoxarifado = 1 Then
                    If CDbl(Cod_Almoxarifado) > 0 Then

                        If TbDadosEstoque.State = ObjectStateEnum.adStateOpen Then TbDadosEstoque.Close()

                        ' Same tests as the lot branch, run against
                        ' SEL_MATERIAIS_KARDEX_ESTOQUE_ALMOXARIFADO and the open orders of the
                        ' same almoxarifado.
                        Sql = "SELECT CD_ALMOXARIFADO, DS_ALMOXARIFADO, CD_MATERIAL, DS_MATERIAL, " &
                              "SUM(NR_ENTRADA) - SUM(NR_SAIDA) AS NR_ESTOQUE_DISPONIVEL " &
                              "FROM DBO.SEL_MATERIAIS_KARDEX_ESTOQUE_ALMOXARIFADO " &
                              "WHERE (CD_MATERIAL = " & Cd_Material & ") AND (CD_ALMOXARIFADO = " & Cod_Almoxarifado & ") AND (CD_FILIAL = " & Cd_Filial & ") AND (CD_EMPRESA = " & Variaveis.Codigo_Empresa & ") " &
                              "GROUP BY CD_ALMOXARIFADO, DS_ALMOXARIFADO, CD_MATERIAL, DS_MATERIAL"

                        Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, "", 0, TbDadosEstoque, Sql)
                        Sql = String.Empty

                        Dim SomaOutrosPedidos As String = Sum_Campo_Tabela("NR_QUANTIDADE", "SEL_PEDIDOS_ITENS", "CD_MATERIAL = " & Cd_Material & " AND X_FINALIZACAO = 0 AND X_PERDIDO = 0 AND X_ORCAMENTO = 0 AND CD_EMPRESA = " & Variaveis.Codigo_Empresa & " AND CD_FILIAL = " & Variaveis.Codigo_Filial & " AND CD_ALMOXARIFADO = " & Cod_Almoxarifado & filtroPedidoAnterior)

                        If TbDadosEstoque.RecordCount > 0 Then

                            Dim Diferenca As Object = TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value - Nr_Quantidade - SomaOutrosPedidos

                            If CDbl(TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value) < CDbl(Nr_Quantidade) Then
                                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Verifica_Estoque_Material:" & vbCrLf & "PRODUTO: " & TbDadosEstoque.Fields("CD_MATERIAL").Value & " - " & TbDadosEstoque.Fields("DS_MATERIAL").Value & vbCrLf & vbCrLf & "ALMOXARIFADO: " & TbDadosEstoque.Fields("CD_ALMOXARIFADO").Value & " - " & TbDadosEstoque.Fields("DS_ALMOXARIFADO").Value & vbCrLf & vbCrLf & "Estoque Disponível: " & TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value & "     Quantidade Solicitada: " & Nr_Quantidade & vbCrLf)

                                ' This failure path and the not-found path below clear the user's
                                ' earlier TMP_VALIDACAO_ESTOQUE rows before inserting. The
                                ' open-orders path inserts without clearing, as do all the lot and
                                ' plain paths.
                                ConexaoBd.CnBanco.Execute("DELETE FROM DBO.TMP_VALIDACAO_ESTOQUE WHERE CD_USUARIO = " & Variaveis.Codigo_Usuario)
                                ConexaoBd.CnBanco.Execute("INSERT INTO DBO.TMP_VALIDACAO_ESTOQUE (    CD_USUARIO,             CD_MATERIAL,                            DS_MATERIAL,                           CD_ALMOXARIFADO,                           DS_ALMOXARIFADO,                          NR_QUANTIDADE_DISPONIVEL,                                                NR_QUANTIDADE_SOLICITADA,                        NR_QUANTIDADE_OUTROS_PEDIDOS,                             VL_DIFERENCA) " &
                                                                                  "VALUES                                      (" & Variaveis.Codigo_Usuario & ", " & TbDadosEstoque.Fields("CD_MATERIAL").Value & ", '" & TextoSql(TbDadosEstoque.Fields("DS_MATERIAL").Value) & "', " & TbDadosEstoque.Fields("CD_ALMOXARIFADO").Value & ", '" & TextoSql(TbDadosEstoque.Fields("DS_ALMOXARIFADO").Value) & "', " & Replace(CDbl(TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value), ",", ".") & ", " & Replace(CDbl(Nr_Quantidade), ",", ".") & ", " & Replace(CDbl(SomaOutrosPedidos), ",", ".") & ", " & Replace(CDbl(Diferenca), ",", ".") & ")")
                                valida_estoque = False
                            ElseIf (Estoque_Valida_Quantidade_Outras_Pedidos_Anterior And Estoque_Valida_Quantidade_Outras_Pedidos_Faturamento) = True And Diferenca < 0 Then

                                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Verifica_Estoque_Material:" & vbCrLf & "PRODUTO: " & TbDadosEstoque.Fields("CD_MATERIAL").Value & " - " & TbDadosEstoque.Fields("DS_MATERIAL").Value & vbCrLf & vbCrLf & "Estoque Disponível: " & TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value & "     Quantidade Solicitada: " & Nr_Quantidade & vbCrLf & vbCrLf & "Quantidade Outros Pedidos: " & SomaOutrosPedidos & "     Diferença: " & Diferenca)

                                ConexaoBd.CnBanco.Execute("INSERT INTO DBO.TMP_VALIDACAO_ESTOQUE (    CD_USUARIO,             CD_MATERIAL,                            DS_MATERIAL,                           CD_ALMOXARIFADO,                           DS_ALMOXARIFADO,                          NR_QUANTIDADE_DISPONIVEL,                                                NR_QUANTIDADE_SOLICITADA,                        NR_QUANTIDADE_OUTROS_PEDIDOS,                             VL_DIFERENCA) " &
                                                                                  "VALUES                                      (" & Variaveis.Codigo_Usuario & ", " & TbDadosEstoque.Fields("CD_MATERIAL").Value & ", '" & TextoSql(TbDadosEstoque.Fields("DS_MATERIAL").Value) & "', " & TbDadosEstoque.Fields("CD_ALMOXARIFADO").Value & ", '" & TextoSql(TbDadosEstoque.Fields("DS_ALMOXARIFADO").Value) & "', " & Replace(CDbl(TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value), ",", ".") & ", " & Replace(CDbl(Nr_Quantidade), ",", ".") & ", " & Replace(CDbl(SomaOutrosPedidos), ",", ".") & ", " & Replace(CDbl(Diferenca), ",", ".") & ")")
                                valida_estoque = False

                            End If
                        Else
                            Dim DiferencaZerada As Double = 0 - Nr_Quantidade - SomaOutrosPedidos

                            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Verifica_Estoque_Material:" & vbCrLf & "PRODUTO: " & Cd_Material & vbCrLf & vbCrLf & "ALMOXARIFADO: " & Cod_Almoxarifado & vbCrLf & vbCrLf & "Estoque Disponível: 0,00     Quantidade Solicitada: " & Nr_Quantidade & vbCrLf)

                            ConexaoBd.CnBanco.Execute("DELETE FROM DBO.TMP_VALIDACAO_ESTOQUE WHERE CD_USUARIO = " & Variaveis.Codigo_Usuario)
                            ConexaoBd.CnBanco.Execute("INSERT INTO DBO.TMP_VALIDACAO_ESTOQUE (    CD_USUARIO,             CD_MATERIAL,      DS_MATERIAL,                    CD_ALMOXARIFADO,       DS_ALMOXARIFADO,            NR_QUANTIDADE_DISPONIVEL, NR_QUANTIDADE_SOLICITADA,                        NR_QUANTIDADE_OUTROS_PEDIDOS,                             VL_DIFERENCA) " &
                                                                          "VALUES                                      (" & Variaveis.Codigo_Usuario & ", " & Cd_Material & ", 'NAO ENCONTRADO NO ESTOQUE', " & Cod_Almoxarifado & ", 'NAO ENCONTRADO NO ESTOQUE', 0,                    " & Replace(CDbl(Nr_Quantidade), ",", ".") & ", " & Replace(CDbl(SomaOutrosPedidos), ",", ".") & ", " & Replace(CDbl(DiferencaZerada), ",", ".") & ")")
                            valida_estoque = False
                        End If

                    End If

                End If

                ' The plain total check applies when there is no lot and either almoxarifado
                ' control is off or no almoxarifado is given. With _controlePorAlmoxarifado False,
                ' False = 0 holds, so the condition reduces to lot ≤ 0.
                If CInt(Cod_Lote) <= 0 And (_controlePorAlmoxarifado = 0 Or CInt(Cod_Almoxarifado) <= 0) Then

                    If TbDadosEstoque.State = ObjectStateEnum.adStateOpen Then TbDadosEstoque.Close()

                    ' Availability here is NR_ESTOQUE from SEL_CONSULTA_ESTOQUE_KARDEX for the
                    ' material, branch and company. Open orders are summed without lot or
                    ' almoxarifado filters.
                    Sql = "SELECT CD_MATERIAL, DS_MATERIAL, NR_ESTOQUE AS NR_ESTOQUE_DISPONIVEL " &
                          "FROM DBO.SEL_CONSULTA_ESTOQUE_KARDEX" &
                          " WHERE CD_MATERIAL = " & Cd_Material & " AND CD_FILIAL = " & Cd_Filial & " AND CD_EMPRESA = " & Variaveis.Codigo_Empresa

                    Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, "", 0, TbDadosEstoque, Sql)
                    Sql = String.Empty

                    Dim SomaOutrosPedidos As String = Sum_Campo_Tabela("NR_QUANTIDADE", "SEL_PEDIDOS_ITENS", "CD_MATERIAL = " & Cd_Material & " AND X_FINALIZACAO = 0 AND X_PERDIDO = 0 AND X_ORCAMENTO = 0 AND CD_EMPRESA = " & Variaveis.Codigo_Empresa & " AND CD_FILIAL = " & Variaveis.Codigo_Filial & filtroPedidoAnterior)

                    If TbDadosEstoque.RecordCount > 0 Then
                        Dim Diferenca As Object = TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value - Nr_Quantidade - SomaOutrosPedidos

                        If CDbl(TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value) < CDbl(Nr_Quantidade) Then
                            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Verifica_Estoque_Material:" & vbCrLf & "PRODUTO: " & TbDadosEstoque.Fields("CD_MATERIAL").Value & " - " & TbDadosEstoque.Fields("DS_MATERIAL").Value & vbCrLf & vbCrLf & "Estoque Disponível: " & TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value & "     Quantidade Solicitada: " & Nr_Quantidade & vbCrLf)

                            ConexaoBd.CnBanco.Execute("INSERT INTO DBO.TMP_VALIDACAO_ESTOQUE (    CD_USUARIO,             CD_MATERIAL,                            DS_MATERIAL,                          NR_QUANTIDADE_DISPONIVEL,                                                NR_QUANTIDADE_SOLICITADA,                       NR_QUANTIDADE_OUTROS_PEDIDOS,                             VL_DIFERENCA) " &
                                                                      "VALUES                                      (" & Variaveis.Codigo_Usuario & ", " & TbDadosEstoque.Fields("CD_MATERIAL").Value & ", '" & TextoSql(TbDadosEstoque.Fields("DS_MATERIAL").Value) & "', " & Replace(CDbl(TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value), ",", ".") & ", " & Replace(CDbl(Nr_Quantidade), ",", ".") & ", " & Replace(CDbl(SomaOutrosPedidos), ",", ".") & ", " & Replace(CDbl(Diferenca), ",", ".") & ")")
                            valida_estoque = False
                        ElseIf (Estoque_Valida_Quantidade_Outras_Pedidos_Anterior And Estoque_Valida_Quantidade_Outras_Pedidos_Faturamento) = True And Diferenca < 0 Then

                            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Verifica_Estoque_Material:" & vbCrLf & "PRODUTO: " & TbDadosEstoque.Fields("CD_MATERIAL").Value & " - " & TbDadosEstoque.Fields("DS_MATERIAL").Value & vbCrLf & vbCrLf & "Estoque Disponível: " & TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value & "     Quantidade Solicitada: " & Nr_Quantidade & vbCrLf & vbCrLf & "Quantidade Outros Pedidos: " & SomaOutrosPedidos & "     Diferença: " & Diferenca)
                            ConexaoBd.CnBanco.Execute("INSERT INTO DBO.TMP_VALIDACAO_ESTOQUE (    CD_USUARIO,             CD_MATERIAL,                            DS_MATERIAL,                          NR_QUANTIDADE_DISPONIVEL,                                                NR_QUANTIDADE_SOLICITADA,                       NR_QUANTIDADE_OUTROS_PEDIDOS,                             VL_DIFERENCA) " &
                                                                      "VALUES                                      (" & Variaveis.Codigo_Usuario & ", " & TbDadosEstoque.Fields("CD_MATERIAL").Value & ", '" & TextoSql(TbDadosEstoque.Fields("DS_MATERIAL").Value) & "', " & Replace(CDbl(TbDadosEstoque.Fields("NR_ESTOQUE_DISPONIVEL").Value), ",", ".") & ", " & Replace(CDbl(Nr_Quantidade), ",", ".") & ", " & Replace(CDbl(SomaOutrosPedidos), ",", ".") & ", " & Replace(CDbl(Diferenca), ",", ".") & ")")
                            valida_estoque = False
                        End If

                    Else
                        ' A material absent from the kardex view fails with the same kind of
                        ' negative difference as in the lot branch.
                        Dim DiferencaZerada As Double = 0 - Nr_Quantidade - SomaOutrosPedidos

                        _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Verifica_Estoque_Material:" & vbCrLf & "PRODUTO: " & Cd_Material & vbCrLf & vbCrLf & "Estoque Disponível: 0,00     Quantidade Solicitada: " & Nr_Quantidade & vbCrLf)

                        ConexaoBd.CnBanco.Execute("INSERT INTO DBO.TMP_VALIDACAO_ESTOQUE (    CD_USUARIO,             CD_MATERIAL,                                 DS_MATERIAL,                                          NR_QUANTIDADE_DISPONIVEL,                                                NR_QUANTIDADE_SOLICITADA,                       NR_QUANTIDADE_OUTROS_PEDIDOS,                             VL_DIFERENCA) " &
                                                                      "VALUES                                      (" & Variaveis.Codigo_Usuario & ", " & Cd_Material & ", 'NAO ENCONTRADO NO ESTOQUE', 0, " & Replace(CDbl(Nr_Quantidade), ",", ".") & ", " & Replace(CDbl(SomaOutrosPedidos), ",", ".") & ", " & Replace(CDbl(DiferencaZerada), ",", ".") & ")")
                        valida_estoque = False
                    End If

                End If

                ' The recordset may still be open from whichever check ran last, so it is closed
                ' once here.
                If TbDadosEstoque.State = ObjectStateEnum.adStateOpen Then TbDadosEstoque.Close()
                TbDadosEstoque = Nothing

                Variaveis.frm_Chamou = ""
            End If

            ' A CME without stock control reaches this point with valida_estoque still True.
            Verifica_Estoque_Material = valida_estoque

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Verifica_Estoque_Material: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Doubles single quotes so text can sit inside a SQL literal: D'ÁGUA becomes D''ÁGUA.
    ''' Convert.ToString turns Nothing and DBNull into an empty string.
    ''' </summary>
    Private Function TextoSql(ByVal valor As Object) As String
        Return Convert.ToString(valor).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Reads the pedidos configuration for the Variaveis branch and company into table
    ''' TBL_CONFIGURACOES_PEDIDOS. On error it logs and returns the DataSet as filled so far, so
    ''' callers test Tables.Count and Rows.Count before reading. Verifica_Estoque_Material uses only
    ''' X_VALIDA_ESTOQUE_QUANTIDADE_PEDIDO_ANTERIOR.
    ''' </summary>
    Public Function Get_Configuracoes_Pedidos() As Data.DataSet

        Dim dataSet As New Data.DataSet

        Try

            Dim SQL As String = ""

            SQL = "SELECT X_EXIBIR_OUTRAS_NF_FATURAMENTO_AGRUPADO, " &
                  "X_ATUALIZA_REGRA_OBS_GERAR_NF, " &
                  "X_FATURAMENTO_RAPIDO, " &
                  "CD_ALMOXARIFADO_PADRAO, " &
                  "DS_ALMOXARIFADO_PADRAO, " &
                  "X_ATUALIZA_TRANSPORTADOR_MONTAGEM_CARGA, " &
                  "X_ZERAR_DESCONTO_ALTERAR_FORMA_PAGAMENTO, " &
                  "X_PERMITIR_FATURAR_PEDIDO_OP_PENDENTE, " &
                  "X_EXPORTAR_OBS_ITEM, " &
                  "X_VALIDAR_VENDAS_APRAZO, " &
                  "X_ADICIONAR_EMAIL_ENTIDADE_OBS_NF, " &
                  "X_ATUALIZA_VEICULO_MONTAGEM_CARGA, " &
                  "X_EXPORTAR_CODIGO_PEDIDO_OBS_NF, " &
                  "X_EXPORTAR_PARCELAS_NF, " &
                  "X_VALIDA_ESTOQUE_QUANTIDADE_PEDIDO_ANTERIOR, " &
                  "DS_TIPO_ITEM_ORDEM_PRODUTO, " &
                  "X_VALIDAR_SALDO_IMPORTACAO_PARCIAL, " &
                  "X_EXIBIR_PEDIDOS_STATUS_PERDIDO_IMPORTACAO, " &
                  "X_GERAR_PARCELAS_DT_ENTREGA, " &
                  "X_ATUALIZA_VALOR_VENDA_ALTERA_CARTEIRA, " &
                  "X_USA_CUSTO_MEDIO_IMPORTAR_OUTRAS_NF, " &
                  "X_PERMITIR_ITEM_VALOR_ZERO, " &
                  "X_PERMITIR_SERVICO_VALOR_ZERO, " &
                  "X_AGRUPAR_PRODUTOS_IMPORTACAO, " &
                  "X_EXPORTAR_OBS_ORDEM_PRODUCAO, " &
                  "X_ATUALIZA_VALOR_VENDA_ALTERA_FORMA_PAGAMENTO, " &
                  "X_EXIBIR_DADOS_ESTOQUE, " &
                  "X_FINALIZA_ORDEM_PRODUCAO_GERADA, " &
                  "X_EXIBIR_ITENS_PESQUISA, " &
                  "NR_REGISTROS_HISTORICO_ULTIMAS_VENDAS_PEDIDOS, " &
                  "X_GERAR_ITENS_ORDEM_ALFABETICA, " &
                  "X_VALIDA_ESTOQUE, " &
                  "X_USA_RESTRICAO, " &
                  "X_OBS_CARTEIRA_NF, " &
                  "X_OBS_FORMA_PAGAMENTO_NF, " &
                  "X_OBS_VENDEDOR_NF, " &
                  "X_CALCULA_DESCONTO, " &
                  "X_USA_COMANDO_PEDIDO_WEB, " &
                  "X_USA_MODELO_PEDIDO_WEB, " &
                  "CD_FRETE, " &
                  "X_GRAVAR_OBS_ITEM_ORDEM_PRODUCAO, " &
                  "X_GERAR_SALDO_INTEGRAL, " &
                  "X_OBRIGATORIO_INFORMAR_TIPO_PEDIDO, " &
                  "CD_TIPO_PEDIDO_PADRAO, " &
                  "DS_TIPO_PEDIDO_PADRAO, " &
                  "X_VALIDAR_MELHOR_DIA_FORMA_PAGAMENTO, " &
                  "X_OBRIGATORIO_INFORMAR_NUMERO_ORDEM_ENTREGA, " &
                  "X_GERAR_PARCELAS_IMPRESSAO, " &
                  "X_GERAR_OBSERVACAO_REGRA_AUTOMATICO, " &
                  "X_OBRIGATORIO_INFORMAR_DATA_ENTREGA_ITENS, " &
                  "X_SOLICITA_BLOQUEIO_PENDENCIA_FINANCEIRA, " &
                  "X_OBRIGATORIO_INFORMAR_TRANSPORTADOR, " &
                  "X_EXIBE_ESTOQUE_ALMOXARIFADO_PEDIDO_RAPIDO, " &
                  "NR_TELA_PEDIDO_PENDENTE_ABRIR, " &
                  "X_EXIBIR_ADIANTAMENTO_CLIENTE " &
                  "FROM DBO.SEL_CONFIGURACOES_PEDIDOS WHERE CD_FILIAL = " & Variaveis.Codigo_Filial & "" &
                  " And CD_EMPRESA = " & Variaveis.Codigo_Empresa & ""

            Set_Data_Pesquisa(SQL, dataSet, "TBL_CONFIGURACOES_PEDIDOS")
            SQL = String.Empty

            Return dataSet

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Get_Configuracoes_Pedidos: " & ex.Message)
            Return dataSet
        End Try

    End Function

    ''' <summary>
    ''' Same pattern for the orçamentos configuration, loaded into table
    ''' SEL_CONFIGURACOES_ORCAMENTOS. Verifica_Estoque_Material reads only
    ''' X_VALIDAR_ESTOQUE_GERAR_PEDIDO.
    ''' </summary>
    Public Function Get_Configuracoes_Orcamentos() As Data.DataSet

        Dim dataSet As New Data.DataSet

        Try

            Dim SQL As String = ""

            SQL = "SELECT X_VALIDAR_ESTOQUE_GERAR_PEDIDO, " &
                  "X_HABILITAR_COMISSAO, " &
                  "X_UTILIZAR_VL_CUSTO_DIGITADO, " &
                  "CD_CARTEIRA, " &
                  "CD_FORMA_PAGAMENTO, " &
                  "X_ATUALIZA_REGRA_OBS_GERAR_NF, " &
                  "X_FATURAMENTO_RAPIDO, " &
                  "DS_IMPOSTOS_PADRAO, " &
                  "X_ATUALIZA_VALOR_ORCAMENTO_VENCIMENTO, " &
                  "X_STATUS_SITUACAO_FATURAMENTO_LIMITE_CREDITO_DISPONIVEL, " &
                  "X_EXPORTAR_OBS_ITEM, " &
                  "NR_REGISTROS_HISTORICO_ULTIMAS_VENDAS_ORCAMENTOS, " &
                  "X_GERAR_CODIGO_NOME_CLIENTE_OBS_NF, " &
                  "X_HABILITAR_DESCONTO_JANELA_GRAVAR_ITENS, " &
                  "X_VALIDAR_DESCONTO_VL_MINIMO_VENDA, " &
                  "X_VALIDAR_COMISSAO_TABELA_PRECO, " &
                  "X_VALIDAR_VENDAS_APRAZO, " &
                  "X_ATUALIZAR_VALORES_FATURAR_ORCAMENTO_VENCIDO, " &
                  "NR_DIAS_PADRAO_VENCIMENTO, " &
                  "X_VALIDAR_VENCIMENTO, " &
                  "CD_STATUS_SITUACAO, " &
                  "DS_STATUS_SITUACAO, " &
                  "CD_STATUS_PADRAO, " &
                  "DS_STATUS_PADRAO, " &
                  "DS_VALIDADE_PADRAO, " &
                  "VL_SERVICOS_AVISTA, " &
                  "X_FINALIZAR_ORCAMENTO_GERAR_PEDIDO, " &
                  "X_ATUALIZAR_VALORES_TABELA_PRECO_ALTERAR_FR_PAGTO, " &
                  "X_VALIDAR_CARTEIRA_FORMA_PAGAMENTO, " &
                  "NR_RELATORIO_PADRAO, " &
                  "X_EMITIR_SOM_ALERTA_ORCAMENTO_PENDENTE, " &
                  "X_VALIDA_ESTOQUE, " &
                  "X_GRAVAR_ITENS_PESQUISA, " &
                  "X_OBS_CARTEIRA_NF, " &
                  "X_OBS_FORMA_PAGAMENTO_NF, " &
                  "X_OBS_VENDEDOR_NF, " &
                  "X_OBRIGAR_INFORMAR_SITUACAO, " &
                  "X_EXIBIR_ITENS_PESQUISA, " &
                  "X_SUGERIR_OBS_NF_PRODUTO, " &
                  "X_FINALIZAR_AUTORIZAR, " &
                  "VL_FRETE, " &
                  "X_OBRIGATORIO_INFORMAR_TIPO_ORCAMENTO, " &
                  "CD_TIPO_ORCAMENTO_PADRAO, " &
                  "DS_TIPO_ORCAMENTO_PADRAO, " &
                  "X_VALIDAR_MELHOR_DIA_FORMA_PAGAMENTO, " &
                  "Vl_FRETE_TIPO_ORCAMENTO, " &
                  "X_GERAR_NF_TRANSFERENCIA_AUTOMATICA, " &
                  "X_METODO_CALCULO_MARGEM, " &
                  "CD_FRETE, " &
                  "X_CANCELAR_NOTA_FISCAL_VINCULADA, " &
                  "X_OBRIGAR_INDICADOR_VENDA, " &
                  "X_EXIBIR_ADIANTAMENTO_CLIENTE, " &
                  "X_METODO_GLOBAL_CALCULO_MARGEM " &
                  "FROM DBO.SEL_CONFIGURACOES_ORCAMENTOS WHERE CD_FILIAL = " & Variaveis.Codigo_Filial & "" &
                  " And CD_EMPRESA = " & Variaveis.Codigo_Empresa & ""

            Set_Data_Pesquisa(SQL, dataSet, "SEL_CONFIGURACOES_ORCAMENTOS")
            SQL = String.Empty

            Return dataSet

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Get_Configuracoes_Orcamentos: " & ex.Message)
            Return dataSet
        End Try

    End Function

    ''' <summary>
    ''' Read for the Variaveis company and branch. A result of 0 is what lets
    ''' Verifica_Estoque_Material run its lot check without atualizarLotes.
    ''' </summary>
    Public Function BuscarConfiguracaoFaturamentoBuscaLotesAutomaticamente() As Integer
        Return Global.Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia.
                BuscarPorQuery(Of Integer)(
                    $"SELECT NR_BUSCAR_LOTE_AUTOMATICAMENTE FROM TBL_NOTAS_FATURAMENTO_CONFIGURACOES WHERE CD_EMPRESA = {Variaveis.Codigo_Empresa} AND CD_FILIAL = {Variaveis.Codigo_Filial}")
    End Function

    ''' <summary>
    ''' Returns SUM(Campo) over Tabela filtered by Filtro, as text. An empty table name, no row, a
    ''' NULL sum or any error all give "0", so callers can do arithmetic on the result.
    ''' </summary>
    Public Function Sum_Campo_Tabela(ByVal Campo As String,
                                    ByVal Tabela As String,
                                    ByVal Filtro As String) As String

        Try
            Dim Set_Resultado As String
            Dim TbFuncao As ADODB.Recordset
            Dim Sql As String

            If Len(Tabela) = 0 Then Return 0

            TbFuncao = New ADODB.Recordset

            Set_Resultado = 0

            With TbFuncao

                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = CursorLocationEnum.adUseClient

                Sql = "SELECT SUM(" & Campo & ") AS SOMA" &
                                                        " FROM " & Tabela &
                                                        " WHERE " & Filtro

                Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, "", 0, TbFuncao, Sql)

                Sql = String.Empty

                If .State = ObjectStateEnum.adStateOpen Then

                    If .RecordCount > 0 Then
                        If Not IsDBNull(.Fields("SOMA").Value) Then
                            Set_Resultado = .Fields("SOMA").Value
                        Else
                            Set_Resultado = 0
                        End If
                    Else
                        Set_Resultado = 0
                    End If

                End If

            End With

            If TbFuncao.State = ObjectStateEnum.adStateOpen Then TbFuncao.Close()
            TbFuncao = Nothing

            Return Set_Resultado

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Sum_Campo_Tabela: " & ex.Message)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Builds SELECT Chave FROM Tabela [WHERE Filtro] [Ordem], or SELECT Ds_Calculo AS Chave when
    ''' an expression is given, and returns the first row's value as text. No row, a NULL value, an
    ''' empty table name or an error all return "".
    ''' </summary>
    Public Function Busca_Campo_Tabela(ByVal Ds_Funcao_Chamou As String,
                                       ByVal Formulario As String,
                                       ByVal Chave As String,
                                       ByVal Tabela As String,
                                       ByVal Filtro As String,
                                       Optional ByVal Ds_Calculo As String = "",
                                       Optional ByVal Ordem As String = "") As String

        Dim TbFuncao As ADODB.Recordset
        Dim Sql As String
        Dim Set_Resultado As String = ""

        Try

            If Len(Tabela) = 0 Then Return ""

            TbFuncao = New ADODB.Recordset
            Sql = ""
            With TbFuncao
                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = CursorLocationEnum.adUseClient

                If .State = ObjectStateEnum.adStateOpen Then .Close()

                If Trim(Ds_Calculo) = "" Then
                    If Filtro <> "" Then
                        ' With Chave CD_GNRE, Tabela TBL_NOTAS_FATURAMENTO_GNRE and Filtro
                        ' CD_LANCAMENTO = 10, this gives SELECT CD_GNRE FROM
                        ' TBL_NOTAS_FATURAMENTO_GNRE WHERE CD_LANCAMENTO = 10.
                        Sql = "SELECT " & Chave & " FROM " & Tabela & " WHERE " & Filtro & IIf(Trim(Ordem) <> "", " " & Ordem, "")
                    Else
                        Sql = "SELECT " & Chave & " FROM " & Tabela & IIf(Trim(Ordem) <> "", " " & Ordem, "")
                    End If
                Else
                    If Filtro <> "" Then
                        Sql = "SELECT " & Ds_Calculo & " AS " & Chave & " FROM " & Tabela & " WHERE " & Filtro & IIf(Trim(Ordem) <> "", " " & Ordem, "")
                    Else
                        Sql = "SELECT " & Ds_Calculo & " AS " & Chave & " FROM " & Tabela & IIf(Trim(Ordem) <> "", " " & Ordem, "")
                    End If
                End If

                'Selecionar somente campos da view SEL_CLIENTES, quando
                'exitir somente esta string, deve-se chamar a funcao Busca_Campo_Tabela
                'informando o codigo correto da entidade.
                If Sql.Contains("SELECT DS_FANTASIA FROM DBO.SEL_CLIENTES WHERE CD_ENTIDADE = 0,00") = False Then
                    Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, "", 0, TbFuncao, Sql)
                    Sql = String.Empty

                    If .State = ObjectStateEnum.adStateOpen Then
                        If .RecordCount > 0 Then
                            If Not IsDBNull(.Fields(Chave).Value) Then
                                Set_Resultado = .Fields(Chave).Value
                            Else
                                Set_Resultado = ""
                            End If
                        Else
                            Set_Resultado = ""
                        End If
                    End If

                    If .State = ObjectStateEnum.adStateOpen Then .Close()
                    TbFuncao = Nothing
                Else
                    Set_Resultado = ""
                End If
            End With

            Return Set_Resultado
        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Busca_Campo_Tabela: " & ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Opens sql into a read-only recordset and copies it into dataSet under tableName.
    ''' codigoOrigem 1 returns at once and leaves dataSet as given; 0 binds ConexaoBd.CnBanco; 2
    ''' opens with no connection set on the recordset.
    ''' </summary>
    Public Sub Set_Data_Pesquisa(ByVal sql As String, ByRef dataSet As Data.DataSet, ByVal tableName As String, Optional ByVal codigoOrigem As Long = 0)

        If codigoOrigem = 1 Then Exit Sub

        ' CONEXAO COM O BANCO
        Dim recordSet As New ADODB.Recordset

        Select Case codigoOrigem
            Case 0

                recordSet.ActiveConnection = ConexaoBd.CnBanco

            Case 1

            Case 2

        End Select

        recordSet.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        ' ABERTURA DO RECORDSET...
        Dim reabrirComandoSql As Boolean

        ' Retries the open for as long as Procedures.Get_DeadLock answers True for the error. A
        ' False answer leaves the loop with the recordset unopened before Preencher_DataSet runs.
        Do
            Try
                recordSet.Open(sql, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                reabrirComandoSql = False
            Catch ex As Exception
                reabrirComandoSql = Procedures.Get_DeadLock(System.Reflection.MethodBase.GetCurrentMethod().Name, "", ex.Message & vbNewLine & "Comando: " & sql)
            End Try
        Loop While reabrirComandoSql = True

        ' PREENCHENDO O DATA SET A PARTIR DO RECORDSET
        Procedures.Preencher_DataSet(dataSet, recordSet, tableName)

        ' LIBERANDO O RECORDSET
        If recordSet.State = ObjectStateEnum.adStateOpen Then recordSet.Close()
        recordSet = Nothing

    End Sub

    ''' <summary>
    ''' Assigns the next series number and NSU to the note, returning 1 on success and 0 on failure.
    ''' When Nr_Documento is not numeric, it reads NR_ULTIMA_NOTA, adds 1, checks
    ''' Busca_Duplicidade_Lancamento_Serie, writes the number to the note and the series, records it
    ''' in TBL_LANCAMENTOS_SERIE and hands it back through ByRef; for example, last note 4520 gives
    ''' "4521". A numeric Nr_Documento skips numbering. The NSU step then writes the last NSU plus
    ''' one to both tables, so 87 becomes 88.
    ''' </summary>
    Private Function Documento_NotaFiscal_Numero(ByVal X_NFe As Boolean, ByRef Nr_Documento As String, ByVal Cod_Filial As String, ByVal Cod_Serie_NF As String, ByVal Cod_Lancamento_NF As String, ByVal codigoEmpresa As Integer) As Byte

        Dim TbDocumento As ADODB.Recordset
        Dim Sql As String
        Dim Nr_Sucesso As Long = 1

        Try

            TbDocumento = New ADODB.Recordset
            Sql = ""

            With TbDocumento
                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = CursorLocationEnum.adUseClient

                Sql = "SELECT ISNULL(NR_ULTIMA_NOTA,0) AS NR_DOCUMENTO " &
                      "FROM DBO.TBL_EMPRESAS_FILIAIS_SERIE_NOTAS" &
                      " WHERE (CD_SERIE = " & Cod_Serie_NF & ")" &
                      " AND (CD_EMPRESA = " & codigoEmpresa & ")" &
                      " AND (CD_FILIAL = " & Cod_Filial & ")"

                Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, "", 0, TbDocumento, Sql)

                Sql = String.Empty

                If .RecordCount > 0 Then

                    ' A caller-supplied number is kept; only a blank or non-numeric one triggers
                    ' allocation, which is why Faturar blanks zero and negative numbers.
                    If Not IsNumeric(Nr_Documento) Then

                        ' ISNULL in the query turns a missing last number into 0, so a fresh
                        ' series starts at 1.
                        Nr_Documento = .Fields("NR_DOCUMENTO").Value + 1

                        ' Both updates and the series record are written only when the duplicity
                        ' check finds no clash. A clash logs the existing record and sets failure,
                        ' and then no NSU is issued.
                        If Not Busca_Duplicidade_Lancamento_Serie(Cod_Serie_NF, Nr_Documento, "NFV", Cod_Lancamento_NF, codigoEmpresa, Cod_Filial) Then

                            'GRAVA O NUMERO GERADO
                            ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO" &
                                                      " SET NR_DOCUMENTO = " & Nr_Documento &
                                                      " WHERE (CD_LANCAMENTO = " & Cod_Lancamento_NF & ")")

                            'GRAVA O NUMERO GERADO
                            ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_EMPRESAS_FILIAIS_SERIE_NOTAS" &
                                                      " SET NR_ULTIMA_NOTA = " & Nr_Documento &
                                                      " WHERE (CD_SERIE = " & Cod_Serie_NF & ")" &
                                                      " AND (CD_EMPRESA = " & codigoEmpresa & ")" &
                                                      " AND (CD_FILIAL = " & Cod_Filial & ")")

                            Gravar_Lancamento_Serie(Cod_Serie_NF, Nr_Documento, "NFV", Cod_Lancamento_NF, codigoEmpresa, Cod_Filial)
                            System.Threading.Thread.Sleep(1000)
                        Else

                            Exibe_Duplicidade_Lancamento_Serie(Cod_Serie_NF, Nr_Documento, "NFV", Cod_Lancamento_NF, codigoEmpresa, Cod_Filial)

                            Nr_Sucesso = 0
                        End If
                    End If

                Else
                    _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Documento_NotaFiscal_Numero: " & "Série da Nota Fiscal Informada no Lançamento " & Cod_Lancamento_NF & " não está Vinculada a Filial Atual")
                    Nr_Sucesso = 0
                End If

                .Close()

            End With

            ' The closed recordset is reused for the NSU read. This step runs for both allocated
            ' and caller-supplied numbers.
            If Nr_Sucesso = 1 Then

                With TbDocumento
                    .ActiveConnection = ConexaoBd.CnBanco
                    .CursorLocation = CursorLocationEnum.adUseClient

                    Sql = "SELECT ISNULL(NR_ULTIMA_NSU,0) AS NR_NSU " &
                          "FROM DBO.TBL_EMPRESAS_FILIAIS_SERIE_NOTAS" &
                          " WHERE (CD_SERIE = " & Cod_Serie_NF & ")" &
                          " AND (CD_EMPRESA = " & codigoEmpresa & ")" &
                          " AND (CD_FILIAL = " & Cod_Filial & ")"

                    Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, "", 0, TbDocumento, Sql)

                    Sql = String.Empty

                    If .RecordCount > 0 Then

                        ' The +1 is computed separately in both updates from the same value read,
                        ' so the note and the series receive the same NSU.
                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO" &
                                                  " SET NR_NSU = " & .Fields("NR_NSU").Value + 1 & ", DT_GERACAO_NSU = GETDATE()" &
                                                  " WHERE (CD_LANCAMENTO = " & Cod_Lancamento_NF & ")")


                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_EMPRESAS_FILIAIS_SERIE_NOTAS" &
                                                  " SET NR_ULTIMA_NSU = " & .Fields("NR_NSU").Value + 1 &
                                                  " WHERE (CD_SERIE = " & Cod_Serie_NF & ")" &
                                                  " AND (CD_EMPRESA = " & codigoEmpresa & ")" &
                                                  " AND (CD_FILIAL = " & Cod_Filial & ")")

                    Else
                        _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, "Documento_NotaFiscal_Numero: " & "Série da Nota Fiscal Informada no Lançamento " & Cod_Lancamento_NF & " não está Vinculada a Filial Atual")
                        Nr_Sucesso = 0
                    End If

                    .Close()

                End With

            End If

            TbDocumento = Nothing
            Documento_NotaFiscal_Numero = CByte(Nr_Sucesso)

        Catch ex As Exception
            ' Any error returns 0, which makes Faturar return False for the note.
            Nr_Sucesso = 0
            Documento_NotaFiscal_Numero = CByte(Nr_Sucesso)
        End Try

    End Function

    ''' <summary>
    ''' Returns True when numbering would clash. It first looks for a TBL_LANCAMENTOS_SERIE row of
    ''' this lancamento with a different document number. If none exists, it looks for a row with
    ''' the same series and number whose CD_LANCAMENTO or CD_NOTA differs from this lancamento. Only
    ''' origin "NFV" builds the first query. An error is logged and the function returns its default
    ''' False, which Documento_NotaFiscal_Numero reads as no clash.
    ''' </summary>
    Public Function Busca_Duplicidade_Lancamento_Serie(ByVal Serie As String,
                                                       ByVal Documento As String,
                                                       ByVal Origem As String,
                                                       ByVal Lancamento As String,
                                                       ByVal CodEmpresa As String,
                                                       ByVal CodFilial As String) As Boolean


        Dim sql As String
        Dim Tb_Duplicados As ADODB.Recordset

        Try

            sql = ""

            Tb_Duplicados = New ADODB.Recordset
            Dim Duplicado As Boolean = True

            With Tb_Duplicados

                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = CursorLocationEnum.adUseClient

                If .State = ObjectStateEnum.adStateOpen Then .Close()

                Select Case Origem

                    Case "NFV"
                        sql = " SELECT COUNT(*) AS QTD FROM DBO.TBL_LANCAMENTOS_SERIE " &
                              " WHERE CD_EMPRESA = " & CodEmpresa &
                              " AND CD_FILIAL = " & CodFilial &
                              " AND CD_LANCAMENTO = " & Lancamento &
                              " AND NR_DOCUMENTO <> " & Documento
                End Select

                ' Both counts use Abrir_RecordSet_SemNoLOCK, which retries on deadlock.
                Abrir_RecordSet_SemNoLOCK(System.Reflection.MethodBase.GetCurrentMethod().Name, "", 0, Tb_Duplicados, sql)

                sql = String.Empty

                If .RecordCount > 0 Then

                    If (CDbl(.Fields("QTD").Value) > 0) Then
                        Duplicado = True
                    Else
                        Duplicado = False
                    End If
                Else
                    Duplicado = False
                End If

                .Close()
            End With

            If Not Duplicado Then

                With Tb_Duplicados

                    .ActiveConnection = ConexaoBd.CnBanco
                    .CursorLocation = CursorLocationEnum.adUseClient
                    If .State = ObjectStateEnum.adStateOpen Then .Close()

                    sql = " SELECT COUNT(*) AS QTD" &
                          " FROM  DBO.TBL_LANCAMENTOS_SERIE" &
                          " WHERE CD_EMPRESA = " & CodEmpresa &
                          "  AND CD_FILIAL = " & CodFilial &
                          " AND CD_SERIE =  " & Serie &
                          " AND NR_DOCUMENTO = " & Documento &
                          " AND (CD_LANCAMENTO <>  " & Lancamento &
                          " OR CD_NOTA <> " & Lancamento & " )"

                    Abrir_RecordSet_SemNoLOCK(System.Reflection.MethodBase.GetCurrentMethod().Name, "", 0, Tb_Duplicados, sql)
                    sql = String.Empty

                    If .RecordCount > 0 Then

                        If (CDbl(.Fields("QTD").Value) > 0) Then
                            Duplicado = True
                        Else
                            Duplicado = False
                        End If

                    Else
                        Duplicado = False
                    End If

                    .Close()

                End With

            End If

            Tb_Duplicados = Nothing

            Return Duplicado

        Catch ex As Exception

            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, CType(Lancamento, Integer), String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))

        End Try

    End Function

    ''' <summary>
    ''' Inserts the series record on its own connection, opened from the CnBanco connection string,
    ''' and commits it in its own transaction, so the row is written apart from the main connection.
    ''' Origin "NFV" stores the code in CD_LANCAMENTO and any other origin in CD_NOTA; both record
    ''' the Variaveis user and the machine name. On error the connection is closed and the error
    ''' logged.
    ''' </summary>
    Public Sub Gravar_Lancamento_Serie(ByVal Serie As String, ByVal Documento As String, ByVal Origem As String, ByVal Lancamento As String, ByVal CodEmpresa As String, ByVal CodFilial As String)

        Dim ConSerie As New ADODB.Connection

        Try

            ConSerie.ConnectionString = ConexaoBd.CnBanco.ConnectionString
            ConSerie.Open()
            ConSerie.BeginTrans()

            If Origem = "NFV" Then
                ConSerie.Execute(" INSERT INTO dbo.TBL_LANCAMENTOS_SERIE " &
                                 "(   CD_EMPRESA," &
                                 "          CD_FILIAL," &
                                 "         CD_SERIE, " &
                                 "    NR_DOCUMENTO," &
                                 "     CD_LANCAMENTO, " &
                                 "      CD_USUARIO , " &
                                 "          DS_TERMINAL)  VALUES " &
                                 "                       (        " &
                                 CodEmpresa & ", " &
                                CodFilial & " , " &
                                Serie & "," &
                                Documento & ", " &
                                 Lancamento & ", " &
                                 Variaveis.Codigo_Usuario & ", " &
                                 "'" & My.Computer.Name & "' )")
            Else

                ConSerie.Execute(" INSERT INTO dbo.TBL_LANCAMENTOS_SERIE " &
                                 "(   CD_EMPRESA," &
                                 "          CD_FILIAL," &
                                 "          CD_SERIE, " &
                                 "    NR_DOCUMENTO," &
                                 "     CD_NOTA, " &
                                 "      CD_USUARIO , " &
                                 "          DS_TERMINAL)  VALUES " &
                                 "                             (  " &
                                 CodEmpresa & ", " &
                                 CodFilial & " , " &
                                 Serie & "," &
                                 Documento & ", " &
                                 Lancamento & ", " &
                                 Variaveis.Codigo_Usuario & ", " &
                                 "'" & My.Computer.Name & "' )")

            End If
            ConSerie.CommitTrans()

            ConSerie.Close()
            ConSerie = Nothing

        Catch ex As Exception

            Try

                ConSerie.Close()
                ConSerie = Nothing

            Catch exFechar As Exception

            End Try

            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, CType(Lancamento, Integer), String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Opens Tabela read-only for Cod_Tipo 0 or with pessimistic locking for 1; any other value
    ''' leaves it unopened. After a failure it retries while Procedures.Get_DeadLock returns True,
    ''' and otherwise gives up with the recordset closed.
    ''' </summary>
    Public Sub Abrir_RecordSet_SemNoLOCK(ByVal Ds_Natureza_Evento As String, ByVal Ds_Formulario As String,
                               ByVal Cod_Tipo As Long, ByRef Tabela As ADODB.Recordset,
                               ByVal SqlPesq As String)

        Try

            With Tabela
                Do
                    Try
                        Select Case Cod_Tipo
                            Case 0
                                .Open(SqlPesq, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
                            Case 1
                                .Open(SqlPesq, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)
                        End Select
                        Exit Do
                    Catch ex As Exception
                        If Procedures.Get_DeadLock(Ds_Natureza_Evento, Ds_Formulario, ex.Message & vbNewLine & "Comando: " & SqlPesq) Then
                        Else
                            Exit Do
                        End If
                    End Try
                Loop
            End With

            SqlPesq = String.Empty

        Catch ex As Exception

            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Logs the first TBL_LANCAMENTOS_SERIE row that already holds the same series and number,
    ''' reporting its CD_LANCAMENTO or, when that is NULL, its CD_NOTA. It changes no data.
    ''' </summary>
    Public Sub Exibe_Duplicidade_Lancamento_Serie(ByVal Serie As String, ByVal Documento As String, ByVal Origem As String, ByVal Lancamento As String, ByVal CodEmpresa As String, ByVal CodFilial As String)

        Try
            Dim TbBuscaLancamento As ADODB.Recordset
            Dim Sql As String

            TbBuscaLancamento = New ADODB.Recordset

            Sql = ""

            With TbBuscaLancamento

                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = CursorLocationEnum.adUseClient

                If .State = ObjectStateEnum.adStateOpen Then .Close()
                Sql = " SELECT *" &
                      "  FROM  DBO.TBL_LANCAMENTOS_SERIE" &
                      " WHERE CD_EMPRESA = " & CodEmpresa &
                      "  AND CD_FILIAL = " & CodFilial &
                      " AND CD_SERIE =  " & Serie &
                      " AND NR_DOCUMENTO = " & Documento

                Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, "", 0, TbBuscaLancamento, Sql)

                Sql = String.Empty

                If .RecordCount > 0 Then

                    _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, String.Format("{0}: " & vbCrLf & "A T E N Ç Ã O !{1}" & vbCrLf & "Existe um documento com número IGUAL ao que esta sendo faturado:{2}" & vbCrLf & "Número do Documento: {3}{4}" & vbCrLf & "Numero do Lançamento: {5}{6}" & vbCrLf & "INFORME O ADMINISTRADOR O SISTEMA!", System.Reflection.MethodBase.GetCurrentMethod().Name, vbCrLf, vbCrLf, .Fields("NR_DOCUMENTO").Value, vbCrLf, IIf(Not IsDBNull(.Fields("CD_LANCAMENTO").Value), .Fields("CD_LANCAMENTO").Value, .Fields("CD_NOTA").Value), vbCrLf))
                End If
                .Close()
            End With
            TbBuscaLancamento = Nothing

        Catch ex As Exception

            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, CType(Lancamento, Integer), String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try

    End Sub

#Region "Impostos"
    ''' <summary>
    ''' Calcula os impostos cumulativos para serviços(ISS, PIS, COFINS, CSLL, INSS e IRRF).
    ''' </summary>
    ''' <remarks>
    ''' Calcula somente para empresas de SERVIÇOS e CARTEIRAS DE SERVIÇOS.
    ''' </remarks>
    Private Sub CalcularImpostosCumulativos(ByVal codigoLancamento As Integer)

        ' No Try here, so a failing company lookup propagates to Faturar's Catch and cancels the
        ' note. Retention always runs, but the observation text is written only when the company's
        ' MetodoGerarObservacaoLeiTransparencia is 1, the same setting
        ' AtualizarObservacaoLeiTransparenciaTotalizada requires.
        Dim empresa As Empresa = _empresaRepositorio.BuscarEmpresa(_codigoEmpresa)

        ReterImpostosCumulativosSobreServicos(codigoLancamento)

        If empresa.MetodoGerarObservacaoLeiTransparencia = 1 Then
            GerarObservacaoImpostosCumulativos(codigoLancamento)
        End If

    End Sub
    ''' <summary>
    ''' Calcula os impostos cumulativos para serviços(ISS, PIS, COFINS, CSLL, INSS e IRRF).
    ''' </summary>
    ''' <remarks>
    ''' Calcula somente para empresas de SERVIÇOS e CARTEIRAS DE SERVIÇOS.
    ''' </remarks>
    Private Sub ReterImpostosCumulativosSobreServicos(ByVal codigoLancamento As Integer)

        Try

            ' Built with Variaveis.Codigo_Empresa, which Faturar set from the note. Errors are
            ' logged and invoicing continues.
            Dim retencaoImpostosAcumulativosServico As New Negocios.Contabilidade.RetencaoImpostosAcumulativosServico(Global.Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia, Variaveis.Codigo_Empresa)

            retencaoImpostosAcumulativosServico.ReterImpostosCumulativosSobreServicos(codigoLancamento)

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, codigoLancamento, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try

    End Sub
    ''' <summary>
    ''' Observação contendo valores de impostos cumulativos para serviço(ISS, PIS, COFINS, CSLL, INSS e IRRF).
    ''' Regra válida para CARTEIRAS DE SERVIÇOS.
    ''' </summary>
    Private Sub GerarObservacaoImpostosCumulativos(ByVal codigoLancamento As Integer)

        ' Rewrites DS_OBS with the note's retained service taxes. The aggregate query has no GROUP
        ' BY, so it returns one row even for a note without services, with every sum 0 through
        ' COALESCE.
        Dim sql As New Text.StringBuilder
        Dim observacaoImpostosRetidos As String = If(RetornarObservacaoExistente(codigoLancamento), "")
        Dim tb As New ADODB.Recordset

        tb.ActiveConnection = ConexaoBd.CnBanco
        tb.CursorLocation = CursorLocationEnum.adUseClient

        sql.AppendLine("SELECT COALESCE(Sum(VL_PIS_RETIDO),0) AS valorPisRetido,")
        sql.AppendLine("       COALESCE(Sum(VL_COFINS_RETIDO),0) AS valorCofinsRetido,")
        sql.AppendLine("       COALESCE(Sum(VL_CSLL_RETIDO),0) AS valorCsllRetido, ")
        sql.AppendLine("       COALESCE(Sum(VL_INSS_RETIDO),0) As valorInssRetido,")
        sql.AppendLine("       COALESCE(Sum(VL_IRRF_RETIDO),0) AS valorIrrfRetido,")
        sql.AppendLine("       COALESCE(Sum(VL_ISS_RETIDO),0) AS valorIssRetido, ")
        sql.AppendLine("       COALESCE(Sum((VL_PIS_RETIDO + VL_COFINS_RETIDO + VL_CSLL_RETIDO + VL_INSS_RETIDO + VL_IRRF_RETIDO + VL_ISS_RETIDO)),0) AS valorTotalRetencao  ")
        sql.AppendLine($"FROM TBL_NOTAS_FATURAMENTO_SERVICOS WHERE CD_LANCAMENTO = {codigoLancamento}")
        Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, "", 0, tb, sql.ToString())
        If tb.RecordCount > 0 Then

            Dim indexRetencoes As Integer = observacaoImpostosRetidos.IndexOf("Retenções")
            Dim indexImpostos As Integer = observacaoImpostosRetidos.IndexOf("Impostos:")

            ' A header line is added only when neither "Retenções" nor "Impostos:" already appears
            ' in the text.
            If indexRetencoes < 0 AndAlso indexImpostos < 0 Then
                observacaoImpostosRetidos += System.Environment.NewLine
                observacaoImpostosRetidos += "Retenções de Impostos:"
            End If

            observacaoImpostosRetidos = Mivorio.Empresarial.Utilitarios.UtilitarioTexto.AtualizarValorEmTextoDeCampoEspecifico(CDbl(tb.Fields("valorIssRetido").Value), observacaoImpostosRetidos, " ISS: R$ ")
            observacaoImpostosRetidos = Mivorio.Empresarial.Utilitarios.UtilitarioTexto.AtualizarValorEmTextoDeCampoEspecifico(CDbl(tb.Fields("valorPisRetido").Value), observacaoImpostosRetidos, " PIS: R$ ")
            observacaoImpostosRetidos = Mivorio.Empresarial.Utilitarios.UtilitarioTexto.AtualizarValorEmTextoDeCampoEspecifico(CDbl(tb.Fields("valorCofinsRetido").Value), observacaoImpostosRetidos, " COFINS: R$ ")
            observacaoImpostosRetidos = Mivorio.Empresarial.Utilitarios.UtilitarioTexto.AtualizarValorEmTextoDeCampoEspecifico(CDbl(tb.Fields("valorCsllRetido").Value), observacaoImpostosRetidos, " CSLL: R$ ")
            observacaoImpostosRetidos = Mivorio.Empresarial.Utilitarios.UtilitarioTexto.AtualizarValorEmTextoDeCampoEspecifico(CDbl(tb.Fields("valorIrrfRetido").Value), observacaoImpostosRetidos, " IRRF: R$ ")
            observacaoImpostosRetidos = Mivorio.Empresarial.Utilitarios.UtilitarioTexto.AtualizarValorEmTextoDeCampoEspecifico(CDbl(tb.Fields("valorInssRetido").Value), observacaoImpostosRetidos, " INSS: R$ ")
            ' Format "Standard" gives two decimals with group separators in the current culture,
            ' so 1234.5 becomes 1.234,50 under pt-BR. Trim and quote doubling prepare the text for
            ' the SQL literal.
            observacaoImpostosRetidos += String.Format(" Valor Total Retenção do Serviço: {0}", Format(CDbl(tb.Fields("valorTotalRetencao").Value), "Standard"))
            ConexaoBd.CnBanco.Execute(String.Format("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DS_OBS = '{0}' WHERE CD_LANCAMENTO = {1} ", observacaoImpostosRetidos.Trim().Replace("'", "''"), codigoLancamento))

        End If
        tb.Close()

    End Sub
    ''' <summary>
    ''' Retonar observação existente
    ''' </summary>
    Private Function RetornarObservacaoExistente(ByVal codigoLancamento As Integer) As String

        ' Callers wrap the result in If(..., "") so a missing observation is handled as an empty
        ' string.
        Return Global.Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia.
                BuscarPorQuery(Of String)(String.Format("SELECT DS_OBS FROM TBL_NOTAS_FATURAMENTO WHERE CD_LANCAMENTO = {0}", codigoLancamento))

    End Function
    ''' <summary>
    ''' Atualiza a observação com os dados totalizados do IBPT(ValorAproximadoTributos) ou da propria(LeiTransparencia12741)
    ''' </summary>
    ''' <param name="observacao">Observação atual da nota fiscal</param>
    ''' <param name="CodigoCliente">Código do Cliente</param>
    ''' <param name="CodigoLancamento">Código do Lançamento</param>
    ''' <returns>Retorna a nova observação. Caso não atende as condições para adicionar a observação é retornada a observação passada via param</returns>    
    Public Function AtualizarObservacaoLeiTransparenciaTotalizada(ByVal CodigoLancamento As Long,
                                                                  ByVal CodigoCliente As Long,
                                                                  ByVal Observacao As String) As String

        ' Appends the approximate tax text to DS_OBS and returns the new text; otherwise it
        ' returns Observacao unchanged. Faturar passes the observation as the cumulative tax step
        ' left it, and ignores the result.
        Dim observacaoImposto As New Text.StringBuilder
        Dim sqlTransparencia As New Text.StringBuilder
        Dim tb As New ADODB.Recordset

        Try

            ' Three guards return the text unchanged. The first applies when the text already
            ' holds one of the two approximate-tax phrases, so reruns do not append twice. The
            ' second applies when the company's MetodoGerarObservacaoLeiTransparencia is not 1,
            ' and the third when the customer classification lookup does not yield True.
            Dim empresa As Empresa = _empresaRepositorio.BuscarEmpresa(_codigoEmpresa)

            If Observacao.IndexOf("Valor Aproximado dos Tributos R$") >= 0 _
               OrElse Observacao.IndexOf("Trib Aprox R$") >= 0 Then
                Return Observacao
            ElseIf Not empresa.MetodoGerarObservacaoLeiTransparencia = 1 Then
                Return Observacao
            ElseIf Not Funcoes.retornarValorConsulta(Of Boolean)($"SELECT NR_TIPO_CLASSFICACAO FROM TBL_ENTIDADES CLIENTES JOIN TBL_ENTIDADES_CLASSIFICACAO CLASSIFICACAO ON CLIENTES.CD_CLASSIFICACAO = CLASSIFICACAO.CD_CLASSIFICACAO WHERE CLIENTES.CD_ENTIDADE = {CodigoCliente}", True, False) Then
                Return Observacao
            End If

            sqlTransparencia.Append("SELECT VL_TRIBUTOS_NF, NR_ALIQUOTA_TRIBUTOS_NF, VL_TRIBUTOS_NF_FEDERAL, ")
            sqlTransparencia.Append("       VL_TRIBUTOS_NF_ESTADUAL, VL_TRIBUTOS_NF_MUNICIPAL ")
            sqlTransparencia.Append("  FROM dbo.TBL_NOTAS_FATURAMENTO ")
            sqlTransparencia.Append($"WHERE DBO.TBL_NOTAS_FATURAMENTO.CD_LANCAMENTO = {CodigoLancamento}")

            Try
                tb.ActiveConnection = ConexaoBd.CnBanco
                tb.CursorLocation = CursorLocationEnum.adUseClient
                tb.Open(sqlTransparencia.ToString, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

                ' PadraoLeiTransparencia 1 builds split federal, state and municipal amounts, and
                ' 2 builds a single total with its rate; any other value adds nothing. Format
                ' "0.00" plus the comma replacement forces a dot, so 12,3 becomes 12.30.
                If tb.RecordCount > 0 Then
                    Select Case empresa.PadraoLeiTransparencia
                        Case 1
                            ' Only positive parts are listed, joined by " e R$ ". Federal 12.30,
                            ' state 0 and municipal 4 give "Trib Aprox R$ 12.30 Federal e R$ 4.00
                            ' Municipal" before the source suffix. With all three at zero, nothing
                            ' is added.
                            If CDbl(tb.Fields("VL_TRIBUTOS_NF_FEDERAL").Value) > 0 _
                           OrElse CDbl(tb.Fields("VL_TRIBUTOS_NF_ESTADUAL").Value) > 0 _
                           OrElse CDbl(tb.Fields("VL_TRIBUTOS_NF_MUNICIPAL").Value) > 0 Then
                                observacaoImposto.Append("Trib Aprox R$ ")
                                If CDbl(tb.Fields("VL_TRIBUTOS_NF_FEDERAL").Value) > 0 Then
                                    observacaoImposto.Append($"{Format(CDbl(tb.Fields("VL_TRIBUTOS_NF_FEDERAL").Value), "0.00").Replace(",", ".")} Federal")
                                End If
                                If CDbl(tb.Fields("VL_TRIBUTOS_NF_ESTADUAL").Value) > 0 Then
                                    If observacaoImposto.ToString.IndexOf("Federal") >= 0 Then
                                        observacaoImposto.Append(" e R$ ")
                                    End If
                                    observacaoImposto.Append($"{Format(CDbl(tb.Fields("VL_TRIBUTOS_NF_ESTADUAL").Value), "0.00").Replace(",", ".")} Estadual")
                                End If
                                If CDbl(tb.Fields("VL_TRIBUTOS_NF_MUNICIPAL").Value) > 0 Then
                                    If observacaoImposto.ToString.IndexOf("Federal") >= 0 _
                                       OrElse observacaoImposto.ToString.IndexOf("Estadual") >= 0 Then
                                        observacaoImposto.Append(" e R$ ")
                                    End If
                                    observacaoImposto.Append($"{Format(CDbl(tb.Fields("VL_TRIBUTOS_NF_MUNICIPAL").Value), "0.00").Replace(",", ".")} Municipal")
                                End If
                                observacaoImposto.Append(" Fonte: IBPT")
                            End If
                        Case 2
                            observacaoImposto.Append($"Valor Aproximado dos Tributos R$ {Format(CDbl(tb.Fields("VL_TRIBUTOS_NF").Value), "0.00").Replace(",", ".")} ({Format(CDbl(tb.Fields("NR_ALIQUOTA_TRIBUTOS_NF").Value), "0.00").Replace(",", ".")}%) Fonte: Propria")
                    End Select
                End If

            Finally
                If tb.State = ObjectStateEnum.adStateOpen Then tb.Close()
                tb = Nothing
            End Try

            ' An existing observation is joined to the tax text with ". ". A blank one is
            ' replaced, so a blank DS_OBS becomes just the tax text.
            If Not String.IsNullOrEmpty(observacaoImposto.ToString()) Then
                Dim observacoes As String
                If String.IsNullOrEmpty(Observacao.Trim()) Then
                    observacoes = observacaoImposto.ToString()
                Else
                    observacoes = $"{Observacao}. {observacaoImposto.ToString()}"
                End If
                ConexaoBd.CnBanco.Execute($"UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DS_OBS = '{observacoes.Replace("'", "''")}' WHERE CD_LANCAMENTO = {CodigoLancamento}")
                Return observacoes
            End If

        Catch ex As Exception
            ' Errors are logged and the original text is returned below.
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, CType(CodigoLancamento, Integer), String.Format("{0}:{1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try

        Return Observacao 'Caso não entre na regra, retorna a observacao que já existe

    End Function

#End Region

#Region "Pagamento"

    ''' <summary>
    ''' Gera o Pagamento automatico para o lançamento
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GerarPagamentoAutomaticamente(ByVal codigoLancamento As Integer)

        ' GerarPagamento runs before GerarParcelasAutomaticamente. Errors are logged against
        ' _codigoLancamento and not rethrown, so Faturar goes on and its parcel check decides
        ' whether a missing payment matters.
        Try

            _lancamentoServico = New Negocios.Faturamento.PagamentoLancamentoServico(OrigemPagamento.NotaFiscal, TipoPagamento.Vista, codigoLancamento)

            _lancamentoServico.GerarPagamento()

            _lancamentoServico.GerarParcelasAutomaticamente()

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try

    End Sub

#End Region

#Region "DIFAL"
    ''' <summary>
    ''' Gerar observação detalhada do DIFAL
    ''' </summary>
    Private Sub gerarObservacaoDIFAL(ByVal codigoCliente As String, ByVal codigoLancamento As String)

        Try

            ' Get_Classificacao_Entidade sets _geraGrupoDifalNfe for this customer and note first.
            ' The repository rows are read by late binding for VL_ICMS_TOTAL_UF_DEST and
            ' VFCPUFDEST. A note without positive values appends an empty string.
            Dim strDifal As New Text.StringBuilder

            ' Busca a classificação da entidade
            Get_Classificacao_Entidade(codigoCliente, codigoLancamento)

            Dim repositorio = Global.Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia

            Dim totaisProdutos = repositorio.BuscarPorQuery(String.Format("SELECT * FROM SEL_NFE_FATURAMENTO_TOTAIS_PRODUTOS WHERE CD_LANCAMENTO = {0}", codigoLancamento))
            Dim notaFiscal = repositorio.BuscarPorQuery(String.Format("SELECT * FROM TBL_NOTAS_FATURAMENTO WHERE CD_LANCAMENTO = {0}", codigoLancamento))


            If _geraGrupoDifalNfe Then

                If notaFiscal IsNot Nothing AndAlso notaFiscal.VL_ICMS_TOTAL_UF_DEST > 0 Then
                    strDifal.AppendLine($"Valor total do ICMS Interestadual para a UF de destino: {Replace(Format(CDbl(notaFiscal.VL_ICMS_TOTAL_UF_DEST), "0.00"), ",", ".")} ")
                    strDifal.AppendLine($"Valor total do ICMS Interestadual para a UF do remetente: {Replace(Format(CDbl(notaFiscal.VL_ICMS_TOTAL_UF_REMET), "0.00"), ",", ".")}")
                End If

                If totaisProdutos IsNot Nothing AndAlso totaisProdutos.VFCPUFDEST > 0 Then
                    strDifal.AppendLine($"Valor do ICMS relativo Fundo Combate Pobreza (FCP) da UF destino: {Replace(Format(CDbl(totaisProdutos.VFCPUFDEST), "0.00"), ",", ".")}")
                End If

                ' ISNULL makes a NULL DS_OBS start from an empty string. The lines are appended
                ' after any text the earlier observation steps wrote.
                repositorio.ExecutarComando($"UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DS_OBS = ISNULL(DS_OBS, '') + '{strDifal.ToString()}' WHERE CD_LANCAMENTO = {codigoLancamento}")

            End If

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, CType(codigoLancamento, Integer), String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try

    End Sub
    ''' <summary>
    ''' Busca e Seta Informações da Classificação do Cliente
    ''' </summary>
    Public Sub Get_Classificacao_Entidade(ByVal Cod_Entidade As String, ByVal codigoLancamento As String)

        ' Sets _geraGrupoDifalNfe. It becomes True only when four conditions hold: the entity has
        ' a classification; its NR_INDICADOR_INSC_ESTADUAL is 3 or X_ENTIDADE_PUBLICA is set; its
        ' delivery UF or registered UF differs from _uf; and the classification has
        ' NR_TIPO_CLASSFICACAO 1 with X_GERAR_GRUPO_DIFAL_NFE on. For example, _uf "SP", entity UF
        ' "RJ", indicator 3 and a type-1 classification with the flag on give True. The same
        ' entity registered in "SP" with no other-state delivery address gives False.
        Try

            If Not IsNumeric(Cod_Entidade) Then
                'Faturamento já manda o código. Se não for um valor válido retorna
                _geraGrupoDifalNfe = False
                Exit Sub
            End If

            Dim Cd_Classificacao As String = ""
            Dim TbClassificacao As New ADODB.Recordset
            Dim Sql As String = ""
            _geraGrupoDifalNfe = False

            With TbClassificacao

                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = CursorLocationEnum.adUseClient
                If .State = ObjectStateEnum.adStateOpen Then .Close()

                Sql = "SELECT CD_CLASSIFICACAO, DS_UF, NR_INDICADOR_INSC_ESTADUAL, X_ENTIDADE_PUBLICA FROM DBO.SEL_ENTIDADES" &
                      " WHERE CD_ENTIDADE = " & Cod_Entidade

                Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, "", 0, TbClassificacao, Sql)

                Sql = String.Empty

                If .RecordCount > 0 Then

                    If Not IsDBNull(.Fields("CD_CLASSIFICACAO").Value) Then
                        If (If(IsDBNull(.Fields("NR_INDICADOR_INSC_ESTADUAL").Value), 0, .Fields("NR_INDICADOR_INSC_ESTADUAL").Value) = 3 OrElse .Fields("X_ENTIDADE_PUBLICA").Value = True) Then

                            ' ValidaUfEnderecoEntrega is queried first; the registered UF is
                            ' compared only when the delivery address does not already differ.
                            If ValidaUfEnderecoEntrega(Cod_Entidade, codigoLancamento) OrElse Me._uf <> .Fields("DS_UF").Value Then
                                _geraGrupoDifalNfe = True
                                Cd_Classificacao = .Fields("CD_CLASSIFICACAO").Value
                            Else
                                _geraGrupoDifalNfe = False
                            End If

                        Else
                            _geraGrupoDifalNfe = False
                        End If
                    Else
                        _geraGrupoDifalNfe = False
                    End If

                    If _geraGrupoDifalNfe Then

                        If .State = ObjectStateEnum.adStateOpen Then .Close()

                        Sql = "SELECT NR_TIPO_CLASSFICACAO, X_CONTRIBUINTE, X_GERAR_GRUPO_DIFAL_NFE" &
                              " FROM DBO.TBL_ENTIDADES_CLASSIFICACAO" &
                              " WHERE CD_CLASSIFICACAO = " & Cd_Classificacao

                        Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, "", 0, TbClassificacao, Sql)

                        Sql = String.Empty

                        If .RecordCount > 0 Then

                            ' A partir do dia 13.04.2016 esta regra sera validada somente InscricaoEstadual

                            If .Fields("NR_TIPO_CLASSFICACAO").Value = 1 Then

                                If .Fields("X_GERAR_GRUPO_DIFAL_NFE").Value = True Then
                                    _geraGrupoDifalNfe = True
                                Else
                                    _geraGrupoDifalNfe = False
                                End If

                            Else
                                _geraGrupoDifalNfe = False
                            End If

                        End If

                    End If

                End If

                .Close()

            End With

            TbClassificacao = Nothing

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, CType(codigoLancamento, Integer), String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' True only when the note has a delivery address of this entity whose UF differs from _uf. No
    ''' address or an empty UF gives False.
    ''' </summary>
    Private Function ValidaUfEnderecoEntrega(codigoEntidade As String, codigoLancamento As String) As Boolean
        Dim ufClienteEntrega =
             Global.Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia.
                 BuscarPorQuery(Of String)(GerarSqlPesquisaUfEnderecoEntrega(codigoEntidade, codigoLancamento))

        If String.IsNullOrEmpty(ufClienteEntrega) Then
            Return False
        End If

        Return ufClienteEntrega <> Me._uf
    End Function
    ''' <summary>
    ''' Retornar sql para pesquisa de UF do endereço de entrega
    ''' </summary>
    ''' <param name="codigoEntidade"></param>
    Private Function GerarSqlPesquisaUfEnderecoEntrega(codigoEntidade As String, codigoLancamento As String) As String
        ' The address is the entity's delivery item whose CD_ITEM equals the note's
        ' NR_ITEM_ENDERECO_ENTREGA_NF, restricted to this lancamento.
        Dim sql As New Text.StringBuilder
        sql.AppendLine("SELECT DS_UF")
        sql.AppendLine("FROM TBL_ENTIDADES_ENDERECO_ENTREGA")
        sql.AppendLine("INNER JOIN TBL_NOTAS_FATURAMENTO ON TBL_NOTAS_FATURAMENTO.NR_ITEM_ENDERECO_ENTREGA_NF = TBL_ENTIDADES_ENDERECO_ENTREGA.CD_ITEM")
        sql.AppendLine("INNER JOIN TBL_ENDERECO_CIDADES ON TBL_ENDERECO_CIDADES.CD_CIDADE = TBL_ENTIDADES_ENDERECO_ENTREGA.CD_CIDADE_ENTREGA")
        sql.AppendLine($"WHERE TBL_ENTIDADES_ENDERECO_ENTREGA.CD_ENTIDADE = {codigoEntidade}")
        sql.AppendLine($"  AND CD_LANCAMENTO = {codigoLancamento}")

        Return sql.ToString()
    End Function
    ''' <summary>
    ''' Deixa de apresentar o valor total do ICMS ST. Inclui o FCP
    ''' </summary>
    Private Sub gerarObservacaoFCPST(lancamento As String)
        ' Appends the FCP ST line whenever VL_FCP_ST is positive, with no classification check.
        ' The UPDATE runs even when the text is empty, which leaves DS_OBS unchanged except that a
        ' NULL becomes ''.
        Try

            Dim strFcpSt As New Text.StringBuilder

            Dim repositorio = Global.Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia

            Dim totaisProdutos = repositorio.BuscarPorQuery(String.Format("SELECT * FROM SEL_NFE_FATURAMENTO_TOTAIS_PRODUTOS WHERE CD_LANCAMENTO = {0}", lancamento))

            If totaisProdutos IsNot Nothing AndAlso totaisProdutos.VL_FCP_ST > 0 Then
                strFcpSt.AppendLine($"Valor do ICMS ST relativo Fundo Combate Pobreza (FCP): {Replace(Format(CDbl(totaisProdutos.VL_FCP_ST), "0.00"), ",", ".")}")
            End If

            repositorio.ExecutarComando($"UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DS_OBS = ISNULL(DS_OBS, '') + '{strFcpSt.ToString()}' WHERE CD_LANCAMENTO = {lancamento}")

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, CType(lancamento, Integer), String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try

    End Sub
#End Region

#Region "NFe"

    ''' <summary>
    ''' Assigned in Faturar before the DIFAL step and in Gera_NFe, from DS_UF of the note's
    ''' empresa and filial. Read by ValidaUfEnderecoEntrega and Get_Classificacao_Entidade.
    ''' </summary>
    Dim _uf As String = String.Empty

    ''' <summary>
    ''' Builds, signs, validates, submits and records the NF-e for notes whose series species is
    ''' "NFE" or "NF/NFE"; any other species returns True at once. It sets _uf from the branch row,
    ''' checks the certificate and schema, writes the key to the note, sends the note and queries
    ''' the return, and stores the signed XML. It then adds a history row and stamps the key and
    ''' status on the series record. It returns True only when the stored CD_STATUS_NFE_RETORNO is
    ''' "100", and Faturar ignores the result.
    ''' </summary>
    Private Function Gera_NFe(ByVal notaFiscal As NotaFiscal) As Boolean

        Try
            Dim registroNFe As NfeInvoiceProcessor
            Dim Atualiza_Historico_nfe As Boolean
            Dim Certificado As Security.Cryptography.X509Certificates.X509Certificate2

            ' When there is no configuration, ?. gives Nothing, which is taken as False.
            Atualiza_Historico_nfe = If(_buscarNfeConfiguracaoServico.BuscarConfiguracoesNfe(notaFiscal.CodigoFilial)?.RecepcaoNfeEventos, False)

            Dim empresa = Global.Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia.
               BuscarPorQuery(
                   $"SELECT CD_EMPRESA, CD_FILIAL, DS_FILIAL, DS_CIDADE, DS_UF, DS_TEXTO_PROMOCIONAL_PDV, DS_LOGOMARCA, CD_ALMOXARIFADO_PADRAO FROM DBO.SEL_EMPRESAS_FILIAIS WHERE CD_EMPRESA = {notaFiscal.CodigoEmpresa} AND CD_FILIAL = {notaFiscal.CodigoFilial}")

            Me._uf = empresa.DS_UF

            Dim sbNfe As New Text.StringBuilder


            ' Contains compares exact text, so a species stored in another letter case skips NF-e
            ' generation.
            Dim especiesNfe = {"NFE", "NF/NFE"}
            Dim serie = _filialRepositorio.ObterSerieNota(notaFiscal.CodigoSerieNotaFiscal)

            If especiesNfe.Contains(serie.Especie) Then

                registroNFe = New NfeInvoiceProcessor(empresa.DS_UF, "4.00", notaFiscal)
                Dim chave As String = String.Empty

                ' Carregar o certificado
                Certificado = Funcoes.ObterCertificado(_buscarIntegracaoWelvedexServico.ObterConfiguracaoServerApp().SerieCertificado)

                'Validação do certificado

                If Not registroNFe.ValidarCertificado(Certificado) Then Return False

                ' The certificate subject is stored in the shared Variaveis.Ds_Nome_Certificado,
                ' which the signing, sending and return-query calls all receive.
                Variaveis.Ds_Nome_Certificado = Certificado.SubjectName.Name

                If Trim(Variaveis.Ds_Nome_Certificado) = "" Then
                    _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, notaFiscal.Codigo, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, "Certificado não encotrado."))
                    Return False
                End If

                registroNFe.CriaXmlNfeFaturamento(chave, notaFiscal.Codigo)

                Dim resultado As String = registroNFe.Assinar(chave, "0", Variaveis.Ds_Nome_Certificado, "Assinadas")

                ' Only a non-empty Assinar result leads to validation and submission. With an
                ' empty result, the history row and status lookups below still run.
                If resultado <> "" Then

                    ' The path matches the "Assinadas" folder given to Assinar: the application
                    ' directory, then \NFe\Assinadas\, then the key followed by -nfe_sign.xml. A
                    ' schema failure logs the processor's errors and stops before the key is
                    ' written.
                    If Not registroNFe.ValidaXml(My.Application.Info.DirectoryPath & "\NFe\Assinadas\" & chave & "-nfe_sign.xml", registroNFe.GetSchemaNFe("nfe")) Then
                        _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, notaFiscal.Codigo, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, registroNFe.Erros))
                        Return False
                    End If

                    ' The key is written before sending, so it stays on the note even if the
                    ' submission or the return query throws.
                    ConexaoBd.CnBanco.Execute("UPDATE TBL_NOTAS_FATURAMENTO SET NR_CHAVE_NFE = '" & chave & "' WHERE CD_LANCAMENTO = " & notaFiscal.Codigo)

                    registroNFe.WS_EnviarNFE_3_10(Variaveis.Ds_Nome_Certificado, registroNFe.WS_Endereco("NfeAutorizacao"), chave)

                    ' A one-second pause separates the submission from the return query made with
                    ' the same key.
                    System.Threading.Thread.Sleep(1000)

                    'realizando o retorno do lote
                    registroNFe.WS_Retorno_NFE_3_10(Variaveis.Ds_Nome_Certificado, registroNFe.WS_Endereco("NfeRetAutorizacao"), chave, 6, Atualiza_Historico_nfe)

                    'gravando XML da nota assinada
                    registroNFe.Grava_XML_DataBase(notaFiscal.Codigo, chave, My.Application.Info.DirectoryPath & "\NFe\Assinadas\" & chave & "-nfe_sign.xml", 6)

                End If

                ' Mid keeps at most the first 44 characters, the length of an NF-e access key. The
                ' row is written whether or not signing produced a result.
                ConexaoBd.CnBanco.Execute("INSERT INTO DBO.TBL_NFE_HISTORICOS (CD_ORIGEM, CD_USUARIO, NR_CHAVE_NFE, NR_DOCUMENTO) VALUES (1, " & notaFiscal.CodigoUsuario & ", '" & Mid(chave, 1, 44) & "', " & notaFiscal.NumeroDocumento & ")")

                Dim Cod_Status_Nfe As String = Busca_Campo_Tabela(System.Reflection.MethodBase.GetCurrentMethod().Name, "", "CD_STATUS_NFE_RETORNO",
                                                                  "TBL_NOTAS_FATURAMENTO", "CD_LANCAMENTO = " & notaFiscal.Codigo, "", "")

                Dim Cod_Serie_NF As String = Busca_Campo_Tabela(System.Reflection.MethodBase.GetCurrentMethod().Name, "", "CD_SERIE_NF",
                                                                "TBL_NOTAS_FATURAMENTO", "CD_LANCAMENTO = " & notaFiscal.Codigo, "", "")

                ' The series record is found by notaFiscal.NumeroDocumento, the number carried by
                ' the note object.
                Atualiza_Chave_Lancamento_Serie(Cod_Serie_NF, notaFiscal.NumeroDocumento, chave, Cod_Status_Nfe)

                ' Any other stored status, including an empty one, returns False.
                If Cod_Status_Nfe = "100" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If


        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))

            Return False
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Stamps the NF-e key and status on the series record for Serie and Documento that still has
    ''' no key. The update runs only when exactly one such row is found; none or several leave the
    ''' table untouched. It commits on its own connection and transaction. A blank StatusNFe stores
    ''' NULL, and "100" stores 100. Errors close that connection and are logged.
    ''' </summary>
    Public Sub Atualiza_Chave_Lancamento_Serie(Serie As String, Documento As String, ChaveNFe As String, StatusNFe As String)

        Dim ConSerie As New ADODB.Connection

        Try

            Dim TbSerie As New ADODB.Recordset
            Dim Sql As String = String.Empty

            With TbSerie

                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = CursorLocationEnum.adUseClient

                If .State = ObjectStateEnum.adStateOpen Then .Close()

                ' The lookup filters on series and number only, not on company or branch.
                Sql = " SELECT NR_CHAVE_NFE, CD_ID" &
                        " FROM TBL_LANCAMENTOS_SERIE" &
                        " WHERE NR_CHAVE_NFE IS NULL" &
                        " AND CD_SERIE = " & Serie &
                        " AND NR_DOCUMENTO = " & Documento

                Abrir_RecordSet_SemNoLOCK(System.Reflection.MethodBase.GetCurrentMethod().Name, "", 0, TbSerie, Sql)

                Sql = String.Empty

                If .RecordCount = 1 Then

                    ConSerie.ConnectionString = ConexaoBd.CnBanco.ConnectionString
                    ConSerie.Open()
                    ConSerie.BeginTrans()

                    ConSerie.Execute("UPDATE DBO.TBL_LANCAMENTOS_SERIE" &
                                     " SET NR_CHAVE_NFE = '" & ChaveNFe & "', CD_STATUS_NFE = " & IIf(Trim(StatusNFe) <> "", StatusNFe, "NULL") &
                                     " WHERE CD_SERIE = " & Serie & " AND NR_DOCUMENTO = " & Documento)

                    ConSerie.CommitTrans()

                    ConSerie.Close()
                    ConSerie = Nothing

                End If
                .Close()

            End With

        Catch ex As Exception

            Try

                ConSerie.Close()
                ConSerie = Nothing

            Catch exFechar As Exception
            End Try

            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, Me._codigoUsuario, Me._codigoLancamento, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))

        End Try

    End Sub

End Class
