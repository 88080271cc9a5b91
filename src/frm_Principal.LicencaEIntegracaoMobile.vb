' This code checks the stored license record against the machine number and a checksum, then fills
' the form's license fields, and it runs a timer-driven mobile integration in the background. The
' license data comes from one ADODB query, and Cryptografia decrypts the columns before they are
' cross-checked. If the table is empty or the checksum does not match, the code opens the
' licensing dialog or calls Get_Licenca, then reads the table again. For the mobile side, the
' timIntegracaoMobile Tick decides whether to start a Task running IntegracaoAutomatizadaMobile,
' and that Task's continuation calls ValidarIntegracaoAutomatizadaMobile. That call reschedules
' through My.Settings.dataUltimaIntegracaoMobile, the timer interval and the shared
' _permissaoIntegracaoAutomatizadaMobile flag. Label and progress helpers marshal every UI update
' through Invoke, so worker code can call them.
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports nMivorio.ServicosBancarios
Imports nMivorio.ServicosBancarios.Bases.Cnab240
Imports Mivorio.Empresarial
Imports Mivorio.Empresarial.Bibliotecas.BW_Classes.Relatorios
Imports Mivorio.Empresarial.BD
Imports Mivorio.Empresarial.BD.Tabelas
Imports Mivorio.Empresarial.BD.Tabelas.CadastrosBasicos.Colaboradores
Imports Mivorio.Empresarial.BD.Tabelas.CadastrosBasicos.Empresas
Imports Mivorio.Empresarial.BD.Tabelas.Estoques
Imports Mivorio.Empresarial.BD.Tabelas.Faturamento.Pedidos
Imports Mivorio.Empresarial.BD.Tabelas.Impostos
Imports Mivorio.Empresarial.BD.Tabelas.MercosMobile
Imports Mivorio.Empresarial.BD.Tabelas.Sistemas
Imports Mivorio.Empresarial.IntegracaoTributario
Imports Mivorio.Empresarial.Negocios.CadastrosBasicos
Imports Mivorio.Empresarial.Entities.Estoque.RecalculoEstoque
Imports Mivorio.Empresarial.Entities.Feriados
Imports Mivorio.Empresarial.Entities.NotaFiscalObservacao
Imports Mivorio.Empresarial.Entities.Financeiro
Imports Mivorio.Empresarial.Entities.Sistema
Imports Mivorio.Empresarial.Negocios
Imports Mivorio.Empresarial.Negocios.Contabeis
Imports Mivorio.Empresarial.Negocios.Estoque.RecalculoEstoque
Imports Mivorio.Empresarial.Negocios.Faturamento
Imports Mivorio.Empresarial.Negocios.Faturamento.EntradasMercadorias
Imports Mivorio.Empresarial.Negocios.Financeiro
Imports Mivorio.Empresarial.Negocios.Patrimonios
Imports Mivorio.Empresarial.Negocios.Producao
Imports Mivorio.Empresarial.Negocios.Sistema
Imports Mivorio.Empresarial.Tributos
Imports System.IO
Imports System.Management
Imports System.Text

