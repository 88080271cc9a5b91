' Runs the main form of a background application server that lives in the tray. Load reads the
' connection XML and opens the link. It then checks for a second instance and the licence, and
' loads configuration flags and scheduled hours. Finally it writes the encrypted "1" to
' X_SERVER_ATIVO and enables the worker timers. Closing is turned into hiding unless X_Fechar is
' set; the close button, a Windows shutdown and the exit paths in Load set it. tim_Atualizacao
' runs each daily task once its hour arrives, comparing the task's last-run date held in the
' _dataExecucao* fields.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Net.Mail
Imports System.Net.NetworkInformation
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Web
Imports System.Data.OleDb
Imports System.XML
Imports System.XML.XPath
Imports Mivorio.Empresarial
Imports Mivorio.Empresarial.BD
Imports Mivorio.Empresarial.DBO
Imports nMivorio.IntegradorAccera
Imports System.Data.SqlClient
Imports ADODB
Imports Mivorio.MercosMobile
Imports Mivorio.Empresarial.IntegracaoTributario
Imports Ninject

Partial Public Class frm_Principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' On a Windows shutdown the server is marked inactive and X_Fechar is set, so the close goes
    ''' through instead of being turned into a hide.
    ''' </summary>
    Private Sub frm_Principal_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        Try

            If e.CloseReason = CloseReason.WindowsShutDown Then

                Dim X_Crypto As New Cryptografia

                ' Writes the encoding of "0" produced by clsCrypto, the counterpart of the "1"
                ' that Load writes once startup succeeds.
                CnBanco.Execute("UPDATE DBO.TBL_CONFIGURACOES_SERVER_APP SET X_SERVER_ATIVO = '" & X_Crypto.clsCrypto("0", True) & "'")
                X_Fechar = True

            End If

            ' X_Fechar decides whether the form really closes. Application.Exit is only called
            ' when the close did not already come from Application.Exit.
            If X_Fechar = True Then

                ' Application.Exit raises this event again for every form; under Mono it does
                ' not guard that re-entry, so it is only called when the close did not come
                ' from it.
                If e.CloseReason <> CloseReason.ApplicationExitCall Then Application.Exit()

            Else
                ' Cancelling keeps the form and its timers alive. The user brings it back with a
                ' double click on the tray icon or with mnu_Exiber.
                Me.Hide()
                e.Cancel = True

            End If

        Catch ex As Exception

            ' The exception message must match "Falha de conexão" exactly for the application to
            ' quit silently. Any other message is shown and logged, and the close is left as it
            ' was.
            If ex.Message = "Falha de conexão" Then

                Application.Exit()

            Else

                Trata_Erros(ex.Message)
                GravarLog(ex.Message)

            End If

        End Try

    End Sub

    ''' <summary>
    ''' The order of steps matters. The connection file must exist before it is parsed, and
    ''' Abre_Link must run before any database query. The instance and licence checks run before the
    ''' configuration is read. Timers are enabled last. An exception not caught by an inner Try
    ''' jumps to the outer Catch, and every later step, including the timers, is skipped.
    ''' </summary>
    Private Sub frm_Principal_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Try

            lblProcessoMobile.Text = String.Empty

            Dim versao As String = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision

            Me.Text = Me.Text & " " & lbl_DtVersao.Text & " Versão: " & versao
            lbl_Versao.Text = "Versão: " & versao

            ' Lets the new title and label repaint before the slower startup work blocks the UI
            ' thread.
            Application.DoEvents()

            Dim X_Crypto As New Cryptografia
            Nr_Serie_HD = Get_Serie_HD()

            txt_Diretorio.Text = My.Application.Info.DirectoryPath & "\" & My.Application.Info.ProductName

            ' First check: a missing file opens the configuration dialog so the user can create
            ' it.
            If File.Exists(My.Application.Info.DirectoryPath & "\conexao_gerenciador.xml") = False Then

                frm_Login_Configuracao.ShowDialog()

            End If

            ' Second check after the dialog, because the user may close it without saving.
            ' X_Fechar is set before Application.Exit so FormClosing does not cancel the exit.
            If File.Exists(My.Application.Info.DirectoryPath & "\conexao_gerenciador.xml") = False Then

                MsgBox("O Arquivo de Conexão não foi Configurado.", MsgBoxStyle.Critical, My.Application.Info.Title)
                X_Fechar = True
                Application.Exit()

                Exit Sub

            Else

                '-----------------------------------------------
                ' Buscando o 1º no 
                '-----------------------------------------------
                Using reader As XmlTextReader = New XmlTextReader(My.Application.Info.DirectoryPath & "\conexao_gerenciador.xml")
                    ' Every element whose name starts with "conection_" overwrites txt_Servidor,
                    ' so the last one in the file wins. Mid from position 11 strips the prefix,
                    ' e.g. "conection_SRV01" gives "SRV01".
                    While reader.Read()

                        If reader.NodeType = XmlNodeType.Element Then

                            If Mid(reader.Name, 1, 10) = "conection_" Then

                                txt_Servidor.Text = Mid(reader.Name, 11, Len(reader.Name))

                            End If

                        End If

                    End While
                End Using

                Dim doc As New XmlDocument
                Dim node As XmlNode

                doc.Load(My.Application.Info.DirectoryPath & "\conexao_gerenciador.xml")
                ' Finds the element named after the server picked above. If none exists,
                ' txt_Database keeps its current text.
                node = doc.SelectSingleNode("//conection_" & txt_Servidor.Text)

                If Not node Is Nothing Then

                    '--- MONTAR O ARQUIVO DO SERVIDOR DE APLICAÇÃO.
                    For i As Integer = 0 To node.ChildNodes.Count - 1

                        ' The database name is the inner text of the second child (index 1). A
                        ' node with exactly one child throws here, which lands in the outer Catch.
                        txt_Database.Text = node.ChildNodes.Item(1).InnerText.ToString

                    Next

                End If

                ' If the file has no ip element, SelectSingleNode returns Nothing and reading
                ' InnerText throws, aborting the rest of Load.
                Endereco_Conexao = doc.SelectSingleNode("//ip").InnerText

                Ds_DatabaseName_Relatorio = doc.SelectSingleNode("//bd").InnerText

                ' Opens the link used by CnBanco and Busca_Campo_Tabela below; no query may come
                ' before it.
                Abre_Link()

                ' A False result is treated as another instance already running. X_Fechar is set
                ' first so the exit is not turned into a hide.
                If Busca_Programa_Aberto() = False Then

                    lbl_Mensagens.Text = "O Sistema já Está Encontra-se em Execução."

                    X_Fechar = True
                    Application.Exit()
                    Exit Sub

                End If

                ' Same exit pattern as above when the licence check fails.
                If Verifica_Licenca_Server(True) = False Then

                    X_Fechar = True
                    Application.Exit()
                    Exit Sub

                End If

                IniciarIntegracaoMercos()

                '--- BUSCA O NOME DOS COMPUTADORES QUE ESTÃO UTILIZANDO ATUALMENTE O SISTEMA
                Get_Usuarios_Logados()

                '--- CARREGA AS CONFIGURAÇÕES DA EMPRESA.
                Carrega_Configuracoes()

                Verifica_DateFormat()

                lbl_dt_auditoria.Text = Format(Dt_Material_Estoque_Auditado, "dd/MM/yyyy")

                MudarLabeMenu("Aguarde... Verificando se Utiliza Importação Estoque.")

                X_Estoque_Importacao = Busca_Campo_Tabela("X_ESTOQUE_IMPORTACAO_DADOS", "TBL_CONFIGURACOES_SERVER_APP", "")

                MudarLabeMenu("Aguarde... Verificando se Utiliza Contador Nulos.")

                X_Contador_Nulos = Busca_Campo_Tabela("X_CONTADOR_NULOS", "TBL_CONFIGURACOES_SERVER_APP", "")

                ' Each optional setting is read in its own Try. A missing column or unconvertible
                ' value is logged and replaced by a default, and Load continues.
                Try

                    X_Estoque_Importacao_Dados = Busca_Campo_Tabela("X_ESTOQUE_IMPORTACAO_DADOS", "TBL_CONFIGURACOES_SERVER_APP", "")

                Catch ex As Exception

                    GravarLog(ex.Message)
                    X_Estoque_Importacao_Dados = False

                End Try

                Try

                    X_Controla_Apenas_Licenca = Busca_Campo_Tabela("X_CONTROLA_APENAS_LICENCA", "TBL_CONFIGURACOES_SERVER_APP", "")

                Catch ex As Exception

                    GravarLog(ex.Message)
                    X_Controla_Apenas_Licenca = False

                End Try

                X_Conferir_Estoque = True

                Try

                    Nr_Linhas_Processamento_Nulo = Busca_Campo_Tabela("NR_LINHAS_PROCESSAMENTO_NULO", "TBL_CONFIGURACOES_SERVER_APP", "")

                    ' A zero or non-numeric value falls back to 450. For example, a column holding
                    ' 0 ends as 450, and a read error also gives 450.
                    If Not IsNumeric(Nr_Linhas_Processamento_Nulo) OrElse Nr_Linhas_Processamento_Nulo = 0 Then

                        Nr_Linhas_Processamento_Nulo = 450

                    End If

                Catch ex As Exception

                    Nr_Linhas_Processamento_Nulo = 450

                End Try

                CarregarConfiguracoesIniciaisEmpresarial()

                Get_Personalizacao(txt_Empresa.Text)

                Try

                    MudarLabeMenu("Aguarde... Verificando se Recalcula Custo Contagem.")
                    X_Recalcula_Custo_Contagem = Busca_Campo_Tabela("X_RECALCULAR_CUSTO_CONTAGEM", "TBL_CONFIGURACOES_PADRAO_SISTEMA", "")

                Catch ex As Exception

                    GravarLog(ex.Message)

                End Try

                Try

                    ' The hour settings default to 0 on failure. Since 0 <= Now.Hour always holds,
                    ' a task with hour 0 becomes due on the first tick of each day.
                    Nr_Hora_Executar_Integracao_BASF = Busca_Campo_Tabela("NR_HORA_EXECUTAR_INTEGRACAO_BASF", "TBL_CONFIGURACOES_PADRAO_SISTEMA", "")

                Catch ex As Exception

                    GravarLog(ex.Message)

                    Nr_Hora_Executar_Integracao_BASF = 0

                End Try

                Try

                    Nr_Hora_Executar_AjusteIdentity = Busca_Campo_Tabela("NR_HORA_EXECUTAR_AJUSTES", "TBL_CONFIGURACOES_PADRAO_SISTEMA", "")

                Catch ex As Exception

                    GravarLog(ex.Message)
                    Nr_Hora_Executar_AjusteIdentity = 0

                End Try

                Try

                    Nr_Hora_Executar_Integracao_BAYER = Busca_Campo_Tabela("NR_HORA_EXECUTAR_INTEGRACAO_BAYER", "TBL_CONFIGURACOES_PADRAO_SISTEMA", "")

                Catch ex As Exception

                    GravarLog(ex.Message)

                    Nr_Hora_Executar_Integracao_BAYER = 0

                End Try

                Try

                    Nr_Hora_Executar_Backup = Busca_Campo_Tabela("NR_HORA_EXECUTAR_BACKUP", "TBL_CONFIGURACOES_PADRAO_SISTEMA", "")

                Catch ex As Exception

                    GravarLog(ex.Message)

                    Nr_Hora_Executar_Backup = 0

                End Try

                Try

                    Nr_Hora_Executar_Ajustes = Busca_Campo_Tabela("NR_HORA_EXECUTAR_AJUSTES", "TBL_CONFIGURACOES_PADRAO_SISTEMA", "")

                Catch ex As Exception

                    GravarLog(ex.Message)

                    Nr_Hora_Executar_Ajustes = 0

                End Try

                Try

                    X_AjusteIdentity = Busca_Campo_Tabela("X_AJUSTEIDENTITY", "TBL_CONFIGURACOES_PADRAO_SISTEMA", "")

                Catch ex As Exception

                    GravarLog(ex.Message)

                    X_AjusteIdentity = False

                End Try

                Try
                    MudarLabeMenu("Aguarde... Verificando Integração Automatizada Mobile.")

                    _configuracaoPedido = New Negocios.Faturamento.PedidoServico(RepositorioBaseEmpresarial.ObterInstancia, _InstanciaBancoContexto).BuscarConfiguracaoPedido(_codigoEmpresaSistemaEmpresarial, _codigoFilialSistemaEmpresarial)
                    ' When the configuration is Nothing, the null-conditional yields Nothing and
                    ' If falls back to 0.
                    _integracaoAutomatizadaMobile = If(_configuracaoPedido?.IntegracaoAutomatizada, 0)

                    If _configuracaoPedido IsNot Nothing AndAlso _configuracaoPedido.IntegracaoAutomatizada Then
                        ' Stores today's date at the configured hour and minute with zero seconds,
                        ' e.g. a configured 14:30 gives today 14:30:00.
                        My.Settings.dataUltimaIntegracaoMobile = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, _configuracaoPedido.HoraIntegracaoAutomatizadaMercos?.Hour, _configuracaoPedido.HoraIntegracaoAutomatizadaMercos?.Minute, 0)
                    End If
                Catch ex As Exception
                    GravarLog(ex.Message)
                    _permissaoIntegracaoAutomatizadaMobile = False
                    _integracaoAutomatizadaMobile = 0
                End Try

                MudarLabeMenu("Aguarde... Verificando Integração XMLS.")

                If Not String.IsNullOrWhiteSpace(Busca_Campo_Tabela("DT_INTERVALO_GERACAO_ARQUIVOS", "TBL_CONFIGURACOES_PADRAO_SISTEMA", "")) Then

                    Dim dataIntervalo As Date = Convert.ToDateTime(Busca_Campo_Tabela("DT_INTERVALO_GERACAO_ARQUIVOS", "TBL_CONFIGURACOES_PADRAO_SISTEMA", ""))

                    Dim intervaloArquivomilissegundos As Long

                    ' Only the time-of-day part of the stored date counts, e.g. 00:05:30 gives
                    ' 5*60000 + 30*1000 = 330000 ms. A zero result leaves the timer's interval and
                    ' the flag unchanged.
                    intervaloArquivomilissegundos = ((dataIntervalo.Hour * 3600000) + (dataIntervalo.Minute * 60000) + (dataIntervalo.Second * 1000))

                    If intervaloArquivomilissegundos > 0 Then
                        timExportacaoArquivos.Interval = intervaloArquivomilissegundos
                        _integrarArquivosXmlIntervaloVariavel = True
                    End If

                End If

                ' Setting the last-run dates to yesterday makes each daily task due on today's
                ' first tick at or after its configured hour.
                _dataExecucaoAjustes = DateTime.Now().AddDays(-1)
                _dataExecucaoBackup = DateTime.Now.AddDays(-1)
                _dataExecucaoBayer = DateTime.Now.AddDays(-1)
                _dataExecucaoBasf = DateTime.Now.AddDays(-1)

                ' Marks the server active. The same column goes back to "0" on the
                ' unlicensed-database branch below, on Windows shutdown and on btn_Fechar.
                CnBanco.Execute("UPDATE DBO.TBL_CONFIGURACOES_SERVER_APP SET X_SERVER_ATIVO = '" & X_Crypto.clsCrypto("1", True) & "'")

                ' The licensed database name must equal the one read from the connection file.
                ' Otherwise the active flag is reset before exiting.
                If Ds_Database <> txt_Database.Text Then

                    MsgBox("Banco de Dados Atual não está Licenciado.", MsgBoxStyle.Critical, My.Application.Info.Title)

                    CnBanco.Execute("UPDATE DBO.TBL_CONFIGURACOES_SERVER_APP SET X_SERVER_ATIVO = '" & X_Crypto.clsCrypto("0", True) & "'")

                    Application.Exit()

                    Exit Sub

                End If

                Dt_Servidor = Busca_DataHora_Servidor(1, True)

                Dt_Expiracao_Descriptografada = txt_DtExpiracao.Text

                ' Keeps only the first 10 characters, the length of a dd/MM/yyyy date.
                Dt_Expiracao_Descriptografada = Mid(txt_DtExpiracao.Text, 1, 10)

                Dim servico As New Negocios.Configuracoes.ControleServerAppAtualizacaoServico(RepositorioBaseEmpresarial.ObterInstancia)
                servico.AtualizarSoliticacaoFechamento(False)

                Try


                    X_Servidor_Standalone = Busca_Campo_Tabela("X_SERVIDOR_STANDALONE", "TBL_CONFIGURACOES_SERVER_APP", "")

                    If Not String.IsNullOrEmpty(X_Servidor_Standalone) Then

                        ' The comparison is exact and case-sensitive. "True" starts the server
                        ' executable, any other non-empty value starts the client, and empty
                        ' starts neither. A missing executable is skipped silently.
                        If X_Servidor_Standalone.Equals("True") Then

                            If File.Exists(My.Application.Info.DirectoryPath & "\nMivorioStandaloneServer.exe") Then

                                Process.Start(My.Application.Info.DirectoryPath & "\nMivorioStandaloneServer.exe")

                            End If

                        Else

                            If File.Exists(My.Application.Info.DirectoryPath & "\nMivorioStandaloneClient.exe") Then

                                Process.Start(My.Application.Info.DirectoryPath & "\nMivorioStandaloneClient.exe")

                            End If

                        End If

                    End If

                Catch ex As Exception

                    GravarLog(ex.Message)

                End Try

                Get_Licenca(True)

                MudarLabeMenu("Pronto.")
                MudarLabelProduto("Pronto.")

                ' This timer is enabled only if some company row has X_INTEGRACAO_AUTOMATIZADA =
                ' 1.
                timIntegracao.Enabled = retornarValorConsulta(Of Boolean)("select X_INTEGRACAO_AUTOMATIZADA from TBL_EMPRESAS_CONFIGURACOES_INTEGRACAO where X_INTEGRACAO_AUTOMATIZADA = 1", False, False)

                timRemocaoDuplicados.Enabled = retornarValorConsulta(Of Boolean)("SELECT X_ELIMINAR_DUPLICACAO_KARDEX FROM TBL_CONFIGURACOES_SERVER_APP", False, False)

                ' Grouped invoicing runs only when CD_SERIE is set in the server configuration.
                timFaturamentoAgrupado.Enabled = retornarValorConsulta(Of Boolean)("SELECT CASE WHEN CD_SERIE IS NULL THEN 0 ELSE 1 END FROM TBL_CONFIGURACOES_SERVER_APP", False, False)

                VerificarThreadAtualizacaoEstoque()

                timProcessamentoEstoque.Enabled = True
                timProcessamentoCalculoImpostoPedidoApi.Enabled = True

                ' File export starts only if at least one row has a non-empty DANFE directory. The
                ' variable interval set above applies only then.
                If RepositorioBaseEmpresarial.ObterInstancia.BuscarPorQuery(Of Integer)("SELECT COUNT(*) FROM TBL_CONFIGURACOES_PADRAO_SISTEMA WHERE DS_DIRETORIO_GERACAO_ARQUIVOS_DANFE IS NOT NULL AND DS_DIRETORIO_GERACAO_ARQUIVOS_DANFE <> ''") > 0 Then
                    timExportacaoArquivos.Enabled = True
                End If

                timIntegracaoEcommerce.Enabled = True

                HabilitarBI(True, 1)

                ' The collection-letter service gets its own new connection and an e-mail service
                ' resolved from the Negocios.IoC kernel. It is created before its timer is
                ' enabled.
                _cartaCobrancaService = New Negocios.Financeiro.CartaCobranca.CartaCobrancaService(_InstanciaBancoContexto.ObterNovaConexao(), RepositorioBaseEmpresarial.ObterInstancia, _encryptedTaxId, Negocios.IoC.Kernel.Get(Of Negocios.Interfaces.IEnvioEmailServico)())
                timCartaCobrancaAutomatica.Enabled = True

                _diaAtual = 0

            End If

        Catch ex As Exception

            Trata_Erros(ex.Message)
            GravarLog(ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Once licensed, the form hides as soon as it is shown and keeps running from the tray.
    ''' </summary>
    Private Sub frm_Principal_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        If X_Empresa_Licenciada = True Then

            Me.Hide()

        End If

    End Sub

    Private Sub btn_Atualizar_Usuarios_Click(sender As System.Object, e As System.EventArgs) Handles btn_Atualizar_Usuarios.Click

        Get_Usuarios_Logados()

    End Sub

    Private Sub btn_Conexao_Click(sender As System.Object, e As System.EventArgs) Handles btn_Conexao.Click

        frm_Login_Configuracao.ShowDialog()

    End Sub

    ''' <summary>
    ''' Does nothing without the connection file. On a licensed machine with work in progress
    ''' (status not "Pronto.") it asks for confirmation, and any answer but Yes aborts. It then
    ''' clears the active flag, removes the tray icon, closes the link and sets X_Fechar so Close
    ''' really closes.
    ''' </summary>
    Private Sub btn_Fechar_Click(sender As System.Object, e As System.EventArgs) Handles btn_Fechar.Click

        Try

            '--- VERIFICAR SE O SISTEMA ESTA LICENCIADO         
            If File.Exists(My.Application.Info.DirectoryPath & "\conexao_gerenciador.xml") = False Then

                Exit Sub

            End If


            ' And, not AndAlso, is used, so every operand is evaluated.
            If Nr_Computador = Ds_Licenca And Ds_Database = txt_Database.Text And X_Empresa_Licenciada = True And st_Menu.Text <> "Pronto." Then

                If MsgBox("Atualização em Andamento." & Chr(13) & "Confirma Fechar o Servidor de Aplicação?", MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel + MsgBoxStyle.DefaultButton2, My.Application.Info.Title) <> MsgBoxResult.Yes Then

                    Exit Sub


                End If


            End If


            Dim X_Crypto As New Cryptografia

            CnBanco.Execute("UPDATE DBO.TBL_CONFIGURACOES_SERVER_APP SET X_SERVER_ATIVO = '" & X_Crypto.clsCrypto("0", True) & "'")

            '--- FECHAR O ICONE DO SERVER APP
            TryIcone.Dispose()

            Fecha_Link()

            X_Fechar = True

            tim_Atualizacao.Enabled = False

            Close()

        Catch ex As Exception

            GravarLog(ex.Message)
            ' X_Fechar is set even on failure, so a later close is not turned into a hide.
            X_Fechar = True

            If ex.Message = "Falha de conexão" Then

                Application.Exit()

            Else

                Trata_Erros(ex.Message)

            End If


        End Try

    End Sub

    Private Sub btn_Minimizar_ServerApp_Click(sender As Object, e As EventArgs) Handles btn_Minimizar_ServerApp.Click
        Me.Hide()
    End Sub

    Private Sub mnu_Exiber_Click(sender As System.Object, e As System.EventArgs) Handles mnu_Exiber.Click

        Me.Show()

    End Sub

    Private Sub mnu_Ocultar_Click(sender As System.Object, e As System.EventArgs) Handles mnu_Ocultar.Click

        Me.Hide()

    End Sub

    Private Sub TryIcone_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles TryIcone.MouseDoubleClick


        Try

            '--- BUSCA O NOME DOS COMPUTADORES QUE ESTÃO UTILIZANDO ATUALMENTE O SISTEMA
            Get_Usuarios_Logados()

            Me.Show()

        Catch ex As Exception

            Trata_Erros(ex.Message)
            GravarLog(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Starts a new calculation only when the previous task is absent or finished, so this method
    ''' never overlaps two runs.
    ''' </summary>
    Private Sub VerificarThreadCalculoImpostoPedidoApiEmpresarial()
        If IsThreadLivre(_processoCalculoImpostoPedidoApi) Then
            _processoCalculoImpostoPedidoApi = CalcularImpostosPedidosApiEmpresarial()
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Each item's AL_IPI is refreshed from its material before Regra_Calculo_Impostos_ServerApp
    ''' runs for that item.
    ''' </summary>
    Private Sub CalcularImpostosItemPedidoApiEmpresarial(repositorio As DBO.RepositorioBase, pedidoDto As Negocios.Dtos.ObterPedidosCalculoImpostoRetornoDto, itensPedido As List(Of BD.Tabelas.Faturamento.Pedidos.PedidoItem))
        For Each itemPedido In itensPedido
            AtualizarAliquotaIpiItemPedidoApiEmpresarial(repositorio, pedidoDto.CodigoPedido, itemPedido)

            nMivorioEmpresarial.Funcoes.Regra_Calculo_Impostos_ServerApp(Me, pedidoDto.CodigoPedido, itemPedido.CodigoItem, 3, CnBanco.ConnectionString)
        Next
    End Sub

    Private Sub AtualizarAliquotaIpiItemPedidoApiEmpresarial(repositorio As DBO.RepositorioBase, codigoPedido As Integer, itemPedido As BD.Tabelas.Faturamento.Pedidos.PedidoItem)
        ' ISNULL sets the rate to 0 when the material has no row or no rate, e.g. an unknown
        ' CD_MATERIAL gives AL_IPI = 0.
        Dim consulta As String = "UPDATE TBL_PEDIDOS_ITENS " &
                                 $"   SET AL_IPI = ISNULL((SELECT MATERIAIS.AL_IPI FROM TBL_MATERIAIS MATERIAIS WHERE MATERIAIS.CD_MATERIAL = {itemPedido.CodigoMaterial}), 0) " &
                                 $" WHERE CD_PEDIDO = {codigoPedido} AND CD_ITEM = {itemPedido.CodigoItem}"

        repositorio.ExecutarComando(consulta)
    End Sub

    Private Sub GerarBaseCalculoImpostosServicos(codigoPedido As Integer)
        Dim servico As New Servico.RegrasImpostoServico.LancamentoImpostoServico(Enumerador.TipoLancamentoImpostoServico.Pedido)

        servico.GerarBaseCalculoImpostosServicos(codigoPedido)
    End Sub

    ''' <summary>
    ''' Formata e insere log de erros no banco de dados.
    ''' </summary>
    ''' <param name="mensagemBase">Concat uma mensagem personalizada em cada processo, para rastrear o processamento que gerou um registro errado.</param>
    ''' <param name="excecao">Exceção lançada no processo</param>
    ''' <param name="nomeMetodo">Nome do Método em que o bloco Try/Catch ocorreu o erro</param>
    Private Sub InserirLogErroBanco(mensagemBase As String, erroAdicional As String, excecao As Exception, nomeMetodo As String)
        ' Single quotes are removed from the exception message. mensagemBase and naturezaEvento
        ' then have their quotes doubled, but erroAdicional is placed unquoted, so callers must
        ' pass a ready SQL literal such as NULL or a quoted string.
        Dim naturezaEvento As String = $"Natureza do Evento: {nomeMetodo} - {Replace(excecao.Message, "'", "")}"
        Dim sql As String = $"INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, '{Replace(mensagemBase, "'", "''")}', '{Replace(naturezaEvento, "'", "''")}', {erroAdicional})"

        _InstanciaBancoContexto.ExecutarComando(sql)
    End Sub

    ''' <summary>
    ''' A task that is Nothing, completed or cancelled counts as free.
    ''' </summary>
    Private Function IsThreadLivre(task As Threading.Tasks.Task) As Boolean
        Return task Is Nothing OrElse task.IsCompleted OrElse task.IsCanceled
    End Function

    ''' <summary>
    ''' The timer is off while the tasks run and switched back on at the end, so no tick starts
    ''' during the work. An exception escaping this handler leaves it off.
    ''' </summary>
    Private Sub tim_Atualizacao_Tick(sender As Object, e As EventArgs) Handles tim_Atualizacao.Tick

        tim_Atualizacao.Enabled = False

        '--- VALIDAR AJUSTA IDENTITY

        If X_AjusteIdentity Then

            ' A task is due when the current hour has reached its configured hour and the day of
            ' month of its last run differs from today's. For example, hour 2 with last run
            ' yesterday becomes due at 02:00.
            If Nr_Hora_Executar_Ajustes <= DateTime.Now().Hour Then

                If _dataExecucaoAjustes.Day <> DateTime.Now().Day Then

                    ExecutarAjustesGeracoesAutomaticas()

                End If

            End If

        End If


        ' Backup follows the same hour and day rule, without a separate enabling flag.
        If Nr_Hora_Executar_Backup <= DateTime.Now.Hour Then

            If _dataExecucaoBackup.Day <> DateTime.Now().Day Then

                ExecutarBackupAutomatico()

            End If

        End If

        '--- VALIDAR INTEGRAÇÃO BAYER.
        If Nr_Hora_Executar_Integracao_BAYER <= DateTime.Now.Hour Then

            If _dataExecucaoBayer.Day <> DateTime.Now().Day Then

                ExecutarIntegracaoBayer()

            End If

        End If

        '--- VALIDAR INTEGRAÇÃO BASF.
        If Nr_Hora_Executar_Integracao_BASF <= DateTime.Now.Hour Then

            If _dataExecucaoBasf.Day <> DateTime.Now().Day Then

                ExecutarIntegracaoBasf()

            End If

        End If

        ' Shows the version mismatch warning on every tick while X_Versao_Diferente stays set.
        If X_Versao_Diferente Then

            lbl_Mensagens.Text = "Versão do Servidor de Aplicação Diferente do Banco de Dados."

        End If

        tim_Atualizacao.Enabled = True

    End Sub


End Class
