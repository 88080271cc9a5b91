' Loads the server app's settings from TBL_CONFIGURACOES_SERVER_APP into timers and shared
' variables, recalculates stock for every movement document dated today or later, and starts the
' automatic background routines. The database work runs over the shared ADODB connection CnBanco,
' or over a connection passed in, and reports progress through the form's label and progress-bar
' helpers. Carrega_Configuracoes must run while CnBanco is open, and Fecha_Link closes it. The
' adjustment, backup, BASF and Accera routines each start a Task and chain a Mark* call that runs
' once the task ends, whatever its outcome.
Imports System.Management
Imports ADODB
Imports nMivorio.Utils.Criptografia
Imports nServerApp.Funcoes
Imports nServerApp.Logs
Imports nServerApp.Variaveis
Imports nMivorio.ServicosBancarios
Imports Mivorio.Empresarial.BD.Dto
Imports Mivorio.Empresarial.Negocios.BancoDados
Imports Mivorio.Empresarial.Negocios.Integracoes.BASF
Imports Mivorio.Empresarial.Entities
Imports System.Data.SqlClient
Imports Mivorio.Empresarial.Bibliotecas.Comuns
Imports System.Threading
Imports System.Threading.Tasks
Imports Mivorio.Empresarial.IntegracaoTributario.ReceitaFederal
Imports Mivorio.Empresarial.Repositorio
Imports Mivorio.Empresarial.DBO
Imports nMivorio.IntegradorAccera
Imports Mivorio.Empresasial.Negocios.Comuns
Imports Mivorio.Empresaria.DBO
Imports nMivorio.ServicosBancarios.ServicoLicenca.Dto
Imports System.Web.Script.Serialization
Imports Mercos.Mobile.Api.Client.ApiCallers.Clientes
Imports Mercos.Mobile.Api.Client.Modelo
Imports Mercos.Mobile.Api.Client.ApiCallers.Base
Imports Mercos.Mobile.Api.Client.Shared
Imports nServerApp.Negocios.Mercos
Imports System.Reflection
Imports Mivorio.Empresarial.Entities.DTOs
Imports System.Windows.Forms
Imports NFe.Business
Imports NFe.Services
Imports Mivorio.Empresarial.Bibliotecas

