Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>The stock processing of timProcessamentoEstoque, behind the licence check.</summary>
<Collection("Programa")>
Public Class EstoqueTests

    ''' <summary>
    ''' Empties every table the stock process touches, then seeds one purchase entry (document 10,
    ''' 10 units of material 7 on 1 December) and one invoice (document 20, 4 units on 2 December)
    ''' for company 1, branch 1.
    ''' </summary>
    Private Shared Sub Limpar()
        For Each tabela In {"TBL_MATERIAIS_KARDEX_ESTOQUE", "TBL_MATERIAIS_KARDEX_CUSTO", "TBL_MATERIAIS_ESTOQUE", "TBL_MATERIAIS_ESTOQUE_FILA",
                            "TBL_COMPRAS_NOTAFISCAL_ENTRADA", "TBL_COMPRAS_NOTAFISCAL_ENTRADA_ITENS", "TBL_NOTAS_FATURAMENTO", "TBL_NOTAS_FATURAMENTO_ITENS",
                            "TBL_CONFIGURACOES_PADRAO_SISTEMA", "TBL_HISTORICO_ERROS", "TBL_MATERIAIS_KARDEX_ESTOQUE_ALMOXARIFADO", "TBL_MATERIAIS_ALMOXARIFADOS"}
            Executar("DELETE FROM " & tabela)
        Next
        Executar("INSERT INTO TBL_COMPRAS_NOTAFISCAL_ENTRADA (CD_ENTRADA, CD_EMPRESA, CD_FILIAL, DT_ENTRADA) VALUES (10, 1, 1, '2026-12-01')")
        Executar("INSERT INTO TBL_COMPRAS_NOTAFISCAL_ENTRADA_ITENS (CD_ID, CD_ENTRADA, CD_MATERIAL, NR_QUANTIDADE) VALUES (1, 10, 7, 10)")
        Executar("INSERT INTO TBL_NOTAS_FATURAMENTO (CD_LANCAMENTO, CD_EMPRESA, CD_FILIAL, DT_EMISSAO) VALUES (20, 1, 1, '2026-12-02')")
        Executar("INSERT INTO TBL_NOTAS_FATURAMENTO_ITENS (CD_ID, CD_LANCAMENTO, CD_MATERIAL, NR_QUANTIDADE) VALUES (1, 20, 7, 4)")
    End Sub

    ''' <summary>
    ''' Queues one movement of item 1 of material 7 for company 1, branch 1. The tests pair origin 1
    ''' with purchase entry 10 and origin 41 with invoice 20, and the date serves as both the kardex
    ''' date and the entry time.
    ''' </summary>
    Private Shared Sub Enfileirar(origem As Integer, lancamento As Integer, data As String)
        Executar("INSERT INTO TBL_MATERIAIS_ESTOQUE_FILA (CD_EMPRESA, CD_FILIAL, CD_ORIGEM, CD_LANCAMENTO, CD_ID_ITEM_LANCAMENTO, CD_MATERIAL, DT_MOVKARDEX, DT_HORA_LCTO) " &
                 "VALUES (1, 1, " & origem & ", " & lancamento & ", 1, 7, '" & data & "', '" & data & "')")
    End Sub

    ''' <summary>One tick of timProcessamentoEstoque, waiting for the stock update it starts.</summary>
    Private Shared Sub Tick(principal As frm_Principal)
        ' The handler gets the form's own timer as sender, as a real tick would.
        Chamar(principal, "timProcessamentoEstoque_Tick", principal.timProcessamentoEstoque, EventArgs.Empty)
        Dim processo = CType(Campo(principal, "_processoAtualizacaoEstoque"), Task)
        ' Polls while pumping messages instead of calling Wait, so the UI thread stays free for
        ' anything the task sends back to it, such as the st_Produto text the first test records.
        Do Until processo.IsCompleted
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        ' One more pass handles messages posted just before the task finished.
        Application.DoEvents()
    End Sub

    Private Shared Function Livro(tabela As String) As String
        ' Joins each ledger row as origin:counter:balance in counter order, using PostgreSQL's
        ' string_agg, || and ::integer, for example 1:1:10 41:2:6.
        Return CStr(Consultar("SELECT string_agg(CD_ORIGEM || ':' || CD_CONTADOR || ':' || NR_SALDO::integer, ' ' ORDER BY CD_CONTADOR) FROM " & tabela))
    End Function

    <Fact>
    Public Sub CompraEVendaNaFila_ViramKardexNumeradoNosDoisLivrosEEstoqueDisponivel()
        Limpar()
        Enfileirar(1, 10, "2026-12-01")
        Enfileirar(41, 20, "2026-12-02")
        Dim processos As New List(Of String)

        Call New Dialogos().Executar(Sub()
                                         Dim principal = PorTrasDaLicenca()
                                         Chamar(principal, "Verifica_DateFormat")
                                         ' Records each status text the process shows, so the test
                                         ' can check that it names the material, branch, document
                                         ' and origin being posted.
                                         AddHandler principal.st_Produto.TextChanged, Sub() processos.Add(principal.st_Produto.Text)
                                         Tick(principal)
                                     End Sub)

        ' The purchase comes first with counter 1 and balance 10, then the sale of 4 with counter
        ' 2 and balance 10 - 4 = 6. Both ledgers must agree.
        Assert.Equal("1:1:10 41:2:6", Livro("TBL_MATERIAIS_KARDEX_ESTOQUE"))
        Assert.Equal("1:1:10 41:2:6", Livro("TBL_MATERIAIS_KARDEX_CUSTO"))
        ' Available stock follows the last balance, 6.
        Assert.Equal(6, CInt(Consultar("SELECT NR_ESTOQUE_DISPONIVEL FROM TBL_MATERIAIS_ESTOQUE WHERE CD_MATERIAL = 7")))
        Assert.Contains(processos, Function(texto) texto.StartsWith("PRODUTO: 7   FILIAL: 1. LANCAMENTO : 20 ORIGEM: 41"))
        ' Every queued movement must be marked processed.
        Assert.Equal(0, CInt(Consultar("SELECT COUNT(*) FROM TBL_MATERIAIS_ESTOQUE_FILA WHERE X_OK = 0")))
    End Sub

    ''' <summary>
    ''' All ticks run on one frm_Principal. Each action runs on the UI thread just before its own
    ''' tick, so an empty action gives a plain first tick.
    ''' </summary>
    Private Shared Sub Processar(ParamArray ticks As Action(Of frm_Principal)())
        Call New Dialogos().Executar(Sub()
                                         Dim principal = PorTrasDaLicenca()
                                         Chamar(principal, "Verifica_DateFormat")
                                         For Each antes In ticks
                                             antes(principal)
                                             Tick(principal)
                                         Next
                                     End Sub)
    End Sub

    <Fact>
    Public Sub KardexSemContador_ENumeradoNumTickSeguinte()
        Limpar()
        Enfileirar(1, 10, "2026-12-01")
        Enfileirar(41, 20, "2026-12-02")

        ' The first tick posts documents 10 and 20. The second action adds invoice 21, with ledger
        ' rows written directly and without counter or balance.
        Processar(Sub(principal) Return,
                  Sub(principal)
                      Executar("INSERT INTO TBL_NOTAS_FATURAMENTO (CD_LANCAMENTO, CD_EMPRESA, CD_FILIAL, DT_EMISSAO) VALUES (21, 1, 1, '2026-12-03')")
                      Executar("INSERT INTO TBL_NOTAS_FATURAMENTO_ITENS (CD_ID, CD_LANCAMENTO, CD_MATERIAL, NR_QUANTIDADE) VALUES (2, 21, 7, 1)")
                      For Each tabela In {"TBL_MATERIAIS_KARDEX_ESTOQUE", "TBL_MATERIAIS_KARDEX_CUSTO"}
                          Executar("INSERT INTO " & tabela & " (CD_EMPRESA, CD_FILIAL, CD_ORIGEM, CD_LANCAMENTO, CD_ITEM, CD_MATERIAL, DT_LANCAMENTO, NR_ENTRADA, NR_SAIDA) VALUES (1, 1, 41, 21, 2, 7, '2026-12-03', 0, 1)")
                      Next
                  End Sub)

        ' The raw rows get counter 3 and balance 6 - 1 = 5 on the following tick.
        Assert.Equal("1:1:10 41:2:6 41:3:5", Livro("TBL_MATERIAIS_KARDEX_ESTOQUE"))
        Assert.Equal("1:1:10 41:2:6 41:3:5", Livro("TBL_MATERIAIS_KARDEX_CUSTO"))
    End Sub

    <Fact>
    Public Sub NotaCanceladaNoDiaDaEmissao_DevolveOEstoque()
        Limpar()
        Enfileirar(1, 10, "2026-12-01")
        Enfileirar(41, 20, "2026-12-02")

        ' After the sale is posted, invoice 20 is cancelled on its own emission day, 2 December,
        ' before the second tick.
        Processar(Sub(principal) Return,
                  Sub(principal) Executar("UPDATE TBL_NOTAS_FATURAMENTO SET DT_CANCELAMENTO = '2026-12-02 15:00' WHERE CD_LANCAMENTO = 20"))

        ' The sale's ledger rows are removed and its 4 units return, which leaves the purchase's
        ' 10 available.
        Assert.Equal(0, CInt(Consultar("SELECT COUNT(*) FROM TBL_MATERIAIS_KARDEX_ESTOQUE WHERE CD_ORIGEM = 41")))
        Assert.Equal(10, CInt(Consultar("SELECT NR_ESTOQUE_DISPONIVEL FROM TBL_MATERIAIS_ESTOQUE WHERE CD_MATERIAL = 7")))
    End Sub

    <Fact>
    Public Sub MaterialNaAuditoriaAuxiliar_ComContadorRepetido_ERenumeradoESaiDaLista()
        Limpar()
        Executar("DELETE FROM TMP_MATERIAIS_AUDITORIA_AUXILIAR")
        Enfileirar(1, 10, "2026-12-01")
        Enfileirar(41, 20, "2026-12-02")

        Processar(Sub(principal) Return,
                  Sub(principal)
                      ' Both ledgers now hold two rows with counter 1. The material is listed for
                      ' audit, with a warehouse movement of 10 units into warehouse 3.
                      Executar("UPDATE TBL_MATERIAIS_KARDEX_ESTOQUE SET CD_CONTADOR = 1")
                      Executar("UPDATE TBL_MATERIAIS_KARDEX_CUSTO SET CD_CONTADOR = 1")
                      Executar("INSERT INTO TMP_MATERIAIS_AUDITORIA_AUXILIAR (CD_MATERIAL, CD_FILIAL) VALUES (7, 1)")
                      Executar("INSERT INTO TBL_MATERIAIS_KARDEX_ESTOQUE_ALMOXARIFADO (CD_ALMOXARIFADO, CD_MATERIAL, CD_ORIGEM, CD_LANCAMENTO, CD_FILIAL, NR_ENTRADA, NR_SAIDA) VALUES (3, 7, 1, 10, 1, 10, 0)")
                  End Sub)

        ' The repeated counters are renumbered back to 1 and 2 in date order, with the same
        ' balances.
        Assert.Equal("1:1:10 41:2:6", Livro("TBL_MATERIAIS_KARDEX_ESTOQUE"))
        ' The warehouse balance is rebuilt from its kardex: 10 in and 0 out.
        Assert.Equal(10, CInt(Consultar("SELECT NR_SALDO FROM TBL_MATERIAIS_ALMOXARIFADOS WHERE CD_ALMOXARIFADO = 3 AND CD_MATERIAL = 7")))
        ' The material leaves the audit list, and no error is logged while this happens.
        Assert.Equal(0, CInt(Consultar("SELECT COUNT(*) FROM TMP_MATERIAIS_AUDITORIA_AUXILIAR")))
        Assert.Equal(0, CInt(Consultar("SELECT COUNT(*) FROM TBL_HISTORICO_ERROS")))
    End Sub

    <Fact>
    Public Sub ConexaoQueNaoAbreNumTick_NaoTravaOsTicksSeguintes()
        Limpar()
        Enfileirar(1, 10, "2026-12-01")
        Dim conexao As String = Nothing

        ' The first tick runs with the password text in the connection string replaced, so the
        ' connection cannot open. The second action restores the original string.
        Processar(Sub(principal)
                      conexao = CnBanco.ConnectionString
                      CnBanco.ConnectionString = conexao.Replace(Senha, "errada")
                  End Sub,
                  Sub(principal) CnBanco.ConnectionString = conexao)

        ' The purchase is posted on the second tick, so the failed first tick left nothing that
        ' blocks later ones.
        Assert.Equal("1:1:10", Livro("TBL_MATERIAIS_KARDEX_ESTOQUE"))
    End Sub

    ''' <summary>
    ''' Builds a ledger row of material 7, item 1 and company 1, with explicit counter and balance
    ''' and zero quantities in and out.
    ''' </summary>
    Private Shared Function Lancamento(tabela As String, filial As Integer, origem As Integer, documento As Integer, data As String, contador As Integer, saldo As Integer) As String
        Return "INSERT INTO " & tabela & " (CD_EMPRESA, CD_FILIAL, CD_ORIGEM, CD_LANCAMENTO, CD_ITEM, CD_MATERIAL, DT_LANCAMENTO, NR_ENTRADA, NR_SAIDA, CD_CONTADOR, NR_SALDO) " &
               "VALUES (1, " & filial & ", " & origem & ", " & documento & ", 1, 7, '" & data & "', 0, 0, " & contador & ", " & saldo & ")"
    End Function

    ''' <summary>
    ''' Branch 1's ledgers numbered 1, 2, 3 in both (an opening row of 30 November, then the two
    ''' documents by a tick), changed by the given SQL, then audited from the queue with the cut-off
    ''' on 30 November.
    ''' </summary>
    Private Shared Sub Auditar(ParamArray alteracoes As String())
        Limpar()
        Executar("DELETE FROM TMP_MATERIAIS_MANUTENCAO_ESTOQUE_AUDITADO")
        Enfileirar(1, 10, "2026-12-01")
        Enfileirar(41, 20, "2026-12-02")
        ' At this point only branch 1's two posted rows exist, so the +1 shift turns counters 1
        ' and 2 into 2 and 3, and the opening row of origin 99 takes counter 1. The alterations
        ' run after this list, so their rows are not shifted.
        Dim iniciais = {"UPDATE TBL_MATERIAIS_KARDEX_ESTOQUE SET CD_CONTADOR = CD_CONTADOR + 1", "UPDATE TBL_MATERIAIS_KARDEX_CUSTO SET CD_CONTADOR = CD_CONTADOR + 1",
                        Lancamento("TBL_MATERIAIS_KARDEX_ESTOQUE", 1, 99, 1, "2026-11-30", 1, 0), Lancamento("TBL_MATERIAIS_KARDEX_CUSTO", 1, 99, 1, "2026-11-30", 1, 0),
                        "INSERT INTO TMP_MATERIAIS_MANUTENCAO_ESTOQUE_AUDITADO (CD_MATERIAL, CD_FILIAL, X_EXECUTOU_AUDITORIA) VALUES (7, 1, 1)"}

        Call New Dialogos().Executar(Sub()
                                         Dim principal = PorTrasDaLicenca()
                                         Chamar(principal, "Verifica_DateFormat")
                                         Tick(principal)
                                         For Each alteracao In iniciais.Concat(alteracoes)
                                             Executar(alteracao)
                                         Next
                                         ' Sets the audit flag and a cut-off date of 30 November,
                                         ' matching the opening row, before
                                         ' Verifica_Estoque_Kardex runs on the shared connection.
                                         X_Material_Estoque_Auditado = 1
                                         Dt_Material_Estoque_Auditado = #11/30/2026#
                                         Chamar(principal, "Verifica_Estoque_Kardex", CnBanco)
                                     End Sub)
    End Sub

    Private Shared Function Contadores(tabela As String) As String
        ' Branch 1 only, as origin:counter in date order, for example 99:1 1:2 41:3.
        Return CStr(Consultar("SELECT string_agg(CD_ORIGEM || ':' || CD_CONTADOR, ' ' ORDER BY DT_LANCAMENTO) FROM " & tabela & " WHERE CD_FILIAL = 1"))
    End Function

    <Fact>
    Public Sub Auditoria_LivrosIguaisNaFilial_NaoMudamPorOutraFilialDeMesmoLancamento()
        ' Branch 2 gets a row with the same origin and document as branch 1's purchase but with
        ' counter 5. Branch 1's numbering must not be disturbed by it.
        Auditar(Lancamento("TBL_MATERIAIS_KARDEX_ESTOQUE", 2, 1, 10, "2026-12-01", 5, 10), Lancamento("TBL_MATERIAIS_KARDEX_CUSTO", 2, 1, 10, "2026-12-01", 5, 10))

        Assert.Equal("99:1 1:2 41:3", Contadores("TBL_MATERIAIS_KARDEX_ESTOQUE"))
        Assert.Equal("99:1 1:2 41:3", Contadores("TBL_MATERIAIS_KARDEX_CUSTO"))
    End Sub

    <Fact>
    Public Sub Auditoria_ContadorDiferenteNoUltimoDia_MantemOsContadoresDosDiasAnteriores()
        ' Only the cost ledger's last-day row differs (4 instead of 3). The rows of earlier days
        ' keep 1 and 2 in both ledgers, whatever the last day becomes.
        Auditar("UPDATE TBL_MATERIAIS_KARDEX_CUSTO SET CD_CONTADOR = 4 WHERE CD_ORIGEM = 41")

        Assert.StartsWith("99:1 1:2 ", Contadores("TBL_MATERIAIS_KARDEX_ESTOQUE"))
        Assert.StartsWith("99:1 1:2 ", Contadores("TBL_MATERIAIS_KARDEX_CUSTO"))
    End Sub

    <Fact>
    Public Sub Auditoria_RenumeraALinhaDaFilial_NaoAMesmaLinhaDeOutraFilial()
        ' Branch 2 holds a row with the same origin and document as branch 1's sale. Renumbering
        ' branch 1's sale must leave that row at counter 7 and balance 99.
        Auditar("UPDATE TBL_MATERIAIS_KARDEX_CUSTO SET CD_CONTADOR = 4 WHERE CD_ORIGEM = 41", Lancamento("TBL_MATERIAIS_KARDEX_ESTOQUE", 2, 41, 20, "2026-12-02", 7, 99))

        Assert.Equal("7:99", CStr(Consultar("SELECT CD_CONTADOR || ':' || NR_SALDO::integer FROM TBL_MATERIAIS_KARDEX_ESTOQUE WHERE CD_FILIAL = 2")))
    End Sub

End Class
