Imports System.Threading.Tasks
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Mivorio.Empresarial.BD
Imports Mivorio.Empresarial.BD.Tabelas
Imports Mivorio.Empresarial.BD.Tabelas.Faturamento.Pedidos
Imports Mivorio.Empresarial.DBO
Imports Mivorio.Empresarial.Entities.Estoque.RecalculoEstoque
Imports Mivorio.Empresarial.Entities.Faturamento
Imports Mivorio.Empresarial.Entities.Faturamento.Enumeradores
Imports Mivorio.Empresarial.Entities.Faturamento.NotaFiscal
Imports Mivorio.Empresarial.Negocios.Dtos
Imports Mivorio.Empresarial.Utilitarios
Imports Mivorio.Empresarial.Utilitarios.DadosConexao

Namespace Mivorio.Empresarial.Negocios.Dtos

    ''' <summary>What a service answers: its data.</summary>
    Public Class RespostaServico(Of T)
        ''' <summary>
        ''' Whatever a service returns travels in Dados; nothing else is attached.
        ''' </summary>
        Public Property Dados As T
    End Class

    ''' <summary>
    ''' One pending order as ObterPedidosCalculoImpostoAsync returns it: the CD_PEDIDO and
    ''' CD_ENTIDADE of a TBL_PEDIDOS row, each converted with CInt.
    ''' </summary>
    Public Class ObterPedidosCalculoImpostoRetornoDto
        Public Property CodigoPedido As Integer
        Public Property CodigoEntidade As Integer
    End Class

End Namespace

Namespace Mivorio.Empresarial.Negocios.Servicos.Interfaces

    ''' <summary>
    ''' The two calls work as a read followed by a report. The read returns orders still at status
    ''' 0, and the report moves each code it is given to 1 or 2, so a reported order drops out of
    ''' the next read.
    ''' </summary>
    Public Interface IProcessamentoPedidosApiEmpresarialServico
        Function ObterPedidosCalculoImpostoAsync() As Task(Of RespostaServico(Of List(Of ObterPedidosCalculoImpostoRetornoDto)))
        Function AtualizarPedidosAsync(pedidosProcessados As List(Of Integer), pedidosNaoProcessados As List(Of Integer)) As Task
    End Interface

    ''' <summary>
    ''' Gathers the items of several orders in one call, as PedidoItem values carrying the order,
    ''' item and material codes.
    ''' </summary>
    Public Interface INovoPedidoServico
        Function ObterItensPedidosAsync(codigosPedidos As List(Of Integer)) As Task(Of RespostaServico(Of List(Of PedidoItem)))
    End Interface

End Namespace

Namespace Mivorio.Empresarial.Negocios.Servicos

    ''' <summary>The orders received through the API whose taxes are pending.</summary>
    Public Class ProcessamentoPedidosApiEmpresarialServico
        Implements Interfaces.IProcessamentoPedidosApiEmpresarialServico, IAutoInjecao

        ' The orders received through the API whose taxes are still to be calculated.
        Public Function ObterPedidosCalculoImpostoAsync() As Task(Of RespostaServico(Of List(Of ObterPedidosCalculoImpostoRetornoDto))) Implements Interfaces.IProcessamentoPedidosApiEmpresarialServico.ObterPedidosCalculoImpostoAsync
            ' Task.Run moves the blocking query to a thread-pool thread. An exception from the
            ' query or from a conversion surfaces when the returned task is awaited, not here.
            Return Task.Run(Function()
                                ' Only rows flagged as API orders that are still at status 0 come
                                ' back, in ascending order code. An empty result gives an empty
                                ' list in Dados, not Nothing.
                                Dim pedidos = RepositorioBaseEmpresarial.ObterInstancia().BuscarTodosPorQuery("SELECT CD_PEDIDO, CD_ENTIDADE FROM TBL_PEDIDOS WHERE X_PEDIDO_API = 1 AND CD_STATUS_CALCULO_IMPOSTO = 0 ORDER BY CD_PEDIDO")
                                ' CInt requires both columns to be non-null; a DBNull in either
                                ' makes the conversion throw and fails the whole task.
                                Return New RespostaServico(Of List(Of ObterPedidosCalculoImpostoRetornoDto)) With {
                                    .Dados = pedidos.Select(Function(p) New ObterPedidosCalculoImpostoRetornoDto With {.CodigoPedido = CInt(p.CD_PEDIDO), .CodigoEntidade = CInt(p.CD_ENTIDADE)}).ToList()}
                            End Function)
        End Function

        ' Marks the orders processed (1) or not processed (2).
        Public Function AtualizarPedidosAsync(pedidosProcessados As List(Of Integer), pedidosNaoProcessados As List(Of Integer)) As Task Implements Interfaces.IProcessamentoPedidosApiEmpresarialServico.AtualizarPedidosAsync
            ' The two loops run in sequence, processed codes first. A code present in both lists
            ' ends at 2 because its second update runs last. Empty lists issue no commands at all.
            Return Task.Run(Sub()
                                Dim repositorio = RepositorioBaseEmpresarial.ObterInstancia()
                                For Each pedido In pedidosProcessados
                                    ' Each code gets its own UPDATE. If one throws, the codes
                                    ' after it keep their old status while those before it keep
                                    ' the new one.
                                    repositorio.ExecutarComando("UPDATE TBL_PEDIDOS SET CD_STATUS_CALCULO_IMPOSTO = 1 WHERE CD_PEDIDO = ?", pedido)
                                Next
                                For Each pedido In pedidosNaoProcessados
                                    repositorio.ExecutarComando("UPDATE TBL_PEDIDOS SET CD_STATUS_CALCULO_IMPOSTO = 2 WHERE CD_PEDIDO = ?", pedido)
                                Next
                            End Sub)
        End Function

    End Class

    Public Class NovoPedidoServico
        Implements Interfaces.INovoPedidoServico, IAutoInjecao

        ''' <summary>
        ''' An empty codigosPedidos gives an empty item list. A code given twice gets its items
        ''' twice, because each code runs its own query.
        ''' </summary>
        Public Function ObterItensPedidosAsync(codigosPedidos As List(Of Integer)) As Task(Of RespostaServico(Of List(Of PedidoItem))) Implements Interfaces.INovoPedidoServico.ObterItensPedidosAsync
            Return Task.Run(Function()
                                ' Items accumulate across orders, so Dados follows the input order
                                ' of the codes and, within each order, ascending CD_ITEM.
                                Dim itens As New List(Of PedidoItem)
                                Dim repositorio = RepositorioBaseEmpresarial.ObterInstancia()
                                For Each pedido In codigosPedidos
                                    ' Runs one query per order code. CInt on each column requires
                                    ' the item rows to have no null codes.
                                    itens.AddRange(repositorio.BuscarTodosPorQuery("SELECT CD_PEDIDO, CD_ITEM, CD_MATERIAL FROM TBL_PEDIDOS_ITENS WHERE CD_PEDIDO = ? ORDER BY CD_ITEM", pedido).
                                                   Select(Function(i) New PedidoItem With {.CodigoPedido = CInt(i.CD_PEDIDO), .CodigoItem = CInt(i.CD_ITEM), .CodigoMaterial = CInt(i.CD_MATERIAL)}))
                                Next
                                Return New RespostaServico(Of List(Of PedidoItem)) With {.Dados = itens}
                            End Function)
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Negocios.Estoque.Interfaces

    ''' <summary>
    ''' One call works through the whole pending queue and reports progress through progresso for
    ''' each row.
    ''' </summary>
    Public Interface IRecalculoEstoqueOrquestradorServico
        Function ExecutarRecalculoEstoqueServerAppAsync(progresso As IProgress(Of DadosProgressoRecalculo)) As Task
    End Interface

End Namespace

