Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports ADODB
Imports Mivorio.Empresarial.DBO
Imports Mivorio.Empresarial.Negocios
Imports Mivorio.Empresarial.Utilitarios.DadosConexao
Imports Ninject

Partial Public Class frm_Principal

    Private _bloqueioInstancia As FileStream

    ''' <summary>
    ''' Reads the user and the encrypted password of the chosen connection from
    ''' conexao_gerenciador.xml, opens CnBanco and joins the framework to the same database.
    ''' </summary>
    Private Sub Abre_Link()
        Dim X_Crypto As New Cryptografia
        Dim doc As New XmlDocument
        doc.Load(My.Application.Info.DirectoryPath & "\conexao_gerenciador.xml")
        Dim node As XmlNode = doc.SelectSingleNode("//conection_" & txt_Servidor.Text)

        nomeBancoDeDados = txt_Database.Text
        User_DB = node.SelectSingleNode("user").InnerText
        Senha_DB = X_Crypto.clsCrypto(node.SelectSingleNode("password").InnerText, False)

        ' The connection dialog's test leaves CnBanco open on the values it tried.
        If CnBanco.State = ObjectStateEnum.adStateOpen Then CnBanco.Close()
        CnBanco.CursorLocation = CursorLocationEnum.adUseClient
        CnBanco.ConnectionString = "Provider=SQLOLEDB.1;Password = " & Senha_DB & ";Persist Security Info = True; User ID = " & User_DB & " ;Initial Catalog = " & nomeBancoDeDados & "; Data Source = " & Endereco_Conexao
        CnBanco.Open()

        InjetarDependencias(CnBanco.ConnectionString)
        ResolverDependencias()
    End Sub

    ''' <summary>
    ''' False when another nServerApp process is already running from this folder: the running copy
    ''' holds a lock on nServerApp.lock for as long as it lives.
    ''' </summary>
    Private Function Busca_Programa_Aberto() As Boolean
        Try
            _bloqueioInstancia = New FileStream(My.Application.Info.DirectoryPath & "\nServerApp.lock", FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
            _bloqueioInstancia.Lock(0, 1)
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks the licence server for the licence of this company's CNPJ/CPF and writes it into
    ''' TBL_CONFIGURACOES_PERSONALIZACAO. It asks at most once in 20 days: callers that need it now
    ''' backdate My.Settings.DataUltimaAtualizacao first. When the server can't be reached or has
    ''' no licence for the company, it says so, logs it and writes nothing.
    ''' </summary>
    Friend Sub Get_Licenca(ByVal X_Mostrar_MsgBox As Boolean)
        If DateDiff(DateInterval.Day, My.Settings.DataUltimaAtualizacao, Now) < 20 Then Exit Sub

        Try
            MudarLabeMenu("Aguarde... Obtendo Licença do Sistema.")
            Dim crypto As New Cryptografia
            Dim cnpjCriptografado As String = If(String.IsNullOrEmpty(_encryptedTaxId), crypto.clsCrypto(frm_Licenciamento.txt_NrCNPJ.Text, True), _encryptedTaxId)

            VerificarEInstanciarConexao()
            Dim licenca As New DataTable
            Using comando As New SqlCommand("SELECT * FROM TBL_CONFIGURACOES_PERSONALIZACAO WHERE NR_CNPJCPF = @NR_CNPJCPF", cnBancoLiberacoes)
                comando.Parameters.AddWithValue("@NR_CNPJCPF", cnpjCriptografado)
                licenca.Load(comando.ExecuteReader())
            End Using
            cnBancoLiberacoes.Close()
            If licenca.Rows.Count = 0 Then Throw New Exception("Nenhuma licença para este CNPJ/CPF.")

            Dim colunas = licenca.Columns.Cast(Of DataColumn).Where(Function(coluna) coluna.ColumnName.ToUpper() <> "CD_ID").ToList()
            Dim inserir As New ADODB.Command With {.ActiveConnection = CnBanco,
                .CommandText = "INSERT INTO DBO.TBL_CONFIGURACOES_PERSONALIZACAO (" & String.Join(", ", colunas.Select(Function(coluna) coluna.ColumnName)) & ") VALUES (" & String.Join(", ", colunas.Select(Function(coluna) "?")) & ")"}
            For Each coluna In colunas
                inserir.Parameters.AddWithValue(coluna.ColumnName, licenca.Rows(0)(coluna))
            Next
            CnBanco.BeginTrans()
            CnBanco.Execute("DELETE FROM DBO.TBL_CONFIGURACOES_PERSONALIZACAO")
            inserir.Execute()
            CnBanco.CommitTrans()

            My.Settings.DataUltimaAtualizacao = Now
            My.Settings.Save()
            MudarLabeMenu("Pronto.")
        Catch ex As Exception
            Dim mensagem As String = "Não foi Possível Obter a Licença no Servidor de Licenças: " & ex.Message
            If X_Mostrar_MsgBox = True Then
                MsgBox(mensagem, MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Else
                lbl_Mensagens.Text = mensagem
            End If
            GravarLog(mensagem)
        End Try
    End Sub

    ''' <summary>The licensed connections: the count part of the decrypted NR_ACESSOS_LIBERADOS.</summary>
    Private Function GetTotaisConexoesLicenciadas() As String
        Return Mid(txt_NrConexoes.Text, 1, 3)
    End Function

    ''' <summary>"Atualizar ou Obter Licença de Uso": asks the licence server now and checks again.</summary>
    Private Sub btn_Licenca_Click(sender As Object, e As EventArgs) Handles btn_Licenca.Click
        My.Settings.DataUltimaAtualizacao = DateTime.Now.AddDays(-20)
        My.Settings.Save()
        Get_Licenca(True)
        If Verifica_Licenca_Server(True) Then Get_Personalizacao(txt_Empresa.Text)
    End Sub

    ''' <summary>
    ''' Every 30 minutes the licence is checked again, silently; when it no longer holds or has
    ''' expired, the server is marked inactive and the program ends.
    ''' </summary>
    Private Sub tLicenca_Tick(sender As Object, e As EventArgs) Handles tLicenca.Tick
        If Verifica_Licenca_Server(False) AndAlso CDate(Busca_DataHora_Servidor(1)) <= CDate(txt_DtExpiracao.Text) Then Exit Sub

        Dim X_Crypto As New Cryptografia
        CnBanco.Execute("UPDATE DBO.TBL_CONFIGURACOES_SERVER_APP SET X_SERVER_ATIVO = '" & X_Crypto.clsCrypto("0", True) & "'")
        X_Fechar = True
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Fetches the day's currency quotes and then updates the currencies with them, one run at a
    ''' time; a failed fetch is logged and leaves the currencies as they were.
    ''' </summary>
    Private Sub timCotacaoMoedas_Tick(sender As Object, e As EventArgs) Handles timCotacaoMoedas.Tick
        If Not IsThreadLivre(_processoBuscaCotacao) OrElse Not IsThreadLivre(_processoAtualizaMoeda) Then Exit Sub

        Dim servico As New Mivorio.Empresarial.Negocios.Financeiro.CotacaoMoedaServico(RepositorioBaseEmpresarial.ObterInstancia)
        Dim busca = servico.BuscarCotacoesAsync()
        _processoBuscaCotacao = busca
        _processoAtualizaMoeda = busca.ContinueWith(Sub(t)
                                                        If t.IsFaulted Then
                                                            GravarLog("Cotação de Moedas: " & t.Exception.GetBaseException().Message)
                                                        Else
                                                            servico.AtualizarMoedas(t.Result)
                                                        End If
                                                    End Sub)
    End Sub

    ''' <summary>Bills the released notes in a task of its own, as "Faturar" does, one run at a time.</summary>
    Private Sub timFaturamentoAgrupado_Tick(sender As Object, e As EventArgs) Handles timFaturamentoAgrupado.Tick
        If Not IsThreadLivre(_processoFaturamentoAgrupado) Then Exit Sub

        _processoFaturamentoAgrupado = Task.Run(
            Sub()
                Dim notas = New Faturamento.FaturamentoAgrupadoAutomaticoServico(IoC.Kernel.Get(Of Mivorio.Empresarial.BD.BancoContexto)()).ObterNotasFiscais()
                Call New FaturamentoAgrupadoServico().FaturarNotas(notas)
            End Sub)
    End Sub

    ''' <summary>"Faturamento Agrupado": the grouped-invoicing settings and the notes it will bill.</summary>
    Private Sub btnFaturamento_Click(sender As Object, e As EventArgs) Handles btnFaturamento.Click
        frmFaturamentoAgrupado.ShowDialog()
    End Sub

    Private Sub CarregarConfiguracoesIniciaisEmpresarial()
        DefinirConfiguracoesBaseEmpresarial()
    End Sub

    ''' <summary>Starts the stock update when the previous run is done.</summary>
    Private Sub VerificarThreadAtualizacaoEstoque()
        If IsThreadLivre(_processoAtualizacaoEstoque) Then
            _processoAtualizacaoEstoque = Atualiza_Estoque()
        End If
    End Sub

    Private Sub HabilitarBI(habilitar As Boolean, minutos As Integer)
        timEmpBIConnector.Interval = minutos * 60000
        timEmpBIConnector.Enabled = habilitar
    End Sub

    ''' <summary>Where the reports connect: the program's own connection.</summary>
    Private Function ObterConexaoRelatorio() As ConexaoDados
        Return New ConexaoDados With {.Servidor = Endereco_Conexao, .BancoDados = nomeBancoDeDados, .Usuario = User_DB, .Senha = Senha_DB}
    End Function

    ''' <summary>True from the configured export hour on (NR_HORA_EXPORTACAO_ARQUIVOS); False when none is set.</summary>
    Private Function ValidarConfiguracaoHoraExportacao() As Boolean
        Dim hora As String = Busca_Campo_Tabela("NR_HORA_EXPORTACAO_ARQUIVOS", "TBL_CONFIGURACOES_PADRAO_SISTEMA", "")
        Return IsNumeric(hora) AndAlso Now.Hour >= CInt(hora)
    End Function

    ''' <summary>The items of cancelled issued notes whose stock movement is still in the ledger.</summary>
    Private Function RetornarComandoSqlNotasEmitidasCanceladas() As String
        Return "SELECT CAST(N.DT_CANCELAMENTO AS DATE) AS DataEmissaoCancelamento, CAST(N.DT_EMISSAO AS DATE) AS DataEmissaoNota, N.CD_OPERACAO AS CodigoOperacao, " &
               "N.CD_EMPRESA AS CodigoEmpresa, N.CD_NOTA AS CodigoNota, I.CD_ID AS CodigoIdItem, N.CD_FILIAL AS CodigoFilial, I.CD_MATERIAL AS CodigoMaterial, " &
               "I.CD_LOTE AS CodigoLote, I.CD_ALMOXARIFADO AS CodigoAlmoxarifado " &
               "FROM TBL_NOTAS_EMITIDAS N JOIN TBL_NOTAS_EMITIDAS_ITENS I ON I.CD_NOTA = N.CD_NOTA " &
               "WHERE N.DT_CANCELAMENTO IS NOT NULL AND EXISTS (SELECT 1 FROM TBL_MATERIAIS_KARDEX_ESTOQUE K " &
               "WHERE K.CD_ORIGEM IN (2, 43) AND K.CD_LANCAMENTO = N.CD_NOTA AND K.CD_ITEM = I.CD_ID)"
    End Function

    ''' <summary>The items of cancelled billing notes whose stock movement is still in the ledger.</summary>
    Private Function RetornarComandoSqlNotasFaturamentoCanceladas() As String
        Return "SELECT CAST(N.DT_CANCELAMENTO AS DATE) AS DataEmissaoCancelamento, CAST(N.DT_EMISSAO AS DATE) AS DataEmissaoNota, " &
               "N.CD_EMPRESA AS CodigoEmpresa, N.CD_LANCAMENTO AS CodigoNota, I.CD_ID AS CodigoIdItem, N.CD_FILIAL AS CodigoFilial, I.CD_MATERIAL AS CodigoMaterial, " &
               "I.CD_LOTE AS CodigoLote, I.CD_ALMOXARIFADO AS CodigoAlmoxarifado " &
               "FROM TBL_NOTAS_FATURAMENTO N JOIN TBL_NOTAS_FATURAMENTO_ITENS I ON I.CD_LANCAMENTO = N.CD_LANCAMENTO " &
               "WHERE N.DT_CANCELAMENTO IS NOT NULL AND EXISTS (SELECT 1 FROM TBL_MATERIAIS_KARDEX_ESTOQUE K " &
               "WHERE K.CD_ORIGEM = 41 AND K.CD_LANCAMENTO = N.CD_LANCAMENTO AND K.CD_ITEM = I.CD_ID)"
    End Function

    Private Shared Function Consultar(conexaoBanco As Connection, sql As String, ParamArray valores As Object()) As Recordset
        Dim comando As New Command With {.ActiveConnection = conexaoBanco, .CommandText = sql}
        For Each valor In valores
            comando.Parameters.AddWithValue("", valor)
        Next
        Return comando.Execute()
    End Function

    ''' <summary>Audits the two ledgers once in the audit hour.</summary>
    Private Sub Verifica_Estoque_Kardex(ByRef cn As Connection)
        Auditoria_Produto(cn)
        X_Conferir_Estoque = False
    End Sub

    Private Function Atualiza_Custo(ByRef conexaoBanco As Connection,
                                    ByVal Cd_Empresa As Long,
                                    ByVal Cd_Material As Long,
                                    ByVal Dt_Movimento As Date,
                                    ByVal Cd_Filial As Long,
                                    ByVal Cd_Lancamento As Long,
                                    ByVal Cd_Origem As Long,
                                    ByVal Cd_Id_Item_lancamento As Long,
                                    Optional ByVal Cd_ContadorAuxiliar As Long = 0,
                                    Optional ByVal X_Saldo_Diferente As Boolean = False) As Boolean
        ' The cost-ledger twin of Atualiza_Estoque_Produto: numbers the document item's pending rows
        ' of TBL_MATERIAIS_KARDEX_CUSTO after the material's last counter, with running balances.
        Try
            MudarLabeMenu("BUSCANDO VALORES INICIAIS - CUSTO.")
            Dim ultimo = Consultar(conexaoBanco, "SELECT TOP 1 CD_CONTADOR, NR_SALDO FROM DBO.TBL_MATERIAIS_KARDEX_CUSTO WHERE CD_EMPRESA = ? AND CD_FILIAL = ? AND CD_MATERIAL = ? AND CD_CONTADOR IS NOT NULL ORDER BY CD_CONTADOR DESC", Cd_Empresa, Cd_Filial, Cd_Material)
            Dim contador As Long = 0, saldo As Double = 0
            If ultimo.RecordCount > 0 Then
                contador = If(Cd_ContadorAuxiliar = 0, CLng(ultimo.Fields("CD_CONTADOR").Value), Cd_ContadorAuxiliar - 1)
                saldo = ultimo.Fields("NR_SALDO").Value
            End If

            Dim pendentes = Consultar(conexaoBanco, "SELECT CD_ID, CD_ORIGEM, NR_ENTRADA, NR_SAIDA, X_ESTOQUE FROM DBO.TBL_MATERIAIS_KARDEX_CUSTO WHERE CD_CONTADOR IS NULL AND CD_ORIGEM = ? AND CD_LANCAMENTO = ? AND CD_EMPRESA = ? AND CD_FILIAL = ? AND CD_MATERIAL = ? AND CD_ITEM = ? ORDER BY CD_ID",
                                      Cd_Origem, Cd_Lancamento, Cd_Empresa, Cd_Filial, Cd_Material, Cd_Id_Item_lancamento)
            While Not pendentes.EOF
                Dim anterior = saldo
                If pendentes.Fields("X_ESTOQUE").Value Then
                    saldo = If(pendentes.Fields("CD_ORIGEM").Value = 99, pendentes.Fields("NR_ENTRADA").Value, saldo + pendentes.Fields("NR_ENTRADA").Value - pendentes.Fields("NR_SAIDA").Value)
                End If
                contador += 1
                MudarLabeMenu("ATUALIZANDO CUSTO.")
                Consultar(conexaoBanco, "UPDATE DBO.TBL_MATERIAIS_KARDEX_CUSTO SET CD_CONTADOR = ?, NR_ANTERIOR = ?, NR_SALDO = ? WHERE CD_ID = ?", contador, anterior, saldo, pendentes.Fields("CD_ID").Value)
                pendentes.MoveNext()
            End While
            pendentes.Close()
            Return True
        Catch ex As Exception
            conexaoBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Custo', '" & Replace(ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodInfo.GetCurrentMethod().Name & "','')")
            MudarLabeMenu("Ocorreu Erro. Verifique o Tabela de Log. " & ex.Message)
            Return False
        End Try
    End Function

End Class