Partial Public Class frm_Principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when a license row exists and passes every consistency check. On failure
    ''' it returns False and reports the reason, in most branches through a MsgBox or through
    ''' lbl_Mensagens depending on X_Mostrar_MsgBox. Any exception, such as a database or decryption
    ''' error, is written to the status label and to GravarLog, and the function returns False.
    ''' </summary>
    Private Function Verifica_Licenca_Server(Optional ByVal X_Mostrar_MsgBox As Boolean = True) As Boolean
        Try
            MudarLabeMenu("Aguarde... Verificando Licença do Sistema.")
            MudarLabeMenu("Aguarde...")
            Dim crpto As New Cryptografia
            Dim tb_Licencas As New ADODB.Recordset
            ' A client-side cursor is needed so that RecordCount holds the real row count. The "<=
            ' 0" tests below also treat an unknown count of -1 as empty.
            With tb_Licencas
                .ActiveConnection = cnBanco
                .CursorLocation = CursorLocationEnum.adUseClient
            End With
            ' The fields are read from the current record right after Open, so only the first row
            ' by CD_ID is ever used.
            Dim Consulta As String = "SELECT * FROM DBO.TBL_CONFIGURACOES_PERSONALIZACAO ORDER BY CD_ID"
            tb_Licencas.Open(Consulta, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            Consulta = ""
            ' Empty table: the licensing dialog is shown modally and the table is queried again.
            ' If it is still empty, the company is marked unlicensed and the function fails.
            If tb_Licencas.RecordCount <= 0 Then
                frm_Licenciamento.ShowDialog()
                tb_Licencas.Close()
                Consulta = "SELECT * FROM DBO.TBL_CONFIGURACOES_PERSONALIZACAO ORDER BY CD_ID"
                tb_Licencas.Open(Consulta, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
                Consulta = ""
                If tb_Licencas.RecordCount <= 0 Then
                    If X_Mostrar_MsgBox = True Then
                        MsgBox("Nenhuma Licença Encontrada." & vbCrLf & "O SERVIDOR DE APLICAÇÃO SERÁ ENCERRADO.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                    Else
                        lbl_Mensagens.Text = "Nenhuma Licença Encontrada."
                    End If
                    X_Empresa_Licenciada = False
                    If tb_Licencas.State = 1 Then tb_Licencas.Close()
                    tb_Licencas = Nothing
                    Verifica_Licenca_Server = False
                    Exit Function
                End If
                X_Empresa_Licenciada = True
                ' NR_COMPUTADOR is used as stored, while the other columns are decrypted with
                ' clsCrypto(..., False). _encryptedTaxId keeps the tax id exactly as stored, still
                ' encrypted.
                Nr_Computador = tb_Licencas.Fields("NR_COMPUTADOR").Value
                Ds_Licenca = crpto.clsCrypto(tb_Licencas.Fields("NR_CODIGO_REGISTRO").Value, False)
                Ds_Database = crpto.clsCrypto(tb_Licencas.Fields("DS_DATABASE").Value, False)
                _encryptedTaxId = tb_Licencas.Fields("NR_CNPJCPF").Value
                txt_Empresa.Text = crpto.clsCrypto(tb_Licencas.Fields("NR_CNPJCPF").Value, False)
                txt_NrConexoes.Text = crpto.clsCrypto(tb_Licencas.Fields("NR_ACESSOS_LIBERADOS").Value, False)
                txt_NrLicencas.Text = crpto.clsCrypto(tb_Licencas.Fields("NR_EMPRESAS_LIBERADAS").Value, False)
                txt_DtExpiracao.Text = crpto.clsCrypto(tb_Licencas.Fields("DT_EXPIRACAO").Value, False)

                ' Every decrypted field must end with the machine number. The registration code
                ' must equal it exactly. The companies and connections fields carry it after their
                ' first 3 characters, and the expiry field after its first 10. Example: with
                ' machine number "XYZ", a companies value of "005XYZ" passes because Mid(...,4)
                ' gives "XYZ". The checksum computed from the stored tax id must also equal the
                ' CHECKSUM column.
                If (Not Nr_Computador = Ds_Licenca) OrElse
                   (Not Nr_Computador = Mid(txt_NrLicencas.Text, 4, Len(txt_NrLicencas.Text))) OrElse
                   (Not Nr_Computador = Mid(txt_NrConexoes.Text, 4, Len(txt_NrConexoes.Text))) OrElse
                   (Not Nr_Computador = Mid(txt_DtExpiracao.Text, 11, Len(txt_DtExpiracao.Text))) OrElse
                   (Not VerificarCheckSum(tb_Licencas.Fields("NR_CNPJCPF").Value).Equals(tb_Licencas.Fields("CHECKSUM").Value)) Then
                    If X_Mostrar_MsgBox = True Then
                        MsgBox("A Licença do Sistema não Confere com os dados de Registro." & vbCrLf & vbCrLf & "Solicite sua Licença Novamente.", MsgBoxStyle.Critical, My.Application.Info.Title)
                    Else
                        lbl_Mensagens.Text = "A Licença do Sistema não Confere com os dados de Registro. Solicite sua Licença Novamente."
                    End If
                    If tb_Licencas.State = 1 Then tb_Licencas.Close()
                    tb_Licencas = Nothing
                    Verifica_Licenca_Server = False
                    Exit Function
                End If
                ' Once the checks pass, the connections box shows GetTotaisConexoesLicenciadas()
                ' instead of the decrypted field. The companies box is cut back to its 3-character
                ' prefix and the expiry box to its 10-character prefix, which removes the embedded
                ' machine number.
                txt_NrConexoes.Text = GetTotaisConexoesLicenciadas()
                txt_NrLicencas.Text = Mid(txt_NrLicencas.Text, 1, 3)
                txt_DtExpiracao.Text = Mid(txt_DtExpiracao.Text, 1, 10)
            Else
                ' Inicio / Verifica Sistema Validado CPF / CNPJ 
                If System.String.IsNullOrWhiteSpace(tb_Licencas.Fields("CHECKSUM").Value.ToString) OrElse (Not VerificarCheckSum(tb_Licencas.Fields("NR_CNPJCPF").Value).Equals(tb_Licencas.Fields("CHECKSUM").Value)) Then
                    ' Reached when a row exists but CHECKSUM is blank or does not match.
                    ' DataUltimaAtualizacao is moved 20 days back and saved before
                    ' Get_Licenca(False) runs, so the persisted value is already in place during
                    ' that call. The table is then read again.
                    My.Settings.DataUltimaAtualizacao = DateTime.Now.AddDays(-20)
                    My.Settings.Save()
                    Get_Licenca(False)
                    tb_Licencas.Close()
                    Consulta = "SELECT * FROM DBO.TBL_CONFIGURACOES_PERSONALIZACAO ORDER BY CD_ID"
                    tb_Licencas.Open(Consulta, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
                    Consulta = ""
                    ' After the refresh, an empty table is a final failure, with the same
                    ' reporting as the empty-table branch above.
                    If tb_Licencas.RecordCount <= 0 Then
                        If X_Mostrar_MsgBox = True Then
                            MsgBox("Nenhuma Licença Encontrada." &
                            vbCrLf & "O SERVIDOR DE APLICAÇÃO SERÁ ENCERRADO.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                        Else
                            lbl_Mensagens.Text = "Nenhuma Licença Encontrada."
                        End If
                        X_Empresa_Licenciada = False
                        If tb_Licencas.State = 1 Then tb_Licencas.Close()
                        tb_Licencas = Nothing
                        Verifica_Licenca_Server = False
                        Exit Function
                    Else
                        ' If the checksum is still blank or wrong after Get_Licenca, the licensing
                        ' dialog gets one more chance. After that last re-read only emptiness is
                        ' tested here, and the full checksum test runs again below.
                        If System.String.IsNullOrWhiteSpace(tb_Licencas.Fields("CHECKSUM").Value.ToString) OrElse (Not VerificarCheckSum(tb_Licencas.Fields("NR_CNPJCPF").Value).Equals(tb_Licencas.Fields("CHECKSUM").Value)) Then
                            frm_Licenciamento.ShowDialog()
                            tb_Licencas.Close()
                            Consulta = "SELECT * FROM DBO.TBL_CONFIGURACOES_PERSONALIZACAO ORDER BY CD_ID"
                            tb_Licencas.Open(Consulta, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
                            If tb_Licencas.RecordCount <= 0 Then
                                If X_Mostrar_MsgBox = True Then
                                    MsgBox("Nenhuma Licença Encontrada." &
                                    vbCrLf & "O SERVIDOR DE APLICAÇÃO SERÁ ENCERRADO.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                                Else
                                    lbl_Mensagens.Text = "Nenhuma Licença Encontrada."
                                End If
                                If tb_Licencas.State = 1 Then tb_Licencas.Close()
                                tb_Licencas = Nothing
                                Verifica_Licenca_Server = False
                                Exit Function
                            End If
                        End If
                    End If
                End If
                ' X_Empresa_Licenciada only records that a row was found. The consistency check
                ' that follows does not change it.
                X_Empresa_Licenciada = True
                ' Fim / Verifica Sistema Validado CPF / CNPJ 
                Nr_Computador = tb_Licencas.Fields("NR_COMPUTADOR").Value
                Ds_Licenca = crpto.clsCrypto(tb_Licencas.Fields("NR_CODIGO_REGISTRO").Value, False)
                Ds_Database = crpto.clsCrypto(tb_Licencas.Fields("DS_DATABASE").Value, False)
                _encryptedTaxId = tb_Licencas.Fields("NR_CNPJCPF").Value
                txt_Empresa.Text = crpto.clsCrypto(tb_Licencas.Fields("NR_CNPJCPF").Value, False)
                txt_NrConexoes.Text = crpto.clsCrypto(tb_Licencas.Fields("NR_ACESSOS_LIBERADOS").Value, False)
                txt_NrLicencas.Text = crpto.clsCrypto(tb_Licencas.Fields("NR_EMPRESAS_LIBERADAS").Value, False)
                txt_DtExpiracao.Text = crpto.clsCrypto(tb_Licencas.Fields("DT_EXPIRACAO").Value, False)
                ' These are the same machine-number and checksum tests as in the empty-table
                ' branch, now applied to whichever row the refreshes left in place.
                If (Not Nr_Computador = Ds_Licenca) OrElse
                   (Not Nr_Computador = Mid(txt_NrLicencas.Text, 4, Len(txt_NrLicencas.Text))) OrElse
                   (Not Nr_Computador = Mid(txt_NrConexoes.Text, 4, Len(txt_NrConexoes.Text))) OrElse
                   (Not Nr_Computador = Mid(txt_DtExpiracao.Text, 11, Len(txt_DtExpiracao.Text))) OrElse
                   (Not VerificarCheckSum(tb_Licencas.Fields("NR_CNPJCPF").Value).Equals(tb_Licencas.Fields("CHECKSUM").Value)) Then
                    ' In this branch the mismatch message is always shown as a MsgBox, whatever
                    ' X_Mostrar_MsgBox is.
                    MsgBox("A Licença do Sistema não Confere com os dados de Registro." &
                           vbCrLf & vbCrLf & "Solicite sua Licença Novamente.", MsgBoxStyle.Critical, My.Application.Info.Title)
                    If tb_Licencas.State = 1 Then tb_Licencas.Close()
                    tb_Licencas = Nothing
                    Verifica_Licenca_Server = False
                    Exit Function
                End If
                ' Same finishing step as the empty-table branch: the live connection total
                ' replaces the decrypted field, and the prefixes are trimmed for display.
                txt_NrConexoes.Text = GetTotaisConexoesLicenciadas()
                txt_NrLicencas.Text = Mid(txt_NrLicencas.Text, 1, 3)
                txt_DtExpiracao.Text = Mid(txt_DtExpiracao.Text, 1, 10)
            End If
            ' Success path. The recordset is closed and released only here and in the early-exit
            ' branches.
            tb_Licencas.Close()
            tb_Licencas = Nothing
            Verifica_Licenca_Server = True
        Catch ex As Exception
            ' The exception text goes to the status strip and to the log, and the caller receives
            ' False.
            MudarLabeMenu(ex.Message)
            GravarLog(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates st_Menu through Invoke, so any thread can call it. The call blocks until the UI
    ''' thread has applied the text.
    ''' </summary>
    Public Sub MudarLabeMenu(ByVal conteudo As String)
        st_Menu.Invoke(Sub() st_Menu.Text = conteudo)
    End Sub

    ''' <summary>
    ''' Builds a progress sink for the stock recalculation. Progress(Of T) posts to the context
    ''' captured when it is created, and the handler also wraps its work in Me.Invoke. Each report
    ''' updates the process label, a "Processando: (current de total)" counter and the product
    ''' label.
    ''' </summary>
    Private Function CriarProgresso() As IProgress(Of DadosProgressoRecalculo)
        Return New Progress(Of DadosProgressoRecalculo)(Sub(p)
                                                            Me.Invoke(Sub()
                                                                          lbl_processo.Text = String.Concat("Processo Refazendo Kardex (", p.DescricaoProgesso, ")")
                                                                          st_Menu.Text = String.Concat("Processando: (" + p.CodigoRegistroAtual, " de ", p.QuantidadeRegistro, ")")
                                                                          st_Produto.Text = p.DescricaoRegistro
                                                                      End Sub)
                                                        End Sub)
    End Function

    Private Sub MudarLabelProcesso(ByVal conteudo As String)
        lbl_processo.Invoke(Sub() lbl_processo.Text = conteudo)
    End Sub

    Private Sub MudarLabelProduto(ByVal conteudo As String)
        st_Produto.Invoke(Sub() st_Produto.Text = conteudo)
    End Sub

    ''' <summary>
    ''' Sets only the maximum, so callers must set it before adding increments with
    ''' MudarValorProgressBar.
    ''' </summary>
    Private Sub MudarMaximoProgressBar(ByVal valor As Integer)
        ProgressBar.Invoke(Sub() ProgressBar.Maximum = valor)
    End Sub

    ''' <summary>
    ''' A value of 0 resets the bar, and any other value is added to the current position, so
    ''' callers pass increments. Example: with Maximum 100, three calls with 10 leave the bar at 30.
    ''' ProgressBar throws ArgumentOutOfRangeException if the total goes past Maximum.
    ''' </summary>
    Private Sub MudarValorProgressBar(ByVal valor As Integer)
        If valor = 0 Then
            ProgressBar.Invoke(Sub() ProgressBar.Value = 0)
        Else
            ProgressBar.Invoke(Sub() ProgressBar.Value += valor)
        End If
    End Sub

    ''' <summary>
    ''' Copies the integration error rows for the current company and branch into a daily text file,
    ''' then deletes those rows from the table. If the file write throws, the exception propagates
    ''' before the DELETE runs, so the rows stay in place.
    ''' </summary>
    Private Sub CriarArquivoLogErroIntegracaoMobile()

        ' The file name contains the day (dd-MM-yyyy), so every run on the same day appends to one
        ' file under the application's startup folder.
        Dim nomeArquivo As String = String.Format("Log Erro Integração Mobile {0}.txt", Format(DateTime.Now, "dd-MM-yyyy"))
        Dim diretorio As String = String.Format("{0}\Log_Integracao_Mobile", Application.StartupPath)
        Dim caminho As String = String.Format("{0}\{1}", diretorio, nomeArquivo)

        ' Only rows whose company and branch match the logged-in ones are exported. The same
        ' filter is used by the DELETE at the end.
        Dim logErroList = _InstanciaBancoContexto.EmpresasEcommerceLogErros _
            .Where(Function(logErro) logErro.CodigoEmpresa = _codigoEmpresaSistemaEmpresarial AndAlso
                                     logErro.CodigoFilial = _codigoFilialSistemaEmpresarial) _
            .Select(Function(logErro) logErro) _
            .ToList()

        Dim criadorLog As New StringBuilder
        Dim contador As Int32

        ' An empty list still writes one line saying there are no errors, so each run leaves a
        ' timestamped entry.
        If logErroList.Count > 0 Then

            contador = 1
            criadorLog.AppendLine(String.Format("Integração: {0}", DateTime.Now))
            For Each itemLog In logErroList
                Dim registroLog As New StringBuilder

                ' Each record becomes one line: a running number starting at 1, then the fields as
                ' "Name: value;" pairs inside parentheses.
                registroLog.Append(String.Format("{0} (Codigo: {1};", contador, itemLog.Codigo))
                registroLog.Append(String.Format("CodigoRegistro: {0};", itemLog.CodigoRegistro))
                registroLog.Append(String.Format("CodigoRegistroPai: {0};", itemLog.CodigoRegistroPai))
                registroLog.Append(String.Format("Erro: {0};", itemLog.Erro))
                registroLog.Append(String.Format("Retorno: {0};", itemLog.Retorno))
                registroLog.Append(String.Format("DataCadastro: {0};", itemLog.DataCadastro))
                registroLog.Append(String.Format("DataAtualizacao: {0};", itemLog.DataAtualizacao))
                registroLog.Append(String.Format("TipoServico: {0})", itemLog.TipoServico))
                criadorLog.AppendLine(registroLog.ToString())

                contador += 1
            Next

        Else
            criadorLog.AppendLine(String.Format("Não existe erros a serem listados... Integração: {0}", DateTime.Now))
        End If

        ' The folder is created on first use. CreateDirectory also creates any missing parent
        ' folders.
        If Not Directory.Exists(diretorio) Then
            Directory.CreateDirectory(diretorio)
        End If

        ' A new file receives the UTF-8 bytes of the block. An existing file has the block
        ' appended with WriteLine, which adds one extra line break after each run's block.
        If Not File.Exists(caminho) Then
            ' Create a file to write to.
            Using arq As FileStream = File.Create(caminho)
                Dim texto As Byte() = New UTF8Encoding(True).GetBytes(criadorLog.ToString())
                arq.Write(texto, 0, texto.Length)
                arq.Close()
            End Using

        Else
            Using writer As StreamWriter = New StreamWriter(caminho, True)
                writer.WriteLine(criadorLog.ToString())
                writer.Close()
            End Using
        End If

        ' Deletion happens only after the file has been written. The numeric codes are formatted
        ' directly into the statement, which uses the same company and branch filter as the query
        ' above.
        _InstanciaBancoContexto.ExecutarComando(String.Format("DELETE TBL_EMPRESAS_ECOMMERCE_LOG_ERROS WHERE CD_EMPRESA = {0} AND CD_FILIAL = {1}", _codigoEmpresaSistemaEmpresarial, _codigoFilialSistemaEmpresarial))

    End Sub

    ''' <summary>
    ''' Only arms the timer: the first Tick, and so the first scheduling decision, comes 30000 ms
    ''' (30 s) later.
    ''' </summary>
    Private Sub IniciarIntegracaoMercos()
        timIntegracaoMobile.Interval = 30000
        timIntegracaoMobile.Enabled = True
    End Sub

    ''' <summary>
    ''' Runs on the worker Task. Nothing happens unless both the application key and the company key
    ''' are configured. Each integration type runs only if its configuration flag is set, in this
    ''' fixed order: products, promotions, client export, client import, receivables, stock, orders,
    ''' invoice divergences. The log file is written last.
    ''' </summary>
    Private Sub IntegracaoAutomatizadaMobile()
        Try

            MudarLabelProcessoMobile("Integrando Dados Mobile...")
            Application.DoEvents()

            If Not String.IsNullOrEmpty(_configuracaoPedido.MobileChaveAplicacao) _
            AndAlso Not String.IsNullOrEmpty(_configuracaoPedido.MobileChaveEmpresa) Then

                ' The integration object gets the logged-in company, branch, login period and
                ' user, plus a fresh connection from _InstanciaBancoContexto, so it does not share
                ' the form's connection.
                Dim mercosMobile As New Mivorio.MercosMobile.MercosMobile(_codigoEmpresaSistemaEmpresarial,
                                                                          _codigoFilialSistemaEmpresarial,
                                                                          _dataLoginInicialSistemaEmpresarial,
                                                                          _dataLoginFinalSistemaEmpresarial,
                                                                          Variaveis.Codigo_Usuario,
                                                                          _configuracaoPedido.MobileChaveAplicacao,
                                                                          _configuracaoPedido.MobileChaveEmpresa,
                                                                          _InstanciaBancoContexto.ObterNovaConexao(),
                                                                          True)

                If _configuracaoPedido.IntegrarProdutosMercos Then
                    MudarLabelProcessoMobile("Integrando Mobile... (Produto)")
                    Application.DoEvents()
                    ' The products flag starts the run with EnumTipoIntegracao.TODAS, not with a
                    ' product-only type.
                    mercosMobile.ExecutarIntegracao(Mivorio.MercosMobile.Enumeradores.EnumTipoIntegracao.TODAS)
                End If

                If _configuracaoPedido.IntegrarPromocoesMercos Then
                    MudarLabelProcessoMobile("Integrando Mobile... (Promocao)")
                    Application.DoEvents()
                    mercosMobile.ExecutarIntegracao(Mivorio.MercosMobile.Enumeradores.EnumTipoIntegracao.PROMOCAO)
                End If

                If _configuracaoPedido.ExportarClientesMercos Then
                    MudarLabelProcessoMobile("Exportando Mobile... (Cliente)")
                    Application.DoEvents()
                    mercosMobile.ExecutarIntegracao(Mivorio.MercosMobile.Enumeradores.EnumTipoIntegracao.EXPORTANDO_CADASTRO_CLIENTE_MERCOS)
                End If

                If _configuracaoPedido.ImportarClientesMercos Then
                    MudarLabelProcessoMobile("Importando Mobile... (Cliente)")
                    Application.DoEvents()
                    mercosMobile.ExecutarIntegracao(Mivorio.MercosMobile.Enumeradores.EnumTipoIntegracao.CLIENTE)
                End If

                If _configuracaoPedido.IntegrarFinanceiroMercos Then
                    MudarLabelProcessoMobile("Integrando Mobile... (Financeiro)")
                    Application.DoEvents()
                    mercosMobile.ExecutarIntegracao(Mivorio.MercosMobile.Enumeradores.EnumTipoIntegracao.CONTAS_RECEBER)
                End If

                If _configuracaoPedido.IntegrarEstoqueMercos Then
                    MudarLabelProcessoMobile("Integrando Mobile... (Estoque)")
                    Application.DoEvents()
                    mercosMobile.ExecutarIntegracao(Mivorio.MercosMobile.Enumeradores.EnumTipoIntegracao.ESTOQUE)
                End If

                If _configuracaoPedido.IntegrarPedidosMercos Then
                    MudarLabelProcessoMobile("Integrando Mobile... (Pedido)")
                    Application.DoEvents()
                    mercosMobile.ExecutarIntegracao(Mivorio.MercosMobile.Enumeradores.EnumTipoIntegracao.PEDIDO)
                End If

                If _configuracaoPedido.IntegrarNotasFiscaisMercos Then
                    MudarLabelProcessoMobile("Integrando Mobile... (Notas Fiscais)")
                    Application.DoEvents()
                    mercosMobile.ExecutarIntegracao(Mivorio.MercosMobile.Enumeradores.EnumTipoIntegracao.IMPORTAR_DIVERGENCIA_NOTA_FISCAL_MOBILE)
                End If

                MudarLabelProcessoMobile("Gerando arquivo Log Mobile...")
                Application.DoEvents()

                ' The log export and the table cleanup run even when every flag is off, as long as
                ' both keys are present.
                CriarArquivoLogErroIntegracaoMobile()

                MudarLabelProcessoMobile("")
                Application.DoEvents()


            End If

        Catch ex As Exception
            ' Errors are caught here, so the Task still ends and its continuation still
            ' reschedules the next run.
            Trata_Erros(ex.Message)
            GravarLog(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Marshals through lblProcessoMobile.Invoke, because IntegracaoAutomatizadaMobile calls it
    ''' from the worker Task.
    ''' </summary>
    Private Sub MudarLabelProcessoMobile(ByVal conteudo As String)
        lblProcessoMobile.Invoke(Sub() lblProcessoMobile.Text = conteudo)
    End Sub

    ''' <summary>
    ''' The timer stays enabled, so this check repeats on every tick. In daily mode a run starts
    ''' once the stored next-run date is now or earlier. In hourly mode a run starts only while the
    ''' permission flag is set. Either way, VerificarThreadIntegracaoAutomatizadaMobile prevents a
    ''' second overlapping run.
    ''' </summary>
    Private Sub timIntegracaoMobile_Tick(sender As Object, e As EventArgs) Handles timIntegracaoMobile.Tick
        Try

            If _integracaoAutomatizadaMobile = Mivorio.Empresarial.Bibliotecas.Geral.Utils.PeriodicidadeIntegracao.Diaria Then
                ' Example: after a run at 09:00, ValidarIntegracaoAutomatizadaMobile stores 09:00
                ' of the next day. Every tick before that compares greater than zero and does
                ' nothing.
                If DateTime.Compare(My.Settings.dataUltimaIntegracaoMobile, DateTime.Now) <= 0 Then
                    VerificarThreadIntegracaoAutomatizadaMobile()
                End If

            ElseIf _integracaoAutomatizadaMobile = Mivorio.Empresarial.Bibliotecas.Geral.Utils.PeriodicidadeIntegracao.Horaria Then

                If _permissaoIntegracaoAutomatizadaMobile Then
                    VerificarThreadIntegracaoAutomatizadaMobile()
                End If

            End If


        Catch ex As Exception
            GravarLog(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Called from the Task continuation through Me.Invoke, so it runs on the UI thread. It sets
    ''' the permission flag back to True, then schedules the next run according to the periodicity.
    ''' </summary>
    Private Sub ValidarIntegracaoAutomatizadaMobile()

        _permissaoIntegracaoAutomatizadaMobile = True

        If _integracaoAutomatizadaMobile = Mivorio.Empresarial.Bibliotecas.Geral.Utils.PeriodicidadeIntegracao.Diaria Then
            ' Daily mode: the next allowed run is exactly one day from now. The Tick handler
            ' compares against this value.
            My.Settings.dataUltimaIntegracaoMobile = DateTime.Now.AddDays(1)

        ElseIf _integracaoAutomatizadaMobile = Mivorio.Empresarial.Bibliotecas.Geral.Utils.PeriodicidadeIntegracao.Horaria Then
            ' Hourly mode: the interval in milliseconds comes from the hour and minute of the
            ' stored date, and its day part is ignored. Example: a stored time of 02:15 gives
            ' (2*3600 + 15*60)*1000 = 8,100,000 ms, which is 135 minutes. Invoke from the UI
            ' thread runs the delegate synchronously.
            Me.Invoke(Sub()
                          timIntegracaoMobile.Interval = ((((Convert.ToDateTime(My.Settings.dataUltimaIntegracaoMobile)).Hour * 60) * 60) * 1000) +
                                                         (((Convert.ToDateTime(My.Settings.dataUltimaIntegracaoMobile)).Minute * 60) * 1000)
                      End Sub)

        End If

        ' Re-enabling the timer also restarts its count, so the new interval is measured from this
        ' point.
        Me.Invoke(Sub()
                      timIntegracaoMobile.Enabled = True
                  End Sub)

    End Sub

    ''' <summary>
    ''' Starts the integration on a new Task unless the previous one is still running. The
    ''' permission flag is cleared first, so hourly ticks stay idle until the continuation sets it
    ''' again.
    ''' </summary>
    Private Sub VerificarThreadIntegracaoAutomatizadaMobile()

        If _processoIntegracaoAutomatizadaMobile Is Nothing OrElse _processoIntegracaoAutomatizadaMobile.Status <> TaskStatus.Running Then
            _permissaoIntegracaoAutomatizadaMobile = False

            _processoIntegracaoAutomatizadaMobile =
                New Task(Sub()
                             IntegracaoAutomatizadaMobile()
                         End Sub)
            _processoIntegracaoAutomatizadaMobile.Start()
            ' The continuation runs on a thread-pool thread, which is why it goes back to the form
            ' through Me.Invoke before rescheduling.
            _processoIntegracaoAutomatizadaMobile.ContinueWith(Sub(t)

                                                                   ' IsCompleted is True for success, fault and
                                                                   ' cancellation, so rescheduling happens whatever the
                                                                   ' outcome.
                                                                   If t.IsCompleted Then
                                                                       Me.Invoke(Sub()
                                                                                     ValidarIntegracaoAutomatizadaMobile()
                                                                                 End Sub)
                                                                   End If

                                                               End Sub)

        End If

    End Sub

End Class