Namespace Mivorio.Empresarial.Negocios.Estoque

    ''' <summary>Recomputes the stock ledger of the materials waiting in the queue.</summary>
    Public Class RecalculoEstoqueOrquestradorServico
        Implements Interfaces.IRecalculoEstoqueOrquestradorServico, IAutoInjecao

        ''' <summary>
        ''' Writes the ledger rows of each document item waiting in TBL_MATERIAIS_ESTOQUE_FILA
        ''' (PROCEDURE_CALCULA_ESTOQUE) and marks it processed; the program's audit of rows without
        ''' a counter then numbers them.
        ''' </summary>
        Public Function ExecutarRecalculoEstoqueServerAppAsync(progresso As IProgress(Of DadosProgressoRecalculo)) As Task Implements Interfaces.IRecalculoEstoqueOrquestradorServico.ExecutarRecalculoEstoqueServerAppAsync
            ' The loop runs on a thread-pool thread, so Report is called from there. progresso
            ' must not be Nothing, because Report is called before the first procedure runs.
            Return Task.Run(Sub()
                                Dim repositorio = RepositorioBaseEmpresarial.ObterInstancia()
                                ' ToList reads the whole pending queue before any row is
                                ' processed. This fixes the count in every progress report, and
                                ' the updates that mark rows never change what the loop visits.
                                ' Only rows that are neither OK nor dated are taken, oldest CD_ID
                                ' first.
                                Dim fila = repositorio.BuscarTodosPorQuery("SELECT * FROM TBL_MATERIAIS_ESTOQUE_FILA WHERE X_OK = 0 AND DT_PROCESSAMENTO IS NULL ORDER BY CD_ID").ToList()
                                For indice = 0 To fila.Count - 1
                                    Dim item = fila(indice)
                                    ' CodigoRegistroAtual is one-based text: the third of 40 queue
                                    ' rows reports "3" with QuantidadeRegistro 40.
                                    progresso.Report(New DadosProgressoRecalculo With {
                                        .DescricaoProgesso = "RECALCULANDO ESTOQUE.",
                                        .CodigoRegistroAtual = CStr(indice + 1),
                                        .QuantidadeRegistro = fila.Count,
                                        .DescricaoRegistro = "PRODUTO: " & item.CD_MATERIAL & "   FILIAL: " & item.CD_FILIAL & ". LANCAMENTO : " & item.CD_LANCAMENTO & " ORIGEM: " & item.CD_ORIGEM})
                                    ' The movement date reaches the procedure as yyyy-MM-dd text,
                                    ' so any time of day is dropped. The other six arguments pass
                                    ' through from the queue row unchanged, in this order.
                                    repositorio.ExecutarComando("EXEC PROCEDURE_CALCULA_ESTOQUE ?, ?, ?, ?, ?, ?, ?", item.CD_EMPRESA, item.CD_ORIGEM, item.CD_LANCAMENTO,
                                                                item.CD_ID_ITEM_LANCAMENTO, Format(item.DT_MOVKARDEX, "yyyy-MM-dd"), item.CD_FILIAL, item.CD_MATERIAL)
                                    ' A row is marked only after its procedure has returned. An
                                    ' exception leaves that row and every later one pending for
                                    ' the next run, while earlier rows stay processed.
                                    ' DT_PROCESSAMENTO takes the database server's clock.
                                    repositorio.ExecutarComando("UPDATE TBL_MATERIAIS_ESTOQUE_FILA SET X_OK = 1, DT_PROCESSAMENTO = GETDATE() WHERE CD_ID = ?", item.CD_ID)
                                Next
                            End Sub)
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Negocios.Interfaces

    ''' <summary>
    ''' This is the sender CartaCobrancaService is given; each call sends one plain message.
    ''' </summary>
    Public Interface IEnvioEmailServico
        Sub Enviar(destinatario As String, assunto As String, corpo As String)
    End Interface

End Namespace

Namespace Mivorio.Empresarial.Negocios.Email

    ''' <summary>Sends e-mail through the SMTP server TBL_CONFIGURACOES_EMAIL names.</summary>
    Public Class EnvioEmailServico
        Implements Negocios.Interfaces.IEnvioEmailServico, IAutoInjecao

        Public Sub Enviar(destinatario As String, assunto As String, corpo As String) Implements Negocios.Interfaces.IEnvioEmailServico.Enviar
            ' The host, port and sender address are read from TBL_CONFIGURACOES_EMAIL on every
            ' call. ORDER BY CD_ID fixes which row comes first when the table holds several.
            Dim servidor = RepositorioBaseEmpresarial.ObterInstancia().BuscarPorQuery("SELECT DS_SERVIDOR_SMTP, NR_PORTA_SMTP, DS_REMETENTE FROM TBL_CONFIGURACOES_EMAIL ORDER BY CD_ID")
            ' Without a configuration row nothing is sent, and the caller gets this exception
            ' instead.
            If servidor Is Nothing Then Throw New InvalidOperationException("Servidor de e-mail não configurado.")
            ' CStr and CInt require the host and port columns to be non-null. Using disposes the
            ' client after its single send.
            Using smtp As New Net.Mail.SmtpClient(CStr(servidor.DS_SERVIDOR_SMTP), CInt(servidor.NR_PORTA_SMTP))
                ' Send is synchronous and throws on an SMTP failure, and the MailMessage
                ' constructor rejects a destinatario that is not a valid address. UTF-8 on both
                ' the body and the subject keeps accented text intact.
                smtp.Send(New Net.Mail.MailMessage(CStr(servidor.DS_REMETENTE), destinatario, assunto, corpo) With {.BodyEncoding = Text.Encoding.UTF8, .SubjectEncoding = Text.Encoding.UTF8})
            End Using
        End Sub
    End Class

End Namespace