Partial Public Class frm_Principal
    Inherits Form

    ''' <summary>
    ''' Reads three settings by reopening one client-side recordset with three queries, using only
    ''' the first row each time. A missing row or a non-positive value shows a message box but does
    ''' not stop the later reads; an exception skips every step after it and only updates the label
    ''' and the log.
    ''' </summary>
    Private Sub Carrega_Configuracoes()

        Try

            MudarLabeMenu("Aguarde... Carregando Configurações.")

            Dim Sql As String

            MudarLabeMenu("Aguarde...")

            'TIMER de Cancelamento da Licença
            tLicenca.Interval = 1800000
            tLicenca.Enabled = True

            Dim rs As New Recordset

            With rs
                .ActiveConnection = CnBanco
                ' A client-side cursor gives a real RecordCount, which the checks below need;
                ' server-side cursors can report -1.
                .CursorLocation = CursorLocationEnum.adUseClient

                Sql = "SELECT NR_SEGUNDOS FROM DBO.TBL_CONFIGURACOES_SERVER_APP"
                .Open(Sql, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

                Sql = String.Empty

                If .RecordCount > 0 Then
                    ' Only a positive value starts the refresh timer, for example NR_SEGUNDOS = 45
                    ' gives an Interval of 45000 ms. Zero or a negative value leaves the timer as
                    ' it was.
                    If .Fields("NR_SEGUNDOS").Value > 0 Then
                        tim_Atualizacao.Interval = CInt(.Fields("NR_SEGUNDOS").Value * 1000) 'Atualizacao do banco a cada determinado tempo
                        tim_Atualizacao.Enabled = True
                    Else : MsgBox("Número de Segundos do Server APP não Informado TABELA: TBL_CONFIGURACOES_SERVER_APP", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                    End If
                Else : MsgBox("Configurações do Server APP não encontrada.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                End If

                ' The recordset must be closed before Open is called again with the next query,
                ' because ADO does not reopen an open recordset.
                .Close()

                Sql = "SELECT CD_METODO_CAL_CUSTO_MEDIO FROM DBO.TBL_CONFIGURACOES_SERVER_APP"
                .Open(Sql, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

                Sql = String.Empty

                If .RecordCount > 0 Then
                    ' Only a positive method code is kept in Cd_CalcCustoMedio, and otherwise the
                    ' previous value stays.
                    If .Fields("CD_METODO_CAL_CUSTO_MEDIO").Value > 0 Then
                        Cd_CalcCustoMedio = CLng(.Fields("CD_METODO_CAL_CUSTO_MEDIO").Value)
                    Else : MsgBox("Modelo de Cálculo de Custo Inválido.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                    End If
                Else : MsgBox("Configurações do Método do Cálculo de Custo no Server APP não Localizada.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                End If

                .Close()

                Sql = "SELECT X_MATERIAL_ESTOQUE_AUDITADO, DT_MATERIAL_ESTOQUE_AUDITADO FROM DBO.TBL_CONFIGURACOES_SERVER_APP"
                .Open(Sql, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

                Sql = String.Empty

                If .RecordCount > 0 Then
                    ' A DBNull flag makes CInt throw, so control jumps to the Catch and the
                    ' recordset is never closed here.
                    X_Material_Estoque_Auditado = CInt(.Fields("X_MATERIAL_ESTOQUE_AUDITADO").Value)
                    ' When the audit date is null, the fixed literal "2014-12-31" is converted
                    ' with CDate and used instead.
                    Dt_Material_Estoque_Auditado = CDate(IIf(Not IsDBNull(.Fields("DT_MATERIAL_ESTOQUE_AUDITADO").Value), (.Fields("DT_MATERIAL_ESTOQUE_AUDITADO").Value), "2014-12-31"))
                Else
                    MsgBox("Configurações da Auditoria de Material no Server APP não Localizada.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                End If

                .Close()

            End With

            rs = Nothing

            MudarLabeMenu("Pronto.")

        Catch excecao As Exception

            MudarLabeMenu("Ocorreu Erro. Verifique o Arquivo de Log.")
            GravarLog(excecao.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Resets the base-system session values: both login times become the current moment and the
    ''' company and branch codes become 0.
    ''' </summary>
    Private Sub DefinirConfiguracoesBaseEmpresarial()
        _dataLoginInicialSistemaEmpresarial = Now
        _dataLoginFinalSistemaEmpresarial = Now
        _codigoEmpresaSistemaEmpresarial = 0
        _codigoFilialSistemaEmpresarial = 0
    End Sub

    ''' <summary>
    ''' Recalcula o estoque dos lançamentos de origem a partir da data atual
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Auditar_Registros_Origem(ByRef conexaoBanco As Connection)

        Dim rs As New ADODB.Recordset
        Try

            ' The routine ends at once while X_Estoque_Importacao_Dados is true, before touching
            ' the labels or the database.
            If X_Estoque_Importacao_Dados Then Exit Sub

            Dim Sql As String
            Dim Dt_Inicio_Apuracao_Estoque As Date

            Sql = String.Empty

            ' Now.Date is midnight of the current day, so a run late in the day still picks up
            ' every document issued earlier that same day.
            Dt_Inicio_Apuracao_Estoque = Now.Date

            MudarLabeMenu("Verificando Registros Origem à partir de " & Dt_Inicio_Apuracao_Estoque)
            MudarLabelProduto("Aguarde...")
            Application.DoEvents()

            With rs

                .ActiveConnection = conexaoBanco
                .CursorLocation = CursorLocationEnum.adUseClient

                If .State = ObjectStateEnum.adStateOpen Then .Close()

                ' The five views return the same seven columns, so UNION can merge them and drop
                ' rows that are identical. Ordering by CD_ORIGEM groups the recalculations by
                ' origin.
                Sql = _
                    "SELECT " & _
                      "CD_EMPRESA, " & _
                      "CD_FILIAL, " & _
                      "CD_LANCAMENTO, " & _
                      "DT_EMISSAO, " & _
                      "CD_MATERIAL, " & _
                      "CD_ID, " & _
                      "CD_ORIGEM " & _
                    "FROM DBO.SEL_MATERIAIS_AUDITORIA_ESTOQUE_MOVIMENTACAO_NFV " & _
                    "WHERE DT_EMISSAO >= " & Funcoes.FormatStandardDateTime(Dt_Inicio_Apuracao_Estoque) & "  " & _
                    "UNION " & _
                    "SELECT " & _
                      "CD_EMPRESA, " & _
                      "CD_FILIAL, " & _
                      "CD_LANCAMENTO, " & _
                      "DT_EMISSAO, " & _
                      "CD_MATERIAL, " & _
                      "CD_ID, " & _
                      "CD_ORIGEM " & _
                    "FROM DBO.SEL_MATERIAIS_AUDITORIA_ESTOQUE_MOVIMENTACAO_ENTRADAS_NFO " & _
                    "WHERE DT_EMISSAO >= " & Funcoes.FormatStandardDateTime(Dt_Inicio_Apuracao_Estoque) & " " & _
                    "UNION " & _
                    "SELECT " & _
                      "CD_EMPRESA, " & _
                      "CD_FILIAL, " & _
                      "CD_LANCAMENTO, " & _
                      "DT_EMISSAO, " & _
                      "CD_MATERIAL, " & _
                      "CD_ID, " & _
                      "CD_ORIGEM " & _
                    "FROM DBO.SEL_MATERIAIS_AUDITORIA_ESTOQUE_MOVIMENTACAO_SAIDAS_NFO " & _
                    "WHERE DT_EMISSAO >= " & Funcoes.FormatStandardDateTime(Dt_Inicio_Apuracao_Estoque) & " " & _
                    "UNION " & _
                    "SELECT " & _
                      "CD_EMPRESA, " & _
                      "CD_FILIAL, " & _
                      "CD_LANCAMENTO, " & _
                      "DT_EMISSAO, " & _
                      "CD_MATERIAL, " & _
                      "CD_ID, " & _
                      "CD_ORIGEM " & _
                    "FROM DBO.SEL_MATERIAIS_AUDITORIA_ESTOQUE_MOVIMENTACAO_NFC " & _
                    " WHERE DT_EMISSAO >= " & Funcoes.FormatStandardDateTime(Dt_Inicio_Apuracao_Estoque) & " " & _
                    "UNION " & _
                    " SELECT " & _
                      "CD_EMPRESA, " & _
                      "CD_FILIAL, " & _
                      "CD_LANCAMENTO, " & _
                      "DT_EMISSAO, " & _
                      "CD_MATERIAL, " & _
                      "CD_ID, " & _
                      "CD_ORIGEM " & _
                    "FROM DBO.SEL_MATERIAIS_AUDITORIA_ESTOQUE_MOVIMENTACAO_PDV " & _
                    " WHERE DT_EMISSAO >= " & Funcoes.FormatStandardDateTime(Dt_Inicio_Apuracao_Estoque) & _
                    "ORDER BY CD_ORIGEM"

                ' Abrir_RecordSet receives the current method name and the form name together with
                ' the query and the recordset to open.
                Abrir_RecordSet(MethodBase.GetCurrentMethod.Name, Me.Name, 0, rs, Sql)

                Sql = String.Empty

                ' The progress bar's maximum is the row count, and MudarValorProgressBar is then
                ' called with 1 once per row.
                MudarMaximoProgressBar(.RecordCount)
                MudarValorProgressBar(0)

                If .RecordCount > 0 Then

                    While Not .EOF = True

                        ' The date literal follows the server's date order. For "dmy" the day
                        ' comes first (dd-MM-yyyy), and in every other case the year comes first
                        ' (yyyy-MM-dd). The procedure arguments are empresa, origem, lancamento,
                        ' id, date, filial and material, in that order.
                        If Ds_DateFormat = "dmy" Then
                            conexaoBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " & .Fields("CD_EMPRESA").Value & " , " & .Fields("CD_ORIGEM").Value & ", " & .Fields("CD_LANCAMENTO").Value & ", " & .Fields("CD_ID").Value & ",  '" & Format(.Fields("DT_EMISSAO").Value, "dd-MM-yyyy") & "' , " & .Fields("CD_FILIAL").Value & ", " & .Fields("CD_MATERIAL").Value)
                        Else
                            conexaoBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " & .Fields("CD_EMPRESA").Value & " , " & .Fields("CD_ORIGEM").Value & ", " & .Fields("CD_LANCAMENTO").Value & ", " & .Fields("CD_ID").Value & ",  '" & Format(.Fields("DT_EMISSAO").Value, "yyyy-MM-dd") & "' , " & .Fields("CD_FILIAL").Value & ", " & .Fields("CD_MATERIAL").Value)
                        End If

                        MudarLabelProduto("AJUSTANDO LANÇAMENTO:  " & .Fields("CD_LANCAMENTO").Value & " ORIGEM " & .Fields("CD_ORIGEM").Value & " MATERIAL: " & .Fields("CD_MATERIAL").Value)
                        ' DoEvents lets the form repaint and handle input during the loop, one
                        ' call after each procedure call.
                        Application.DoEvents()

                        ' A failure while updating the progress bar is only logged, so the
                        ' recalculation of the remaining rows continues.
                        Try
                            MudarValorProgressBar(1)
                            Application.DoEvents()
                        Catch excecao As Exception
                            GravarLog(excecao.Message)
                        End Try

                        .MoveNext()

                    End While

                End If

            End With

            ' Close is only called on an open recordset.
            If rs.State = ObjectStateEnum.adStateOpen Then rs.Close()
            rs = Nothing

            MudarLabeMenu("Pronto.")

            MudarLabelProduto("Pronto.")
            MudarLabelProcesso("")
            Application.DoEvents()

        Catch excecao As Exception
            ' The message has its single quotes removed so it cannot end the SQL string literal
            ' early. If this INSERT itself fails, its exception leaves the method.
            If rs IsNot Nothing AndAlso rs.State = ObjectStateEnum.adStateOpen Then rs.Close()
            conexaoBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Pesquisa Estoque', '" & Replace(excecao.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodBase.GetCurrentMethod.Name & "','')")
            MudarLabeMenu("Ocorreu Erro. Verifique o Arquivo de Log. " & excecao.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Closes and releases the shared connection, and every later use of CnBanco needs a new
    ''' connection. If Close throws, the error is shown and logged and CnBanco keeps its reference.
    ''' </summary>
    Private Sub Fecha_Link()

        Try

            CnBanco.Close()
            CnBanco = Nothing

        Catch excecao As Exception

            MudarLabeMenu(excecao.Message)
            GravarLog(excecao.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Runs the stored procedure on the shared connection, and any error goes to the caller because
    ''' nothing is caught here.
    ''' </summary>
    Private Sub ExecutaIdentity()
        CnBanco.Execute(" EXEC RESETORDERIDENTITYAFTERRESTART ")
    End Sub

    ''' <summary>
    ''' Each call starts a new adjustment task without checking whether an earlier one is still
    ''' running. The continuation calls MarkAjustesExecution whether the task succeeds or fails.
    ''' </summary>
    Private Sub ExecutarAjustesGeracoesAutomaticas()
        Dim trabalho As New AdjustmentsJob()
        trabalho.AjustesService = New AjustesBancoDadosServico(RepositorioBaseEmpresarial.ObterInstancia)
        Dim tarefa As New Task(AddressOf trabalho.ExecuteAutomaticAdjustments)
        tarefa.Start()
        tarefa.ContinueWith(Sub(t) MarkAjustesExecution())
    End Sub

    Private Sub ExecutarBackupAutomatico()
        Dim trabalho As New BackupJob()
        ' A new backup starts only when no task is stored yet or the stored task's status is
        ' anything other than Running. The field keeps the most recent task so that the next call
        ' can perform this check.
        If IsNothing(_processoBackupAutomatico) OrElse _processoBackupAutomatico.Status <> TaskStatus.Running Then
            trabalho.BackupService = New BackupBancoDadosServico(RepositorioBaseEmpresarial.ObterInstancia)
            _processoBackupAutomatico = New Task(AddressOf trabalho.PerformAutomaticBackup)
            _processoBackupAutomatico.Start()
            _processoBackupAutomatico.ContinueWith(Sub(t) MarkBackupExecution())
        End If
    End Sub

    Private Sub ExecutarIntegracaoBasf()
        ' The procedure runs on a thread-pool thread through the repository instance, so the
        ' caller does not wait for it. MarkBasfExecution runs after it ends, even when the query
        ' fails.
        Dim tarefa As New Task(Sub() RepositorioBaseEmpresarial.ObterInstancia.Query("EXEC PROCEDURE_TMP_BASF_PRODUCTSTOCK"))
        tarefa.Start()
        tarefa.ContinueWith(Sub(t) MarkBasfExecution())
    End Sub

    Private Sub ExecutarIntegracaoBayer()
        ' The runner gets its generator assigned before the task starts, because
        ' RunAutomaticIntegration executes on the background thread. MarkBayerExecution follows
        ' whatever the outcome.
        Dim integracao As New AcceraIntegrationRunner()
        integracao.AcceraGenerator = New GeradorAccera()
        Dim tarefa As New Task(AddressOf integracao.RunAutomaticIntegration)
        tarefa.Start()
        tarefa.ContinueWith(Sub(t) MarkBayerExecution())
    End Sub

End Class
