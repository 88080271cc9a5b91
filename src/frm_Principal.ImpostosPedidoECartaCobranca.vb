' Computes taxes for orders that a processing service reports as pending, then tells that service
' which order codes succeeded and which did not. A separate timer tick starts the automatic
' collection-letter run. CalcularImpostosPedidosApiEmpresarial fetches the pending orders and
' hands them to CalcularImpostosPedidoApiEmpresarial, which returns the codes it finished. It then
' sends those codes back together with every fetched code not among them. Failures are written to
' the database log and shown on the menu label rather than rethrown.
Imports Mivorio.FUNCOES
Imports Mivorio.CONTROLES
Imports Mivorio.DBX
Imports Mivorio.Empresarial
Imports Mivorio.Empresarial.DBO
Imports Mivorio.Empresarial.Extensions
Imports Mivorio.Empresarial.Negocios.Dtos
Imports nMivorio.Utils
Imports nMivorio.Utils.Extensions
Imports nMivorio.Tools
Imports Newtonsoft.Json.Linq
Imports NFe = CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.CrystalReports.Engine.ReportDocument
Imports CrystalDecisions.Web
Imports System.Net.Mail
Imports System.Linq
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json
Imports System.Net.Http
Imports Mivorio.Empresarial.Negocios.Danfe
Imports Mivorio.Empresarial.Bibliotecas.Zip
Imports Mivorio.Empresarial.Negocios.Cte
Imports Mivorio.Empresarial.Negocios.Servicos.Interfaces


Partial Public Class frm_Principal
    Inherits System.Windows.Forms.Form

    Private Async Function CalcularImpostosPedidosApiEmpresarial() As Task
        Try

            Dim resposta = Await _processamentoPedidosApiEmpresarialServico.ObterPedidosCalculoImpostoAsync()
            Dim listaPedidosDto = resposta.Dados
            ' An empty list ends the cycle before any items are fetched or any status update is
            ' sent.
            If Not listaPedidosDto.Any() Then
                Return
            End If

            Dim pedidosProcessados = Await CalcularImpostosPedidoApiEmpresarial(listaPedidosDto)
            ' Example: fetched codes 10, 11 and 12, where 11 fails every attempt, give processed
            ' [10, 12] and unprocessed [11].
            Dim pedidosNaoProcessados = listaPedidosDto.Where(Function(x) Not pedidosProcessados.Contains(x.CodigoPedido)).Select(Function(y) y.CodigoPedido).ToList()

            Await _processamentoPedidosApiEmpresarialServico.AtualizarPedidosAsync(pedidosProcessados, pedidosNaoProcessados)

        Catch ex As Exception
            InserirLogErroBanco("Server App - Impostos Pedido API Empresarial", "NULL", ex, NameOf(CalcularImpostosPedidosApiEmpresarial))
            MudarLabeMenu($"Ocorreu Erro. Verifique o Arquivo de Log. {ex.Message}")
        End Try
    End Function

    Private Async Function CalcularImpostosPedidoApiEmpresarial(listaPedidosDto As List(Of ObterPedidosCalculoImpostoRetornoDto)) As Task(Of List(Of Integer))
        Dim processados As New List(Of Integer)
        Dim quantidadeTentativas = 5

        Dim repositorioBase = RepositorioBaseEmpresarial.ObterInstancia
        Dim reformaTributariaServico As New Negocios.ReformaTributaria.ReformaTributariaServico(repositorioBase, _InstanciaBancoContexto)

        ' Items for all orders are loaded in one request and then filtered per order inside the
        ' loop.
        Dim resposta = Await _novoPedidoServico.ObterItensPedidosAsync(listaPedidosDto.ConvertAll(Function(x) x.CodigoPedido))
        Dim pedidosItensCompleto = resposta.Dados

        Dim tentativa As Integer
        For Each pedidoDto In listaPedidosDto
            ' Each order gets up to five attempts; a successful attempt records its code and
            ' leaves the retry loop.
            For tentativa = 1 To quantidadeTentativas
                Try
                    Dim pedidosItens = pedidosItensCompleto.Where(Function(x) x.CodigoPedido = pedidoDto.CodigoPedido).ToList()
                    ' The steps run in this order: item taxes, service tax bases, cost
                    ' apportionment, order totals, then header totals. A failure at any step
                    ' restarts the next attempt from item taxes.
                    CalcularImpostosItemPedidoApiEmpresarial(repositorioBase, pedidoDto, pedidosItens)
                    GerarBaseCalculoImpostosServicos(pedidoDto.CodigoPedido)

                    repositorioBase.ExecutarComando($"EXEC SP_RATEIO_CUSTO_PEDIDOS {pedidoDto.CodigoPedido}")
                    repositorioBase.ExecutarComando($"EXEC SP_TOTAL_PEDIDOS {pedidoDto.CodigoPedido}")

                    reformaTributariaServico.CalcularTotaisCabecalho("TBL_PEDIDOS", CStr(pedidoDto.CodigoPedido), CStr(pedidoDto.CodigoEntidade))

                    processados.Add(pedidoDto.CodigoPedido)
                    Exit For
                Catch ex As Exception
                    InserirLogErroBanco("Server App - Impostos Pedido API Empresarial", CStr(pedidoDto.CodigoPedido), ex, NameOf(CalcularImpostosPedidoApiEmpresarial))
                    MudarLabeMenu($"Ocorreu Erro. Verifique o Arquivo de Log. {ex.Message}")
                    ' After the fifth failure the order is left out of processados, so the caller
                    ' reports it as unprocessed.
                    If tentativa = quantidadeTentativas Then
                        Exit For
                    End If

                    ' Suspende por um segundo em caso de erro
                    Threading.Thread.Sleep(1000)
                End Try
            Next

        Next

        Return processados
    End Function

    Private Async Sub timCartaCobrancaAutomatica_Tick(sender As Object, e As EventArgs) Handles timCartaCobrancaAutomatica.Tick

        ' The tick returns early when _diaAtual equals today's day of month. It also returns early
        ' when an earlier run is neither finished nor canceled. A faulted task counts as
        ' completed, so it does not block a new run.
        If _diaAtual = Date.Now.Day() OrElse (_processoCartaCobranca IsNot Nothing AndAlso (Not _processoCartaCobranca.IsCompleted) AndAlso (Not _processoCartaCobranca.IsCanceled)) Then
            Return
        End If

        ' The run executes on a thread-pool thread. The task is kept so that later ticks can see a
        ' run is still in progress.
        _processoCartaCobranca = Task.Run(AddressOf RunAutomaticCollectionLetter)

        ' _diaAtual takes the run's result, and later ticks compare it with today's day of month.
        ' A failed run is logged and leaves _diaAtual as it was.
        Try
            _diaAtual = Await _processoCartaCobranca
        Catch ex As Exception
            InserirLogErroBanco("Server App - Carta Cobrança Automática", "NULL", ex, NameOf(timCartaCobrancaAutomatica_Tick))
        End Try

    End Sub

End Class