Namespace Mivorio.Empresarial.Negocios.Financeiro.CartaCobranca

    ''' <summary>The automatic collection letters of overdue receivables.</summary>
    Public Class CartaCobrancaService
        Private ReadOnly _conexao As ADODB.Connection
        ''' <summary>
        ''' The configuration and receivables are read from here, and the sent-letter rows are
        ''' written here.
        ''' </summary>
        Private ReadOnly _repositorio As RepositorioBase
        Private ReadOnly _cpfCnpjCriptografado As String
        ''' <summary>
        ''' Every letter goes out through this sender.
        ''' </summary>
        Private ReadOnly _envioEmailServico As Negocios.Interfaces.IEnvioEmailServico

        Public Sub New(conexao As ADODB.Connection, repositorio As RepositorioBase, cpfCnpjCriptografado As String, envioEmailServico As Negocios.Interfaces.IEnvioEmailServico)
            _conexao = conexao
            _repositorio = repositorio
            _cpfCnpjCriptografado = cpfCnpjCriptografado
            _envioEmailServico = envioEmailServico
        End Sub

        ''' <summary>
        ''' Sends each client with receivables overdue by the configured days one letter listing them,
        ''' by e-mail, records it, and returns the day of the month it ran. A client without an e-mail
        ''' address is skipped and logged.
        ''' </summary>
        Public Function EnvioCartaCobrancaAutomatico() As Task(Of Integer)
            ' The whole run happens inside Task.Run. An exception from a query, a send or an
            ' insert ends the loop and faults the returned task; letters already sent and recorded
            ' stay as they are.
            Return Task.Run(Function()
                                ' Without a configuration row no letter is sent, but the task
                                ' still completes with the day of the month.
                                Dim configuracao = _repositorio.BuscarPorQuery("SELECT NR_DIAS_ATRASO, DS_ASSUNTO, DS_TEXTO FROM TBL_CARTA_COBRANCA_CONFIGURACOES ORDER BY CD_ID")
                                If configuracao IsNot Nothing Then
                                    ' The cut-off is today minus NR_DIAS_ATRASO days. With 10, a
                                    ' receivable with a balance that fell due 10 or more days ago
                                    ' is listed. Sorting by client and then due date puts each
                                    ' client's oldest receivable first in the letter.
                                    Dim titulos = _repositorio.BuscarTodosPorQuery("SELECT R.CD_ID, R.CD_CLIENTE, R.DT_VENCIMENTO, R.VL_SALDO, C.DS_NOME, C.DS_EMAIL FROM TBL_CONTAS_RECEBER R JOIN TBL_CLIENTES C ON C.CD_CLIENTE = R.CD_CLIENTE " &
                                                                                   "WHERE R.VL_SALDO > 0 AND R.DT_VENCIMENTO <= ? ORDER BY R.CD_CLIENTE, R.DT_VENCIMENTO", Today.AddDays(-CInt(configuracao.NR_DIAS_ATRASO))).ToList()
                                    ' Grouping by CD_CLIENTE gives one letter per client, however
                                    ' many receivables they have. GroupBy keeps the clients in the
                                    ' order of the sorted query.
                                    For Each cliente In titulos.GroupBy(Function(titulo) CInt(titulo.CD_CLIENTE))
                                        ' The name and e-mail are taken from the group's first
                                        ' row. They come from the joined client row, so every row
                                        ' of the group carries the same values.
                                        Dim primeiro = cliente.First()
                                        ' A null or blank address skips the whole client: no
                                        ' message is sent and no TBL_CARTA_COBRANCA_ENVIOS row is
                                        ' written.
                                        If IsDBNull(primeiro.DS_EMAIL) OrElse String.IsNullOrWhiteSpace(CStr(primeiro.DS_EMAIL)) Then
                                            IntegracaoTributario.Log.GravarLog(String.Format("[SERVER APP(CARTA DE COBRANCA)] Cliente {0} sem e-mail: carta não enviada.", cliente.Key))
                                            Continue For
                                        End If
                                        ' Each receivable gets one line. The date uses dd/MM/yyyy
                                        ' and the balance uses N2 with the current culture's
                                        ' separators, so 1234.5 shows as 1.234,50 under pt-BR.
                                        Dim lista = String.Join(Environment.NewLine, cliente.Select(Function(titulo) String.Format("Título {0}: vencimento {1:dd/MM/yyyy}, saldo {2:N2}", titulo.CD_ID, titulo.DT_VENCIMENTO, titulo.VL_SALDO)))
                                        ' The body is the greeting with the client's name, a blank
                                        ' line, DS_TEXTO, another blank line and the list. Each
                                        ' {1}{1} writes two line breaks, which makes the blank
                                        ' line.
                                        _envioEmailServico.Enviar(CStr(primeiro.DS_EMAIL), CStr(configuracao.DS_ASSUNTO), String.Format("Prezado(a) {0},{1}{1}{2}{1}{1}{3}", primeiro.DS_NOME, Environment.NewLine, configuracao.DS_TEXTO, lista))
                                        ' The record is written after the send, so a send that
                                        ' throws leaves no record for that client. DS_TITULOS
                                        ' joins the receivable codes with commas, for example
                                        ' "15,22,31".
                                        _repositorio.ExecutarComando("INSERT INTO TBL_CARTA_COBRANCA_ENVIOS (CD_CLIENTE, DS_EMAIL, DS_TITULOS) VALUES (?, ?, ?)",
                                                                     cliente.Key, CStr(primeiro.DS_EMAIL), String.Join(",", cliente.Select(Function(titulo) CStr(titulo.CD_ID))))
                                    Next
                                End If
                                ' The day is read after all letters, so it reflects when the run
                                ' ended.
                                Return Today.Day
                            End Function)
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Negocios.Financeiro

    ''' <summary>The receivables of a billing note.</summary>
    Public Class FinanceiroNotaFiscalServico
        Private ReadOnly _repositorio As RepositorioBase
        ''' <summary>
        ''' This is the note's code; it matches CD_NOTA_FATURAMENTO in the receivables and
        ''' CD_LANCAMENTO in the note and payment tables.
        ''' </summary>
        Private ReadOnly _codigoLancamento As Integer

        Public Sub New(repositorio As RepositorioBase, codigoLancamento As Integer)
            _repositorio = repositorio
            _codigoLancamento = codigoLancamento
        End Sub

        ' Removes the note's receivables, unless one of them was already settled.
        Public Sub ExcluirLancamentosFinanceiro()
            ' Counts the settlement rows joined to any receivable of the note. A single one blocks
            ' the whole deletion, so the note's receivables are removed all together or not at
            ' all.
            If _repositorio.BuscarPorQuery(Of Integer)("SELECT COUNT(*) FROM TBL_FINANCEIRO_TITULOS_ARECEBER_BAIXAS B JOIN TBL_FINANCEIRO_TITULOS_ARECEBER T ON T.CD_LANCAMENTO = B.CD_LANCAMENTO " &
                                                       "WHERE T.CD_NOTA_FATURAMENTO = ?", _codigoLancamento) > 0 Then
                Throw New Entities.Excecoes.TituloBaixadoExcecao("Título da nota " & _codigoLancamento & " já baixado pelo financeiro.")
            End If
            ' Reached only when no receivable of the note has a settlement.
            _repositorio.ExecutarComando("DELETE FROM TBL_FINANCEIRO_TITULOS_ARECEBER WHERE CD_NOTA_FATURAMENTO = ?", _codigoLancamento)
        End Sub

        ' One receivable of the note's client for each parcel of its payment; movimentaLimiteCredito marks
        ' them as using the client's credit limit.
        Public Sub GerarFinanceiro(movimentaLimiteCredito As Boolean)
            ' INSERT … SELECT writes one receivable per parcel of the note's NotaFiscal-origin
            ' payment, copying its number, due date and value; these are the parcels
            ' PagamentoLancamentoServico writes. A note without a payment or parcels gets no
            ' receivable. Existing receivables are not cleared, so ExcluirLancamentosFinanceiro
            ' comes first when regenerating.
            _repositorio.ExecutarComando("INSERT INTO TBL_FINANCEIRO_TITULOS_ARECEBER (CD_NOTA_FATURAMENTO, CD_ENTIDADE, NR_PARCELA, DT_VENCIMENTO, VL_TITULO, X_MOVIMENTA_LIMITE_CREDITO) " &
                                         "SELECT N.CD_LANCAMENTO, N.CD_ENTIDADE, PA.NR_PARCELA, PA.DT_VENCIMENTO, PA.VL_PARCELA, ? FROM TBL_NOTAS_FATURAMENTO N " &
                                         "JOIN TBL_PAGAMENTOS_LANCAMENTOS P ON P.CD_ORIGEM = ? AND P.CD_LANCAMENTO = N.CD_LANCAMENTO JOIN TBL_PAGAMENTOS_LANCAMENTOS_PARCELAS PA ON PA.CD_PAGAMENTO = P.CD_PAGAMENTO " &
                                         "WHERE N.CD_LANCAMENTO = ? ORDER BY PA.NR_PARCELA", movimentaLimiteCredito, CInt(OrigemPagamento.NotaFiscal), _codigoLancamento)
        End Sub

    End Class

End Namespace

Namespace Mivorio.Empresarial.Negocios.Contabilidade

    ''' <summary>
    ''' Keeps one row per note in TBL_NOTAS_FATURAMENTO_RETENCAO_IMPOSTOS_CUMULATIVO, holding the
    ''' summed retentions of the note's services.
    ''' </summary>
    Public Class RetencaoImpostosAcumulativosServico
        Private ReadOnly _repositorio As RepositorioBase
        ''' <summary>
        ''' Each query narrows this with CInt, which throws OverflowException for a code above
        ''' Integer.MaxValue.
        ''' </summary>
        Private ReadOnly _codigoEmpresa As Long

        Public Sub New(repositorio As RepositorioBase, codigoEmpresa As Long)
            _repositorio = repositorio
            _codigoEmpresa = codigoEmpresa
        End Sub

        ' Under the company's cumulative PIS/COFINS/CSLL rule, records what the note's services retain of them.
        Public Sub ReterImpostosCumulativosSobreServicos(codigoLancamento As Integer)
            If Not _repositorio.BuscarPorQuery(Of Boolean)("SELECT X_REGRA_PIS_COFINS_CSLL_CUMULATIVA FROM SEL_IMPOSTOS WHERE CD_EMPRESA = ?", CInt(_codigoEmpresa)) Then Return
            ' Deleting before inserting makes a rerun replace the note's row rather than add a
            ' second one.
            _repositorio.ExecutarComando("DELETE FROM TBL_NOTAS_FATURAMENTO_RETENCAO_IMPOSTOS_CUMULATIVO WHERE CD_LANCAMENTO = ?", codigoLancamento)
            ' COALESCE turns the sums of a note with no service rows into zeros, so the row is
            ' written even then. Services retaining PIS of 1.65 and 0.35 give VL_PIS 2.00.
            _repositorio.ExecutarComando("INSERT INTO TBL_NOTAS_FATURAMENTO_RETENCAO_IMPOSTOS_CUMULATIVO (CD_LANCAMENTO, CD_EMPRESA, VL_PIS, VL_COFINS, VL_CSLL) " &
                                         "SELECT ?, ?, COALESCE(SUM(VL_PIS_RETIDO), 0), COALESCE(SUM(VL_COFINS_RETIDO), 0), COALESCE(SUM(VL_CSLL_RETIDO), 0) " &
                                         "FROM TBL_NOTAS_FATURAMENTO_SERVICOS WHERE CD_LANCAMENTO = ?", codigoLancamento, CInt(_codigoEmpresa), codigoLancamento)
        End Sub

    End Class

