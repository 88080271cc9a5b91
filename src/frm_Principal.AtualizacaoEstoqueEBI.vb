' Keeps stock figures up to date and runs a periodic BI extraction. Atualiza_Estoque lets only one
' run happen at a time. Each run first reposts stock for cancelled notes, then runs the
' recalculation orchestrator in a retry loop, then runs the audit routines on one ADODB connection
' that it opens and closes itself. Retry and audit timing rely on form fields that keep their
' values between runs (Nr_Tentativas, Executou, X_Conferir_Estoque). The BI timer builds its
' service on first use and turns itself back on after every tick, whether the tick succeeds or
' fails.
Imports System.Drawing.Printing
Imports System.ServiceProcess
Imports ADODB
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports nMivorio.Utils.Base64Criptografia
Imports System.Web.Services
Imports nMivorio.Utils.Xml
Imports Mivorio.Empresarial.DBO
Imports Mivorio.Empresarial.Negocios
Imports Mivorio.Empresarial.Entities
Imports Mivorio.Empresarial.Entities.Arquivo
Imports Mivorio.Empresarial.Utilitarios
Imports Mivorio.Empresarial.Repositorio
Imports Mivorio.Empresarial.Negocios.ServerApp
Imports Mivorio.Empresarial.Negocios.NFSe
Imports Mivorio.Empresarial.Entities.Arquivo.Efd.Bloco_C
Imports Mivorio.Empresarial.Entities.AcessoJson
Imports Mivorio.Empresarial.Entities.Cte
Imports Mivorio.Empresarial.Entities.NotaFiscal.Exportacao
Imports nMivorio.Tools.Arquivo
Imports Mivorio.Empresarial.Negocios.EmailAnexoEstoques
Imports Mivorio.Empresarial.Negocios.ValidacaoNotas
Imports Mivorio.Empresarial.Negocios.ServerApp.RecalculoEstoque
Imports Mivorio.Empresarial.Bibliotecas
Imports Mivorio.Empresarial.Negocios.Estoque.Recalculo
Imports Mivorio.Empresarial.Entities.Estoque.RecalculoEstoque
Imports Mivorio.Empresarial.Negocios.Estoque