End Namespace

Namespace Mivorio.Empresarial.Negocios.Faturamento

    ''' <summary>The notes released for grouped invoicing.</summary>
    Public Class FaturamentoAgrupadoAutomaticoServico
        ''' <summary>
        ''' Each method opens its own RepositorioBase from this context's connection string.
        ''' </summary>
        Private ReadOnly _contexto As BancoContexto

        Public Sub New(contexto As BancoContexto)
            _contexto = contexto
        End Sub

        ' The billing notes released for grouped invoicing, with their client and NF-e status.
        Public Function ObterNotasFiscais() As List(Of NotaFiscal)
            ' The Liberado status plus no cancellation date select the notes to return, in
            ' ascending note code.
            Return Notas("N.CD_STATUS = ? AND N.DT_CANCELAMENTO IS NULL", CInt(Utilitarios.Enums.Faturamento.EStatusLancamento.Liberado))
        End Function

        ''' <summary>
        ''' filtro is concatenated into the WHERE clause as SQL text, so its ? placeholders must
        ''' match parametros in order. The LEFT JOIN keeps a note whose client row is missing and
        ''' gives it an empty name. Columns read with bare CInt or CDec (code, company, branch,
        ''' status, discount, retentions, total) must be non-null. Optional columns map DBNull to 0,
        ''' "", Date.MinValue or Nothing.
        ''' </summary>
        Private Function Notas(filtro As String, ParamArray parametros As Object()) As List(Of NotaFiscal)
            Return New RepositorioBase(_contexto.ConnectionString).BuscarTodosPorQuery(
                "SELECT N.*, C.DS_NOME FROM TBL_NOTAS_FATURAMENTO N LEFT JOIN TBL_CLIENTES C ON C.CD_CLIENTE = N.CD_ENTIDADE WHERE " & filtro & " ORDER BY N.CD_LANCAMENTO", parametros).
                Select(Function(n) New NotaFiscal With {
                    .Codigo = CInt(n.CD_LANCAMENTO), .CodigoEmpresa = CInt(n.CD_EMPRESA), .CodigoFilial = CInt(n.CD_FILIAL), .CodigoEntidade = Inteiro(n.CD_ENTIDADE),
                    .CodigoUsuario = Inteiro(n.CD_USUARIO), .CodigoSerieNotaFiscal = Inteiro(n.CD_SERIE_NF), .CodigoFormaPagamento = Inteiro(n.CD_FORMA_PAGAMENTO), .CodigoCarteira = Inteiro(n.CD_CARTEIRA),
                    .Status = CType(CInt(n.CD_STATUS), Utilitarios.Enums.Faturamento.EStatusLancamento), .NumeroDocumento = If(IsDBNull(n.NR_DOCUMENTO), "", CStr(n.NR_DOCUMENTO)),
                    .Observacao = If(IsDBNull(n.DS_OBS), "", CStr(n.DS_OBS)), .PercentualDescontoFinanceiro = CDec(n.NR_PERCENTUAL_DESCONTO_FINANCEIRO),
                    .ValorRetencoesServicos = CDec(n.VL_RETENCOES_SERVICOS), .ValorRetencoesProdutos = CDec(n.VL_RETENCOES_PRODUTOS),
                    .Valor = CDec(n.VL_TOTAL), .DataCadastro = If(IsDBNull(n.DT_CADASTRO), Date.MinValue, CDate(n.DT_CADASTRO)), .DataEmissao = If(IsDBNull(n.DT_EMISSAO), Date.MinValue, CDate(n.DT_EMISSAO)),
                    .Cliente = New Entities.Entidades.Entidade With {.Nome = If(IsDBNull(n.DS_NOME), "", CStr(n.DS_NOME))},
                    .ChaveEletronica = If(IsDBNull(n.NR_CHAVE_NFE), "", CStr(n.NR_CHAVE_NFE)),
                    .CodigoStatusNfeRetorno = If(IsDBNull(n.CD_STATUS_NFE_RETORNO), CType(Nothing, Integer?), CInt(n.CD_STATUS_NFE_RETORNO)),
                    .StatusRetornoNFe = If(IsDBNull(n.DS_STATUS_RETORNO_NFE), "", CStr(n.DS_STATUS_RETORNO_NFE))}).ToList()
        End Function

        ''' <summary>
        ''' DBNull becomes 0, so a missing code reads the same as code 0.
        ''' </summary>
        Private Shared Function Inteiro(valor As Object) As Integer
            Return If(IsDBNull(valor), 0, CInt(valor))
        End Function

        ''' <summary>
        ''' DBNull becomes Nothing here, unlike the empty strings Notas uses for its text columns.
        ''' </summary>
        Private Shared Function Texto(valor As Object) As String
            Return If(IsDBNull(valor), Nothing, CStr(valor))
        End Function

        ' The note's entry in its series, or Nothing while it has no number from one.
        Public Function VerificaNotaFaturada(notaFiscal As NotaFiscal) As LancamentosSerie
            ' When the note has several series rows, ORDER BY CD_ID puts the lowest first.
            Dim linha = New RepositorioBase(_contexto.ConnectionString).BuscarPorQuery(
                "SELECT NR_CHAVE_NFE FROM TBL_LANCAMENTOS_SERIE WHERE CD_LANCAMENTO = ? AND CD_EMPRESA = ? AND CD_FILIAL = ? ORDER BY CD_ID",
                notaFiscal.Codigo, notaFiscal.CodigoEmpresa, notaFiscal.CodigoFilial)
            ' A series row whose key is null still returns an object, with ChaveNfe set to
            ' Nothing. Callers can therefore tell "no entry" apart from "entry without a key".
            If linha Is Nothing Then Return Nothing
            Return New LancamentosSerie With {.ChaveNfe = If(IsDBNull(linha.NR_CHAVE_NFE), Nothing, CStr(linha.NR_CHAVE_NFE))}
        End Function

        ' The note's messages anew: the NF-e message of each operation (CME) its items use.
        Public Sub GeraMensagens(codigoLancamento As Integer)
            Dim repositorio As New RepositorioBase(_contexto.ConnectionString)
            ' Clearing first makes each call rebuild the list, so a message whose operation no
            ' longer appears on the items disappears.
            repositorio.ExecutarComando("DELETE FROM TBL_NOTAS_FATURAMENTO_MENSAGENS WHERE CD_LANCAMENTO = ?", codigoLancamento)
            ' DISTINCT acts on the message text. Two items of CME 5 and one of CME 7 give two
            ' rows, or one row if both CMEs carry the same text. Operations with no message add
            ' nothing.
            repositorio.ExecutarComando("INSERT INTO TBL_NOTAS_FATURAMENTO_MENSAGENS (CD_LANCAMENTO, DS_MENSAGEM) SELECT DISTINCT I.CD_LANCAMENTO, C.DS_MENSAGEM_NF " &
                                        "FROM TBL_NOTAS_FATURAMENTO_ITENS I JOIN TBL_CME C ON C.CD_CME = I.CD_CME WHERE I.CD_LANCAMENTO = ? AND C.DS_MENSAGEM_NF IS NOT NULL", codigoLancamento)
        End Sub

        ' The note's items with what their operation (CME) says of credit and export.
        Public Function ObterNotasFaturamentoItens(codigoLancamento As Integer) As IEnumerable(Of NotaFiscalItem)
            ' The LEFT JOIN keeps items without an operation; their CodigoCme becomes 0 and both
            ' flags become False. A flag counts only when it equals Boolean True, so DBNull reads
            ' as False. Lot and warehouse map DBNull to Nothing, while material and quantity must
            ' be non-null. ToList runs the query before the method returns.
            Return New RepositorioBase(_contexto.ConnectionString).BuscarTodosPorQuery(
                "SELECT I.CD_CME, I.CD_MATERIAL, I.NR_QUANTIDADE, I.CD_LOTE, I.CD_ALMOXARIFADO, C.X_MOVIMENTA_LIMITE_CREDITO, C.X_EXPORTACAO " &
                "FROM TBL_NOTAS_FATURAMENTO_ITENS I LEFT JOIN TBL_CME C ON C.CD_CME = I.CD_CME WHERE I.CD_LANCAMENTO = ? ORDER BY I.CD_ID", codigoLancamento).
                Select(Function(i) New NotaFiscalItem With {
                    .CodigoCme = Inteiro(i.CD_CME), .CodigoMaterial = CLng(i.CD_MATERIAL), .Quantidade = CDec(i.NR_QUANTIDADE),
                    .CodigoLote = Texto(i.CD_LOTE), .CodigoAlmoxarifado = Texto(i.CD_ALMOXARIFADO),
                    .MovimentaLimiteCredito = Equals(i.X_MOVIMENTA_LIMITE_CREDITO, True), .Exportacao = Equals(i.X_EXPORTACAO, True)}).ToList()
        End Function

        ' Marks the note billed and returns it as it now stands.
        Public Function AtualizarStatusNotaFiscal(notaFiscal As NotaFiscal) As NotaFiscal
            ' Sets Faturado whatever the note's current status is.
            Call New RepositorioBase(_contexto.ConnectionString).ExecutarComando("UPDATE TBL_NOTAS_FATURAMENTO SET CD_STATUS = ? WHERE CD_LANCAMENTO = ?",
                                                                         CInt(Utilitarios.Enums.Faturamento.EStatusLancamento.Faturado), notaFiscal.Codigo)
            ' Re-reading through Notas returns the stored row with its new status and client name.
            ' Single throws if the code matches no note, which is also the case where the update
            ' changed nothing.
            Return Notas("N.CD_LANCAMENTO = ?", notaFiscal.Codigo).Single()
        End Function

    End Class

    ''' <summary>The payment and parcels of an order or note.</summary>
    Public Class PagamentoLancamentoServico
        ''' <summary>
        ''' The origin and the code together identify the document's rows in
        ''' TBL_PAGAMENTOS_LANCAMENTOS and its parcels.
        ''' </summary>
        Private ReadOnly _origem As OrigemPagamento
        Private ReadOnly _tipo As TipoPagamento
        Private ReadOnly _codigoLancamento As Integer

        Public Sub New(origem As OrigemPagamento, tipo As TipoPagamento, codigoLancamento As Integer)
            _origem = origem
            _tipo = tipo
            _codigoLancamento = codigoLancamento
        End Sub

        ' The document's payment anew: its whole value in its form of payment.
        Public Sub GerarPagamento()
            ' The document is read before anything is deleted. Its form of payment and its total
            ' therefore come from the document, not from the payment being replaced, and the total
            ' becomes the whole VL_PAGAMENTO.
            Dim lancamento = New Repositorio.Faturamentos.FaturamentoRepositorio().ObterLancamento(_origem, _codigoLancamento)
            ' Removing the old payment and parcels first keeps one payment per document. No
            ' parcels are created here, so GerarParcelasAutomaticamente has to follow.
            ExcluirPagamento()
            RepositorioBaseEmpresarial.ObterInstancia().ExecutarComando("INSERT INTO TBL_PAGAMENTOS_LANCAMENTOS (CD_ORIGEM, CD_LANCAMENTO, CD_FORMA_PAGAMENTO, VL_PAGAMENTO) VALUES (?, ?, ?, ?)",
                                                                        CInt(_origem), _codigoLancamento, lancamento.CodigoFormaPagamento, lancamento.Valor)
        End Sub

        ' The payment's parcels: as many as its form of payment has, one every NR_DIAS_INTERVALO days from
        ' today, the cents left over in the last.
        Public Sub GerarParcelasAutomaticamente()
            Dim repositorio = RepositorioBaseEmpresarial.ObterInstancia()
            ' Needs the payment GerarPagamento wrote and a registered form of payment. The inner
            ' join drops a payment whose form is missing, which leads to the exception below.
            Dim pagamento = repositorio.BuscarPorQuery("SELECT P.CD_PAGAMENTO, P.VL_PAGAMENTO, F.NR_PARCELAS, F.NR_DIAS_INTERVALO FROM TBL_PAGAMENTOS_LANCAMENTOS P " &
                                                       "JOIN TBL_FORMAS_PAGAMENTO F ON F.CD_FORMA_PAGAMENTO = P.CD_FORMA_PAGAMENTO WHERE P.CD_ORIGEM = ? AND P.CD_LANCAMENTO = ?", CInt(_origem), _codigoLancamento)
            If pagamento Is Nothing Then Throw New InvalidOperationException("Lançamento " & _codigoLancamento & " sem pagamento numa forma de pagamento cadastrada.")
            ' An NR_PARCELAS of 0 makes the Decimal division below throw DivideByZeroException
            ' before any parcel is written.
            Dim parcelas = CInt(pagamento.NR_PARCELAS), valor = CDec(pagamento.VL_PAGAMENTO)
            ' Math.Round on Decimal rounds half to even: 100.01 split into 2 gives 50.005, which
            ' rounds to 50.00.
            Dim valorParcela = Math.Round(valor / parcelas, 2)
            ' Parcels are inserted without clearing earlier ones; the ExcluirPagamento call inside
            ' GerarPagamento is what removes them.
            For parcela = 1 To parcelas
                ' Parcel n falls due n × NR_DIAS_INTERVALO days after today, so an interval of 30
                ' gives today+30, +60, +90. The last parcel takes the remainder, so the sum equals
                ' the payment: 100.00 in 3 gives 33.33, 33.33 and 33.34, and 100.01 in 2 gives
                ' 50.00 and 50.01.
                repositorio.ExecutarComando("INSERT INTO TBL_PAGAMENTOS_LANCAMENTOS_PARCELAS (CD_PAGAMENTO, NR_PARCELA, DT_VENCIMENTO, VL_PARCELA) VALUES (?, ?, ?, ?)",
                                            pagamento.CD_PAGAMENTO, parcela, Today.AddDays(parcela * CInt(pagamento.NR_DIAS_INTERVALO)),
                                            If(parcela = parcelas, valor - valorParcela * (parcelas - 1), valorParcela))
            Next
        End Sub

        Public Sub ExcluirPagamento()
            Dim repositorio = RepositorioBaseEmpresarial.ObterInstancia()
            ' Parcels are deleted before payments because this delete finds them through the
            ' payment rows. Deleting the payments first would leave the parcels unreachable by the
            ' subquery.
            repositorio.ExecutarComando("DELETE FROM TBL_PAGAMENTOS_LANCAMENTOS_PARCELAS WHERE CD_PAGAMENTO IN (SELECT CD_PAGAMENTO FROM TBL_PAGAMENTOS_LANCAMENTOS WHERE CD_ORIGEM = ? AND CD_LANCAMENTO = ?)",
                                        CInt(_origem), _codigoLancamento)
            ' With no payment for this origin and code, both deletes change nothing.
            repositorio.ExecutarComando("DELETE FROM TBL_PAGAMENTOS_LANCAMENTOS WHERE CD_ORIGEM = ? AND CD_LANCAMENTO = ?", CInt(_origem), _codigoLancamento)
        End Sub

    End Class

    Public Class PedidoServico
        Private ReadOnly _repositorio As RepositorioBase
        Private ReadOnly _contexto As BancoContexto

        Public Sub New(repositorio As RepositorioBase, contexto As BancoContexto)
            _repositorio = repositorio
            _contexto = contexto
        End Sub

        ''' <summary>The order settings of the company's branch, or Nothing when it has none.</summary>
        Public Function BuscarConfiguracaoPedido(codigoEmpresa As Integer, codigoFilial As Integer) As ConfiguracaoPedido
            ' Settings are kept per company and branch; a pair with no row gets Nothing rather
            ' than defaults.
            Dim linha = _repositorio.BuscarPorQuery("SELECT * FROM TBL_PEDIDOS_CONFIGURACOES WHERE CD_EMPRESA = ? AND CD_FILIAL = ?", codigoEmpresa, codigoFilial)
            If linha Is Nothing Then Return Nothing
            ' The flag columns go through CBool and must be non-null. The two scheduling columns
            ' may be null and then map to Nothing, and the key texts map DBNull to Nothing.
            Return New ConfiguracaoPedido With {
                .MobileChaveAplicacao = Texto(linha.DS_MOBILE_CHAVE_APLICACAO),
                .MobileChaveEmpresa = Texto(linha.DS_MOBILE_CHAVE_EMPRESA),
                .IntegrarProdutosMercos = CBool(linha.X_INTEGRAR_PRODUTOS_MERCOS),
                .IntegrarPromocoesMercos = CBool(linha.X_INTEGRAR_PROMOCOES_MERCOS),
                .ExportarClientesMercos = CBool(linha.X_EXPORTAR_CLIENTES_MERCOS),
                .ImportarClientesMercos = CBool(linha.X_IMPORTAR_CLIENTES_MERCOS),
                .IntegrarFinanceiroMercos = CBool(linha.X_INTEGRAR_FINANCEIRO_MERCOS),
                .IntegrarEstoqueMercos = CBool(linha.X_INTEGRAR_ESTOQUE_MERCOS),
                .IntegrarPedidosMercos = CBool(linha.X_INTEGRAR_PEDIDOS_MERCOS),
                .IntegrarNotasFiscaisMercos = CBool(linha.X_INTEGRAR_NOTAS_FISCAIS_MERCOS),
                .IntegracaoAutomatizada = If(IsDBNull(linha.NR_INTEGRACAO_AUTOMATIZADA), CType(Nothing, Integer?), CInt(linha.NR_INTEGRACAO_AUTOMATIZADA)),
                .HoraIntegracaoAutomatizadaMercos = If(IsDBNull(linha.HR_INTEGRACAO_AUTOMATIZADA_MERCOS), CType(Nothing, Date?), CDate(linha.HR_INTEGRACAO_AUTOMATIZADA_MERCOS))}
        End Function

        Private Shared Function Texto(valor As Object) As String
            Return If(IsDBNull(valor), Nothing, CStr(valor))
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Negocios.Cadastros

    ''' <summary>Writes a form's log rows (TBL_LOG).</summary>
    Public Class BuscaLogServico
        ''' <summary>
        ''' Each insert opens its own repository from this context's connection string.
        ''' </summary>
        Private ReadOnly _contexto As BancoContexto
        Private ReadOnly _nomeBanco As String

        Public Sub New(contexto As BancoContexto, nomeBanco As String)
            _contexto = contexto
            _nomeBanco = nomeBanco
        End Sub

        ''' <summary>
        ''' mensagem goes to DS_DADOS_ATUAIS, codigoLancamento to CD_CHAVE_TABELA and nomeFormulario
        ''' to DS_NOMEFORM. CD_FORMULARIO is fixed at 0 and DS_FORMULARIO at 'ServerAPP', while the
        ''' field and previous-data columns stay empty. DT_LOG takes the database server's clock.
        ''' </summary>
        Public Sub InserirLog(nomeFormulario As String, nomeTabela As String, codigoUsuario As Integer, codigoLancamento As Integer, mensagem As String)
            Call New RepositorioBase(_contexto.ConnectionString).ExecutarComando(
                "INSERT INTO TBL_LOG (CD_USUARIO, CD_CHAVE_TABELA, CD_FORMULARIO, DS_FORMULARIO, DS_NOMEFORM, DT_LOG, DS_CAMPO, DS_DADOS_ATUAIS, DS_DADOS_ANTERIORES, DS_TABELA) " &
                "VALUES (?, ?, 0, 'ServerAPP', ?, GETDATE(), '', ?, '', ?)", codigoUsuario, codigoLancamento, nomeFormulario, mensagem, nomeTabela)
        End Sub

    End Class

End Namespace

Namespace Mivorio.Empresarial.Negocios.Configuracoes

    Public Class ControleServerAppAtualizacaoServico
        Private ReadOnly _repositorio As RepositorioBase

        Public Sub New(repositorio As RepositorioBase)
            _repositorio = repositorio
        End Sub

        ''' <summary>Sets or clears the request that the running server close itself.</summary>
        Public Sub AtualizarSoliticacaoFechamento(solicitado As Boolean)
            ' There is no WHERE clause, so the flag is written to every row of
            ' TBL_CONFIGURACOES_PADRAO_SISTEMA.
            _repositorio.ExecutarComando("UPDATE TBL_CONFIGURACOES_PADRAO_SISTEMA SET X_FECHAR_SERVER_APP = ?", solicitado)
        End Sub

    End Class

End Namespace

Namespace Mivorio.Empresarial.Negocios.ReformaTributaria

    ''' <summary>The totals of an order's or note's header.</summary>
    Public Class ReformaTributariaServico
        Private ReadOnly _repositorio As RepositorioBase
        Private ReadOnly _contexto As BancoContexto

        Public Sub New(repositorio As RepositorioBase, contexto As BancoContexto)
            _repositorio = repositorio
            _contexto = contexto
        End Sub

        ' The tax reform's totals (IBS and CBS) of the header, from its products and the company's rates.
        Public Sub CalcularTotaisCabecalho(tabela As String, codigo As String, codigoEntidade As String)
            ' Only TBL_PEDIDOS has these totals. The comparison ignores case, so "tbl_pedidos"
            ' passes. codigo must be numeric text, because CInt converts it for the WHERE clause.
            If tabela.ToUpper() <> "TBL_PEDIDOS" Then Throw New ArgumentException("Tabela sem totais da reforma tributária: " & tabela)
            ' Each total is VL_PRODUTOS times the order company's rate, divided by 100 and rounded
            ' to two places. VL_PRODUTOS 1000.00 with AL_IBS 0.1 gives VL_IBS 1.00. A company with
            ' no TBL_EMPRESAS row makes the subquery null, and so the total.
            _repositorio.ExecutarComando("UPDATE TBL_PEDIDOS SET VL_IBS = ROUND(VL_PRODUTOS * (SELECT AL_IBS FROM TBL_EMPRESAS E WHERE E.CD_EMPRESA = TBL_PEDIDOS.CD_EMPRESA) / 100, 2), " &
                                         "VL_CBS = ROUND(VL_PRODUTOS * (SELECT AL_CBS FROM TBL_EMPRESAS E WHERE E.CD_EMPRESA = TBL_PEDIDOS.CD_EMPRESA) / 100, 2) WHERE CD_PEDIDO = ?", CInt(codigo))
        End Sub

    End Class

End Namespace

Namespace Mivorio.Empresarial.Negocios.Danfe

    ''' <summary>Exports the authorised NF-e's stored XML, and the DANFE, to the DANFE folder; each once.</summary>
    Public Class DanfeServico
        Private ReadOnly _repositorio As RepositorioBase
        Private ReadOnly _codigoUsuario As Long
        ''' <summary>
        ''' Supplies the user name and password for the report's database logon.
        ''' </summary>
        Private ReadOnly _conexaoDados As ConexaoDados

        Public Sub New(repositorio As RepositorioBase, codigoUsuario As Long, conexaoDados As ConexaoDados)
            _repositorio = repositorio
            _codigoUsuario = codigoUsuario
            _conexaoDados = conexaoDados
        End Sub

        ''' <summary>
        ''' Writes only the XML of notes that have not been exported yet.
        ''' </summary>
        Public Sub ExportarXmlNFe(servico As DanfeServico)
            Exportar(False)
        End Sub

        ''' <summary>
        ''' Writes the XML of notes still lacking it and the DANFE PDF of notes still lacking one.
        ''' </summary>
        Public Sub ExportarXmlDanfeNFe(servico As DanfeServico)
            Exportar(True)
        End Sub

        Private Sub Exportar(comDanfe As Boolean)
            ' One folder receives both the XML files and the PDF files.
            Dim pasta = _repositorio.BuscarPorQuery(Of String)("SELECT DS_DIRETORIO_GERACAO_ARQUIVOS_DANFE FROM TBL_CONFIGURACOES_PADRAO_SISTEMA ORDER BY CD_ID")
            ' The parameter widens the filter. With comDanfe False, only notes whose XML is
            ' pending come back; with True, so do notes whose XML is out but whose DANFE is not.
            ' ToList loads them all before the first file is written or flag updated.
            Dim notas = _repositorio.BuscarTodosPorQuery("SELECT CD_LANCAMENTO, NR_CHAVE_NFE, IM_XML, X_XML_EXPORTADO, X_DANFE_EXPORTADO FROM TBL_NOTAS_FATURAMENTO " &
                                                         "WHERE CD_STATUS_NFE_RETORNO = 100 AND IM_XML IS NOT NULL AND (X_XML_EXPORTADO = 0 OR (X_DANFE_EXPORTADO = 0 AND ? = 1)) ORDER BY CD_LANCAMENTO", comDanfe).ToList()
            For Each nota In notas
                ' A note returned only for its DANFE skips the XML write here.
                If Not nota.X_XML_EXPORTADO Then
                    ' File names are the access key plus a suffix, and WriteAllBytes replaces any
                    ' file of the same name.
                    IO.File.WriteAllBytes(IO.Path.Combine(pasta, nota.NR_CHAVE_NFE & "-nfe.xml"), nota.IM_XML)
                    ' The flag is set right after each file. A failure later in the loop leaves
                    ' earlier notes marked and the rest for the next run.
                    _repositorio.ExecutarComando("UPDATE TBL_NOTAS_FATURAMENTO SET X_XML_EXPORTADO = 1 WHERE CD_LANCAMENTO = ?", nota.CD_LANCAMENTO)
                End If
                If comDanfe AndAlso Not nota.X_DANFE_EXPORTADO Then
                    ' Each note gets a new report, disposed at End Using, so no selection or
                    ' formula carries over between notes.
                    Using danfe As New ReportDocument
                        danfe.FileName = "DANFE.rpt"
                        danfe.SetDatabaseLogon(_conexaoDados.Usuario, _conexaoDados.Senha)
                        ' The selection formula limits the report to this note's code.
                        danfe.DataDefinition.RecordSelectionFormula = "{TBL_NOTAS_FATURAMENTO.CD_LANCAMENTO} = " & nota.CD_LANCAMENTO
                        ' The key is set as a quoted string literal, so the formula yields it as
                        ' text.
                        danfe.DataDefinition.FormulaFields("Chave").Text = "'" & nota.NR_CHAVE_NFE & "'"
                        danfe.ExportToDisk(ExportFormatType.PortableDocFormat, IO.Path.Combine(pasta, nota.NR_CHAVE_NFE & "-danfe.pdf"))
                    End Using
                    ' The note is marked only after ExportToDisk has returned.
                    _repositorio.ExecutarComando("UPDATE TBL_NOTAS_FATURAMENTO SET X_DANFE_EXPORTADO = 1 WHERE CD_LANCAMENTO = ?", nota.CD_LANCAMENTO)
                End If
            Next
        End Sub

    End Class

End Namespace

Namespace Mivorio.Empresarial.Negocios.Cte

    ''' <summary>Exports the authorised CT-e's stored XML to the CT-e folder; each once.</summary>
    Public Class ExportarXmlCteServico
        Private ReadOnly _conexao As ADODB.Connection

        Public Sub New(conexao As ADODB.Connection)
            _conexao = conexao
        End Sub

        ''' <summary>
        ''' All three single-argument methods run the same export, and none of them reads the
        ''' argument.
        ''' </summary>
        Public Sub ExportarXmlCte(servico As ExportarXmlCteServico)
            Exportar()
        End Sub

        Public Sub ExportarXmlCteAutorizada(servico As ExportarXmlCteServico)
            Exportar()
        End Sub

        Public Sub ExportarXmlCteAutorizadas(servico As ExportarXmlCteServico)
            Exportar()
        End Sub

        ''' <summary>
        ''' NF-e XML and DANFE export runs first; if it throws, the CT-e export is not reached.
        ''' </summary>
        Public Sub ExportarXmlEDanfeCteAutorizadas(servico As ExportarXmlCteServico, danfeServico As Danfe.DanfeServico)
            danfeServico.ExportarXmlDanfeNFe(danfeServico)
            Exportar()
        End Sub

        Private Sub Exportar()
            Dim repositorio = RepositorioBaseEmpresarial.ObterInstancia()
            ' Uses its own folder setting, separate from the NF-e one.
            Dim pasta = repositorio.BuscarPorQuery(Of String)("SELECT DS_DIRETORIO_PADRAO_EXPORTACAO_XML FROM TBL_CTE_CONFIGURACOES ORDER BY CD_ID")
            ' Takes only CT-e rows with status 100, stored XML and no export flag. ToList reads
            ' them all before the first update.
            For Each conhecimento In repositorio.BuscarTodosPorQuery("SELECT CD_CTE, NR_CHAVE_CTE, IM_XML FROM TBL_CTE WHERE CD_STATUS = 100 AND IM_XML IS NOT NULL AND X_XML_EXPORTADO = 0 ORDER BY CD_CTE").ToList()
                ' The file is named <key>-cte.xml and replaces an existing file of the same name.
                IO.File.WriteAllBytes(IO.Path.Combine(pasta, conhecimento.NR_CHAVE_CTE & "-cte.xml"), conhecimento.IM_XML)
                ' Rows are flagged one at a time, so an interrupted run resumes with the rows not
                ' yet flagged.
                repositorio.ExecutarComando("UPDATE TBL_CTE SET X_XML_EXPORTADO = 1 WHERE CD_CTE = ?", conhecimento.CD_CTE)
            Next
        End Sub

    End Class

End Namespace

Namespace Mivorio.Empresarial.Negocios.ServerApp

    ''' <summary>
    ''' Registers this installation with the BI connector service (TBL_CONFIGURACOES_SERVER_APP.DS_URL_BI)
    ''' and sends it the ERP's data sets: sales, stock and orders, one POST of JSON each.
    ''' </summary>
    Public Class EmpBIConnectorServico
        Private ReadOnly _repositorio As RepositorioBase
        Private ReadOnly _codigoIdLicenca As Integer
        Private ReadOnly _idMivorio As Integer
        Private ReadOnly _versao As String

        ''' <summary>
        ''' Each key is both the data set's name and the last segment of its upload path,
        ''' dados/&lt;key&gt;. Each value is the query whose aliased columns make up the rows sent.
        ''' </summary>
        Private Shared ReadOnly ConjuntosDados As New Dictionary(Of String, String) From {
            {"vendas", "SELECT N.CD_LANCAMENTO AS nota, N.CD_EMPRESA AS empresa, N.CD_FILIAL AS filial, N.DT_EMISSAO AS emissao, I.CD_MATERIAL AS material, I.NR_QUANTIDADE AS quantidade " &
                       "FROM TBL_NOTAS_FATURAMENTO N JOIN TBL_NOTAS_FATURAMENTO_ITENS I ON I.CD_LANCAMENTO = N.CD_LANCAMENTO WHERE N.DT_CANCELAMENTO IS NULL ORDER BY N.CD_LANCAMENTO, I.CD_ID"},
            {"estoque", "SELECT CD_EMPRESA AS empresa, CD_FILIAL AS filial, CD_MATERIAL AS material, NR_ESTOQUE_DISPONIVEL AS quantidade FROM TBL_MATERIAIS_ESTOQUE ORDER BY CD_EMPRESA, CD_FILIAL, CD_MATERIAL"},
            {"pedidos", "SELECT CD_PEDIDO AS pedido, CD_EMPRESA AS empresa, CD_ENTIDADE AS cliente, DT_PEDIDO AS data, VL_TOTAL AS total FROM TBL_PEDIDOS ORDER BY CD_PEDIDO"}}

        Public Sub New(repositorio As RepositorioBase, codigoIdLicenca As Integer, idMivorio As Integer, versao As String)
            _repositorio = repositorio
            _codigoIdLicenca = codigoIdLicenca
            _idMivorio = idMivorio
            _versao = versao
        End Sub

        ''' <summary>
        ''' DS_URL_BI is read on every call and its trailing slashes are stripped before appending.
        ''' A base stored with or without a final slash therefore gets exactly one slash before bi/.
        ''' </summary>
        Private Function Endereco(caminho As String) As String
            Return CStr(_repositorio.BuscarPorQuery(Of String)("SELECT DS_URL_BI FROM TBL_CONFIGURACOES_SERVER_APP ORDER BY CD_ID")).TrimEnd("/"c) & "/bi/" & caminho
        End Function

        ''' <summary>
        ''' WebClient's UploadString without a method sends a POST, and JavaScriptSerializer turns a
        ''' dictionary into a JSON object. An HTTP error status surfaces as a WebException from the
        ''' await. Using keeps the client alive until the upload finishes.
        ''' </summary>
        Private Shared Async Function EnviarAsync(endereco As String, conteudo As Object) As Task
            Using web As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
                web.Headers(Net.HttpRequestHeader.ContentType) = "application/json"
                Await web.UploadStringTaskAsync(endereco, New Web.Script.Serialization.JavaScriptSerializer().Serialize(conteudo))
            End Using
        End Function

        ''' <summary>True once the BI service took this installation's registration.</summary>
        Public Async Function InicializacaoAsync() As Task(Of Boolean)
            ' Sends the licence, installation and version as one JSON object to bi/registro.
            Await EnviarAsync(Endereco("registro"), New Dictionary(Of String, Object) From {{"licenca", _codigoIdLicenca}, {"instalacao", _idMivorio}, {"versao", _versao}})
            ' Reached only if the upload did not throw; a failure surfaces as an exception, never
            ' as False.
            Return True
        End Function

        Public Async Function IniciarExtracaoAsync() As Task
            ' The sets are sent one after another, and a failing upload stops the ones after it.
            For Each conjunto In ConjuntosDados
                ' Each set is read whole into memory before its upload, and every row is cast to
                ' LinhaConsulta and sent as its Valores.
                Dim linhas = _repositorio.BuscarTodosPorQuery(conjunto.Value).Select(Function(linha) CType(linha, LinhaConsulta).Valores).ToList()
                ' Each body carries the licence code alongside the rows, so the receiving side can
                ' attribute them.
                Await EnviarAsync(Endereco("dados/" & conjunto.Key), New Dictionary(Of String, Object) From {{"licenca", _codigoIdLicenca}, {"linhas", linhas}})
            Next
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Negocios.BancoDados

    Public Class AjustesBancoDadosServico
        Private ReadOnly _repositorio As RepositorioBase

        Public Sub New(repositorio As RepositorioBase)
            _repositorio = repositorio
        End Sub

        ' Resets the identities that jump ahead after a server restart.
        Public Sub ExecutarAjustesAutomaticos()
            _repositorio.ExecutarComando("EXEC RESETORDERIDENTITYAFTERRESTART")
        End Sub

    End Class

    ''' <summary>Backs the database up into the configured folder.</summary>
    Public Class BackupBancoDadosServico
        Private ReadOnly _repositorio As RepositorioBase

        Public Sub New(repositorio As RepositorioBase)
            _repositorio = repositorio
        End Sub

        ' Backs the database up into DS_DIRETORIO_BACKUP as <database>_<date and time>.bak.
        Public Sub RealizarBackupAutomatico()
            ' The folder is a path as the database server sees it, because BACKUP DATABASE TO DISK
            ' writes to the server's file system.
            Dim pasta = _repositorio.BuscarPorQuery(Of String)("SELECT DS_DIRETORIO_BACKUP FROM TBL_CONFIGURACOES_PADRAO_SISTEMA ORDER BY CD_ID")
            ' Nothing is attempted without a folder.
            If String.IsNullOrWhiteSpace(pasta) Then Throw New InvalidOperationException("Diretório de backup não configurado.")
            ' DB_NAME() gives the database this connection is using, so that database is the one
            ' backed up.
            Dim banco = _repositorio.BuscarPorQuery(Of String)("SELECT DB_NAME()")
            ' The yyyyMMdd_HHmmss stamp sorts backups by time and changes every second. Two
            ' backups started in the same second would get the same name.
            Dim arquivo = IO.Path.Combine(pasta, banco & "_" & Format(Now, "yyyyMMdd_HHmmss") & ".bak")
            _repositorio.ExecutarComando("BACKUP DATABASE ? TO DISK = ?", banco, arquivo)
        End Sub

    End Class

End Namespace

Namespace Mivorio.Empresarial.Negocios.Financeiro

    ''' <summary>
    ''' The day's quotes of the currencies the ERP registers (TBL_MOEDAS), from the quotes service at
    ''' DS_URL_COTACOES, and the currencies updated with them.
    ''' </summary>
    Public Class CotacaoMoedaServico
        Private ReadOnly _repositorio As RepositorioBase

        Public Sub New(repositorio As RepositorioBase)
            _repositorio = repositorio
        End Sub

        ''' <summary>
        ''' Returns the service's JSON object as a dictionary, keyed exactly as the service sends
        ''' it. Values keep the types JavaScriptSerializer gives to numbers.
        ''' </summary>
        Public Async Function BuscarCotacoesAsync() As Task(Of Dictionary(Of String, Object))
            ' Trailing slashes are stripped before /cotacoes/ is appended, so the base may be
            ' stored either way.
            Dim endereco = CStr(_repositorio.BuscarPorQuery(Of String)("SELECT DS_URL_COTACOES FROM TBL_CONFIGURACOES_PADRAO_SISTEMA ORDER BY CD_ID")).TrimEnd("/"c) & "/cotacoes/"
            Using web As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
                Return New Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(Await web.DownloadStringTaskAsync(endereco))
            End Using
        End Function

        ''' <summary>
        ''' Currencies missing from cotacoes keep their previous quote and date.
        ''' </summary>
        Public Sub AtualizarMoedas(cotacoes As Dictionary(Of String, Object))
            For Each moeda In _repositorio.BuscarTodosPorQuery(Of String)("SELECT DS_SIGLA FROM TBL_MOEDAS ORDER BY CD_MOEDA").ToList()
                Dim cotacao As Object = Nothing
                ' The lookup uses the upper-cased code, and the deserialized dictionary compares
                ' keys case-sensitively, so the service's keys must be upper case. A row "usd" is
                ' matched by the key "USD", while the UPDATE still filters on the stored "usd".
                If cotacoes.TryGetValue(moeda.ToUpper(), cotacao) Then
                    ' CDec converts whatever numeric type the serializer produced. DT_COTACAO
                    ' takes today's date from the application machine, not from the database.
                    _repositorio.ExecutarComando("UPDATE TBL_MOEDAS SET VL_COTACAO = ?, DT_COTACAO = ? WHERE DS_SIGLA = ?", CDec(cotacao), Today, moeda)
                End If
            Next
        End Sub

    End Class

End Namespace