Partial Public Class frm_Principal
    Inherits Form


    Private Async Function Atualiza_Estoque() As Task

        ' WaitAsync(0) returns False at once if another run holds the semaphore, so overlapping
        ' calls are dropped, not queued. The exit sits before the Try, so a skipped call never
        ' releases a slot it did not take.
        If (Await _semaforoEstoque.WaitAsync(0)) = False Then Exit Function

        Dim cn As New ADODB.Connection

        ' Client-side cursors and 240-second timeouts apply to every audit routine that receives
        ' this connection.
        cn.ConnectionTimeout = 240
        cn.CommandTimeout = 240
        cn.CursorLocation = CursorLocationEnum.adUseClient
        cn.ConnectionString = ConexaoBd.CnBanco.ConnectionString

        Try

            cn.Open()

            MudarLabelProcesso("")
            Application.DoEvents()

            ' Retry counters start at zero on every run, so the six-attempt limit below applies
            ' per run.
            X_Reprocessar = False
            Nr_Tentativas = 0
            Nr_Tentativas_Total = 0

            Try

                Dim repositorio = RepositorioBaseEmpresarial.ObterInstancia

                Dim comandoSqlNotasCanceladas = RetornarComandoSqlNotasEmitidasCanceladas()

                Dim notasCanceladas = repositorio.BuscarTodosPorQuery(comandoSqlNotasCanceladas)

                ' Only notes whose cancellation date equals their emission date are reposted; all
                ' other cancelled notes are left alone.
                Dim notasCanceladasMesmoMes = notasCanceladas.Where(Function(x) x.DataEmissaoCancelamento = x.DataEmissaoNota)

                ' Where never returns Nothing, so the test rests on Count. Count enumerates the
                ' query once, and the For Each enumerates it again.
                If notasCanceladasMesmoMes IsNot Nothing _
                        AndAlso notasCanceladasMesmoMes.Count > 0 Then

                    For Each notaFiscalCancelada In notasCanceladasMesmoMes

                        ' Operation code 2 passes 43 to the procedure and code 1 passes 2. Any
                        ' other code gets no PROCEDURE_CALCULA_ESTOQUE call but still reaches the
                        ' lot and warehouse steps.
                        If notaFiscalCancelada.CodigoOperacao = 2 Then

                            ' Values are placed straight into the SQL text. The date is sent as
                            ' yyMMdd, so 15 March 2024 becomes '240315'.
                            repositorio.ExecutarComando($"EXEC PROCEDURE_CALCULA_ESTOQUE {notaFiscalCancelada.CodigoEmpresa}, 43, {notaFiscalCancelada.CodigoNota}, {notaFiscalCancelada.CodigoIdItem}, '{Format(notaFiscalCancelada.DataEmissaoNota, "yyMMdd")}', {notaFiscalCancelada.CodigoFilial}, {notaFiscalCancelada.CodigoMaterial}")

                        End If

                        If notaFiscalCancelada.CodigoOperacao = 1 Then

                            repositorio.ExecutarComando($"EXEC PROCEDURE_CALCULA_ESTOQUE {notaFiscalCancelada.CodigoEmpresa}, 2, {notaFiscalCancelada.CodigoNota}, {notaFiscalCancelada.CodigoIdItem}, '{Format(notaFiscalCancelada.DataEmissaoNota, "yyMMdd")}', {notaFiscalCancelada.CodigoFilial}, {notaFiscalCancelada.CodigoMaterial}")

                        End If

                        ' Lot and warehouse recalculation run only when those codes are numeric,
                        ' so empty or non-numeric codes are skipped.
                        If IsNumeric(notaFiscalCancelada.CodigoLote) Then

                            repositorio.ExecutarComando($"EXEC SP_CALCULA_ESTOQUE_LOTES {notaFiscalCancelada.CodigoLote}, {notaFiscalCancelada.CodigoMaterial}")

                        End If

                        If IsNumeric(notaFiscalCancelada.CodigoAlmoxarifado) Then

                            repositorio.ExecutarComando($"EXEC SP_CALCULA_ESTOQUE_ALMOXARIFADO {notaFiscalCancelada.CodigoAlmoxarifado}, {notaFiscalCancelada.CodigoMaterial}")

                        End If

                    Next

                End If

                Dim comandoSqlNotasFaturamentoCanceladas = RetornarComandoSqlNotasFaturamentoCanceladas()

                Dim notasFaturamentoCanceladas = repositorio.BuscarTodosPorQuery(comandoSqlNotasFaturamentoCanceladas)

                Dim notasFaturamentoCanceladasMesmoMes = notasFaturamentoCanceladas.Where(Function(x) x.DataEmissaoCancelamento = x.DataEmissaoNota)

                If notasFaturamentoCanceladasMesmoMes IsNot Nothing _
                        AndAlso notasFaturamentoCanceladasMesmoMes.Count > 0 Then

                    For Each notaFiscalCancelada In notasFaturamentoCanceladasMesmoMes

                        ' Billing notes always pass 41, whatever their operation code.
                        repositorio.ExecutarComando($"EXEC PROCEDURE_CALCULA_ESTOQUE {notaFiscalCancelada.CodigoEmpresa}, 41, {notaFiscalCancelada.CodigoNota}, {notaFiscalCancelada.CodigoIdItem}, '{Format(notaFiscalCancelada.DataEmissaoNota, "yyMMdd")}', {notaFiscalCancelada.CodigoFilial}, {notaFiscalCancelada.CodigoMaterial}")

                        If IsNumeric(notaFiscalCancelada.CodigoLote) Then

                            repositorio.ExecutarComando($"EXEC SP_CALCULA_ESTOQUE_LOTES {notaFiscalCancelada.CodigoLote}, {notaFiscalCancelada.CodigoMaterial}")

                        End If

                        If IsNumeric(notaFiscalCancelada.CodigoAlmoxarifado) Then

                            repositorio.ExecutarComando($"EXEC SP_CALCULA_ESTOQUE_ALMOXARIFADO {notaFiscalCancelada.CodigoAlmoxarifado}, {notaFiscalCancelada.CodigoMaterial}")

                        End If

                    Next

                End If

            Catch ex As Exception
                ' A failure here is reported but does not stop the recalculation loop below.
                Trata_Erros(ex.Message)
            End Try

            ' On success the loop runs once. Each failure raises Nr_Tentativas, and the loop stops
            ' once it passes 5, so there are at most six attempts.
            While True

                Try

                    Dim progresso = CriarProgresso()

                    MudarLabeMenu("AGUARDE... PESQUISANDO FILA DE ESTOQUE.")
                    Application.DoEvents()


                    Await _recalculoEstoqueOrquestradorServico.ExecutarRecalculoEstoqueServerAppAsync(progresso)


                    MudarLabeMenu("RECÁLCULO CONCLUÍDO.")


                    MudarLabelProcesso("CONCLUÍDO.")
                    MudarLabelProduto(String.Empty)

                    Application.DoEvents()

                    ' All audit work is skipped while X_Estoque_Importacao_Dados is True.
                    If X_Estoque_Importacao_Dados = False Then


                        ' The Kardex check runs only during the configured hour and only while
                        ' X_Conferir_Estoque is True. Any other hour sets the flag again for the
                        ' next time.
                        If Hour(CDate(TimeString)) = Nr_Hora_Executar_Auditoria Then

                            If X_Conferir_Estoque = True Then Verifica_Estoque_Kardex(cn)

                        Else
                            X_Conferir_Estoque = True

                        End If


                        ' The validations run during minute 1 of an hour. Executou stops them
                        ' repeating when several runs fall in that same minute, and it is cleared
                        ' in any other minute, so they run at most once per hour.
                        If DateTime.Now.Minute = 1 Then

                            If Executou = False Then

                                Validar_Notas_Compra_Kardex(cn)

                                Validar_Notas_Nota_Faturamento(cn)

                                Validar_Notas_Outras_Notas(cn)

                                Validar_PDV(cn)

                                Auditar_Registros_Origem(cn)

                                Executou = True

                            End If

                        Else

                            Executou = False

                        End If

                        MudarLabelProcesso("8 - AUDITORIA")

                        Application.DoEvents()

                        ' These null checks run on every run that reaches this point, not only at
                        ' scheduled times.
                        Verifica_Nulos_Fora_Fila_Anteriores(cn)

                        VerificarNulosKardex(cn)

                    End If


                    MudarLabeMenu("Pronto.")
                    MudarLabelProduto("Pronto.")
                    MudarLabelProcesso("")
                    Application.DoEvents()

                    MudarValorProgressBar(0)

                    Exit While

                Catch erro As Exception

                    X_Reprocessar = True
                    Nr_Tentativas += 1
                    Nr_Tentativas_Total += 1
                    ' This blocks the calling thread for one second before the next attempt.
                    Threading.Thread.Sleep(1000)
                    tim_Atualizacao.Enabled = True

                    ' Single quotes are removed from the message so it cannot break the literal in
                    ' the INSERT text.
                    cn.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Pesquisa Estoque', '" & Replace(erro.Message, "'", "") & " - Natureza do Evento: " & NameOf(Atualiza_Estoque) & "','')")
                    MudarLabeMenu("Ocorreu Erro. Verifique o Arquivo de Log. " & erro.Message)

                    If Nr_Tentativas > 5 Then
                        Exit While
                    End If

                End Try

            End While

        Finally

            ' If Open failed, the connection is not open, so Close is skipped.
            If cn.State = ObjectStateEnum.adStateOpen Then cn.Close()

            _semaforoEstoque.Release()

        End Try

    End Function

    Private Async Sub timEmpBIConnector_TickAsync(sender As Object, e As EventArgs) Handles timEmpBIConnector.Tick

        ' This value is passed to HabilitarBI whenever the timer is turned back on.
        Dim timerMinutos As Integer = 15

        Try

            ' Without a license id nothing is done, and the timer state is left as it is.
            If CodigoIdLicenca = 0 Then Exit Sub

            ' The service is built once and kept in the field. CInt throws if the decrypted id is
            ' not numeric; the field then stays Nothing, so the next tick tries again.
            If _empBIConnectorServico Is Nothing Then

                Dim cript As New Cryptografia

                _empBIConnectorServico = New EmpBIConnectorServico(
                                            RepositorioBaseEmpresarial.ObterInstancia,
                                            CodigoIdLicenca,
                                            CInt(cript.clsCrypto(Nr_Id_Mivorio, False)),
                                            lbl_Versao.Text)

            End If

            ' The timer is turned off while work is running, so a slow extraction cannot overlap
            ' the next tick.
            HabilitarBI(False, 1)


            ' Extraction runs only when initialization reports success.
            Dim inicializacaoConcluida As Boolean = Await _empBIConnectorServico.InicializacaoAsync()

            If inicializacaoConcluida = True Then

                Await _empBIConnectorServico.IniciarExtracaoAsync()

            End If

            HabilitarBI(True, timerMinutos)

        Catch ex As Exception

            Dim mensagemErro = ex.Message

            ' A socket error two levels down replaces the outer message, since that is the
            ' underlying network failure.
            If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then

                Dim excecaoInterna = ex.InnerException.InnerException

                If TypeOf excecaoInterna Is Net.Sockets.SocketException Then

                    mensagemErro = excecaoInterna.Message

                End If

            End If


            ' This check comes after the socket check, so a cancelled task always logs the timeout
            ' text.
            If TypeOf ex Is Threading.Tasks.TaskCanceledException Then

                mensagemErro = $"BI finalizado por timeout {ex.Message}"

            End If


            ' The dev log gets the message only; GravarLog also records the stack trace.
            UtilitarioLogger.GerarLogDev($"timEmpBIConnector_TickAsync -> {mensagemErro}")
            GravarLog($"timEmpBIConnector_TickAsync -> {mensagemErro} | StackTrace: {ex.StackTrace}")

            ' The timer is turned back on here too, so one failure does not stop later ticks.
            HabilitarBI(True, timerMinutos)

        End Try

    End Sub


End Class
