Imports Xunit

''' <summary>Grouped invoicing: timFaturamentoAgrupado and the screen's "Faturar" bill the released notes, behind the check.</summary>
<Collection("Programa")>
Public Class FaturamentoAgrupadoTests

    ''' <summary>
    ''' Clears every table billing reads or writes. It then seeds one company and branch in
    ''' Campinas, SP; series 3 with last note 41 and last NSU 7; client 5; materials 7 and 8 with 10
    ''' and 5 units in the kardex; a CME carrying a note message; a one-off payment form and a
    ''' three-instalment form 30 days apart; accounting switched on with its accounts; and wallet 1
    ''' pointing to agreement 123, whose nosso número starts at 1000.
    ''' </summary>
    Friend Shared Sub Preparar()
        For Each tabela In {"TBL_EMPRESAS", "TBL_EMPRESAS_FILIAIS", "TBL_ENDERECO_CIDADES", "TBL_SERIES_NOTAS", "TBL_EMPRESAS_FILIAIS_SERIE_NOTAS", "TBL_LANCAMENTOS_SERIE",
                            "TBL_CLIENTES", "TBL_MATERIAIS", "TBL_CME", "TBL_MATERIAIS_KARDEX_ESTOQUE", "TBL_MATERIAIS_KARDEX_CUSTO", "TBL_MATERIAIS_ESTOQUE", "TBL_NOTAS_FATURAMENTO",
                            "TBL_NOTAS_FATURAMENTO_ITENS", "TBL_NOTAS_FATURAMENTO_MENSAGENS", "TBL_FORMAS_PAGAMENTO", "TBL_PAGAMENTOS_LANCAMENTOS", "TBL_PAGAMENTOS_LANCAMENTOS_PARCELAS",
                            "TBL_FINANCEIRO_TITULOS_ARECEBER", "TBL_ENTIDADES_LIMITE_CREDITO", "TBL_CONFIGURACOES_PADRAO_SISTEMA", "TBL_CONTABILIZACAO_CONFIGURACOES",
                            "TBL_CONTABILIZACAO_LANCAMENTOS", "TBL_CARTEIRAS", "TBL_CONVENIOS", "TBL_BOLETOS", "TMP_VALIDACAO_ESTOQUE", "TBL_PEDIDOS_ITENS_FATURAMENTO", "TBL_NFE_HISTORICOS",
                            "TBL_PEDIDOS", "TBL_PEDIDOS_ITENS", "TBL_PEDIDOS_CONFIGURACOES", "TBL_ORCAMENTOS_CONFIGURACOES"}
            Executar("DELETE FROM " & tabela)
        Next
        Executar("INSERT INTO TBL_EMPRESAS (CD_EMPRESA, DS_EMPRESA) VALUES (1, 'EMPRESA UM')")
        Executar("INSERT INTO TBL_ENDERECO_CIDADES (CD_CIDADE, DS_CIDADE, DS_UF) VALUES (1, 'CAMPINAS', 'SP')")
        Executar("INSERT INTO TBL_EMPRESAS_FILIAIS (CD_EMPRESA, CD_FILIAL, DS_FILIAL, CD_CIDADE) VALUES (1, 1, 'MATRIZ', 1)")
        Executar("INSERT INTO TBL_SERIES_NOTAS (CD_SERIE, DS_ESPECIE) VALUES (3, 'NF')")
        Executar("INSERT INTO TBL_EMPRESAS_FILIAIS_SERIE_NOTAS (CD_SERIE, CD_EMPRESA, CD_FILIAL, NR_ULTIMA_NOTA, NR_ULTIMA_NSU) VALUES (3, 1, 1, 41, 7)")
        Executar("INSERT INTO TBL_CLIENTES (CD_CLIENTE, DS_NOME, CD_CIDADE) VALUES (5, 'CLIENTE CINCO', 1)")
        Executar("INSERT INTO TBL_MATERIAIS (CD_MATERIAL, DS_MATERIAL) VALUES (7, 'PARAFUSO'), (8, 'PORCA')")
        Executar("INSERT INTO TBL_CME (CD_CME, DS_CME, X_MOVIMENTA_LIMITE_CREDITO, DS_MENSAGEM_NF) VALUES (1, 'VENDA', 1, 'Venda de mercadoria')")
        Executar("INSERT INTO TBL_MATERIAIS_KARDEX_ESTOQUE (CD_EMPRESA, CD_FILIAL, CD_ORIGEM, CD_LANCAMENTO, CD_ITEM, CD_MATERIAL, NR_ENTRADA, NR_SAIDA) VALUES (1, 1, 1, 900, 1, 7, 10, 0), (1, 1, 1, 900, 2, 8, 5, 0)")
        Executar("INSERT INTO TBL_FORMAS_PAGAMENTO (CD_FORMA_PAGAMENTO, DS_FORMA_PAGAMENTO, NR_TIPO_PAGAMENTO, X_VERIFICAR_PARCELAS, NR_PARCELAS, NR_DIAS_INTERVALO) VALUES " &
                 "(1, 'A VISTA', 0, 0, 1, 0), (2, 'PARCELADO 3X', 1, 1, 3, 30)")
        Executar("INSERT INTO TBL_CONFIGURACOES_PADRAO_SISTEMA (X_CONTABILIZAR) VALUES (1)")
        Executar("INSERT INTO TBL_CONTABILIZACAO_CONFIGURACOES (CD_ORIGEM, DS_CONTA_DEBITO, DS_CONTA_CREDITO) VALUES (1, '1.1.2 CLIENTES', '3.1.1 VENDAS')")
        Executar("INSERT INTO TBL_CARTEIRAS (CD_CARTEIRA, DS_CARTEIRA, CD_CONVENIO) VALUES (1, 'COBRANCA', '123')")
        Executar("INSERT INTO TBL_CONVENIOS (CD_CONVENIO, NR_NOSSO_NUMERO_INI, DS_CEDENTE, DS_AVALISTA) VALUES (1, '1', 'OUTRO', 'OUTRO'), (123, '1000', 'EMPRESA UM', 'SOCIO')")
    End Sub

    ''' <summary>A released note of user 3 in series 3, with one item of the material, its number still to come.</summary>
    Friend Shared Sub Nota(codigo As Integer, formaPagamento As Integer, carteira As Integer, material As Integer, quantidade As Integer)
        ' Status 1, document number '0' and a total of 100, issued today, so due dates can be
        ' checked against Today.
        Executar(String.Format("INSERT INTO TBL_NOTAS_FATURAMENTO (CD_LANCAMENTO, CD_EMPRESA, CD_FILIAL, CD_ENTIDADE, CD_USUARIO, CD_SERIE_NF, CD_FORMA_PAGAMENTO, CD_CARTEIRA, CD_STATUS, NR_DOCUMENTO, VL_TOTAL, DT_EMISSAO) " &
                               "VALUES ({0}, 1, 1, 5, 3, 3, {1}, {2}, 1, '0', 100, '{3:yyyy-MM-dd}')", codigo, formaPagamento, carteira, Today))
        ' One item with CME 1, so the note's message comes from that CME.
        Executar(String.Format("INSERT INTO TBL_NOTAS_FATURAMENTO_ITENS (CD_LANCAMENTO, CD_MATERIAL, NR_QUANTIDADE, CD_CME) VALUES ({0}, {1}, {2}, 1)", codigo, material, quantidade))
    End Sub

    Friend Shared Sub Tick()
        Call New Dialogos().Executar(Sub()
                                         Dim principal = PorTrasDaLicenca()
                                         Chamar(principal, "timFaturamentoAgrupado_Tick", principal.timFaturamentoAgrupado, EventArgs.Empty)
                                         ' Waits for the billing task that the tick stored in
                                         ' _processoFaturamentoAgrupado.
                                         CType(Campo(principal, "_processoFaturamentoAgrupado"), Task).Wait()
                                     End Sub)
    End Sub

    Friend Shared Function Lista(sql As String) As List(Of String)
        Conectar()
        Dim linhas As New List(Of String)
        Dim rs = CnBanco.Execute(sql)
        Do While Not rs.EOF
            ' Fields are joined with ';'. Convert.ToString turns a null into an empty string and
            ' formats numbers in the current culture, which is why decimals such as 33,33 carry a
            ' comma.
            linhas.Add(String.Join(";", rs.Fields.Cast(Of ADODB.Field)().Select(Function(campo) Convert.ToString(campo.Value))))
            rs.MoveNext()
        Loop
        Return linhas
    End Function

    Private Shared Function Estoque(material As Integer) As Decimal
        ' Stock as reported by the SEL_CONSULTA_ESTOQUE_KARDEX view, built on the seeded kardex
        ' rows.
        Return CDec(Consultar("SELECT NR_ESTOQUE FROM SEL_CONSULTA_ESTOQUE_KARDEX WHERE CD_MATERIAL = " & material))
    End Function

    <Fact>
    Public Sub Tick_FaturaAsNotasLiberadasComEstoque()
        Preparar()
        ' Note 40 is cash, has no wallet and bills 4 of material 7. Note 41 has three instalments
        ' on wallet 1 and bills 5 of material 8.
        Nota(40, 1, 0, 7, 4)
        Nota(41, 2, 1, 8, 5)

        Tick()

        ' Both notes reach status 2 and take the next numbers from series 3 (41 + 1 = 42, then 43)
        ' with NSU 8 and 9. Note 41 gets 3 instalments, and neither note gets an observation.
        Assert.Equal({"40;2;42;8;1;", "41;2;43;9;3;"}, Lista("SELECT CD_LANCAMENTO, CD_STATUS, NR_DOCUMENTO, NR_NSU, NR_PARCELAS, DS_OBS FROM TBL_NOTAS_FATURAMENTO ORDER BY 1"))
        Assert.Equal({"43;9"}, Lista("SELECT NR_ULTIMA_NOTA, NR_ULTIMA_NSU FROM TBL_EMPRESAS_FILIAIS_SERIE_NOTAS"))
        Assert.Equal({"42;40;3", "43;41;3"}, Lista("SELECT NR_DOCUMENTO, CD_LANCAMENTO, CD_USUARIO FROM TBL_LANCAMENTOS_SERIE ORDER BY 1"))
        ' 10 - 4 = 6 of material 7 and 5 - 5 = 0 of material 8 remain.
        Assert.Equal(6D, Estoque(7))
        Assert.Equal(0D, Estoque(8))
        Assert.Equal(2, CInt(Consultar("SELECT COUNT(*) FROM TBL_MATERIAIS_KARDEX_CUSTO WHERE CD_ORIGEM = 41")))
        ' 100 split in three gives 33,33 twice, and the 0,01 remainder goes on the last
        ' instalment, 33,34.
        Assert.Equal({"40;1;100", "41;1;33,33", "41;2;33,33", "41;3;33,34"},
                     Lista("SELECT CD_NOTA_FATURAMENTO, NR_PARCELA, VL_TITULO FROM TBL_FINANCEIRO_TITULOS_ARECEBER ORDER BY 1, 2"))
        ' The third instalment falls 3 x 30 = 90 days after the issue date.
        Assert.Equal(Today.AddDays(90), CDate(Consultar("SELECT DT_VENCIMENTO FROM TBL_FINANCEIRO_TITULOS_ARECEBER WHERE CD_NOTA_FATURAMENTO = 41 AND NR_PARCELA = 3")))
        Assert.Equal({"40;100", "41;100,00"}, Lista("SELECT CD_LANCAMENTO_FATURAMENTO, VL_CREDITO_UTILIZADO FROM TBL_ENTIDADES_LIMITE_CREDITO ORDER BY 1"))
        Assert.Equal({"40;1.1.2 CLIENTES;3.1.1 VENDAS;100", "41;1.1.2 CLIENTES;3.1.1 VENDAS;100"},
                     Lista("SELECT CD_LANCAMENTO, DS_CONTA_DEBITO, DS_CONTA_CREDITO, VL_LANCAMENTO FROM TBL_CONTABILIZACAO_LANCAMENTOS ORDER BY 1"))
        ' Only the note on a wallet gets bank slips, one per instalment, numbered from agreement
        ' 123's start of 1000 and carrying its cedente.
        Assert.Equal({"41;1000;EMPRESA UM", "41;1001;EMPRESA UM", "41;1002;EMPRESA UM"}, Lista("SELECT CD_LANCAMENTO, NR_NOSSO_NUMERO, DS_CEDENTE FROM TBL_BOLETOS ORDER BY 2"))
        Assert.True(CInt(Consultar("SELECT LENGTH(IM_BOLETO) FROM TBL_NOTAS_FATURAMENTO WHERE CD_LANCAMENTO = 41")) > 0)
        Assert.Equal({"40;Venda de mercadoria", "41;Venda de mercadoria"}, Lista("SELECT CD_LANCAMENTO, DS_MENSAGEM FROM TBL_NOTAS_FATURAMENTO_MENSAGENS ORDER BY 1"))
    End Sub

    <Fact>
    Public Sub Faturar_NotaSemEstoqueFicaLiberadaComAFaltaRegistrada()
        Preparar()
        Nota(50, 1, 0, 7, 12)
        ' This class's Preparar does not clear the screen configuration, so the row is added only
        ' when none exists.
        Executar("INSERT INTO TBL_CONFIGURACOES_SERVER_APP (DS_SERIE_CERTIFICADO, CD_SERIE) SELECT 'ABC123', 3 WHERE NOT EXISTS (SELECT 1 FROM TBL_CONFIGURACOES_SERVER_APP)")

        ' Billing is started from the screen's button instead of the timer.
        FaturamentoAgrupadoTelaTests.Abrir(Sub(tela) Chamar(tela, "Button1_Click", Nothing, EventArgs.Empty))

        Assert.Equal({"1;0"}, Lista("SELECT CD_STATUS, NR_DOCUMENTO FROM TBL_NOTAS_FATURAMENTO"))
        ' 12 requested against 10 available leaves a difference of -2, recorded for user 3.
        Assert.Equal({"3;7;PARAFUSO;10;12;-2"}, Lista("SELECT CD_USUARIO, CD_MATERIAL, DS_MATERIAL, NR_QUANTIDADE_DISPONIVEL, NR_QUANTIDADE_SOLICITADA, VL_DIFERENCA FROM TMP_VALIDACAO_ESTOQUE"))
        ' The series number is not consumed, and stock stays at 10.
        Assert.Equal(41, CInt(Consultar("SELECT NR_ULTIMA_NOTA FROM TBL_EMPRESAS_FILIAIS_SERIE_NOTAS")))
        Assert.Equal(10D, Estoque(7))
    End Sub

    <Fact>
    Public Sub ComAValidacaoDeOutrosPedidos_OsPedidosEmAbertoFaltamNoEstoque()
        Preparar()
        Nota(55, 1, 0, 7, 4)
        Executar("INSERT INTO TBL_PEDIDOS_CONFIGURACOES (CD_EMPRESA, CD_FILIAL, X_VALIDA_ESTOQUE_QUANTIDADE_PEDIDO_ANTERIOR) VALUES (1, 1, 1)")
        Executar("INSERT INTO TBL_ORCAMENTOS_CONFIGURACOES (CD_EMPRESA, CD_FILIAL, X_VALIDAR_ESTOQUE_GERAR_PEDIDO) VALUES (1, 1, 1)")
        Executar("INSERT INTO TBL_PEDIDOS (CD_PEDIDO, CD_EMPRESA, CD_FILIAL) VALUES (70, 1, 1), (71, 1, 1)")
        ' Order 71 is finalised and its 50 units must not count; open order 70's 8 units do.
        Executar("UPDATE TBL_PEDIDOS SET X_FINALIZACAO = 1 WHERE CD_PEDIDO = 71")
        Executar("INSERT INTO TBL_PEDIDOS_ITENS (CD_PEDIDO, CD_ITEM, CD_MATERIAL, NR_QUANTIDADE) VALUES (70, 1, 7, 8), (71, 1, 7, 50)")

        Tick()

        Assert.Equal({"1;0"}, Lista("SELECT CD_STATUS, NR_DOCUMENTO FROM TBL_NOTAS_FATURAMENTO"))
        ' 10 available - 4 requested - 8 in other orders = -2, so the note stays unbilled.
        Assert.Equal({"3;10;4;8;-2"}, Lista("SELECT CD_USUARIO, NR_QUANTIDADE_DISPONIVEL, NR_QUANTIDADE_SOLICITADA, NR_QUANTIDADE_OUTROS_PEDIDOS, VL_DIFERENCA FROM TMP_VALIDACAO_ESTOQUE"))
    End Sub

    <Fact>
    Public Sub EmpresaDoMetodo1_AObservacaoLevaAsRetencoesEDepoisOsTributos()
        Preparar()
        Nota(80, 1, 0, 7, 1)
        Nota(81, 1, 0, 7, 1)
        ' Sets observation method 1 for the company and a classification of type 1 for the client.
        ' Note 80 carries retained ISS of 2 and PIS of 1.5, and both notes carry approximate taxes
        ' of 30 at 30%.
        Executar("UPDATE TBL_EMPRESAS SET NR_METODO_OBSERVACAO_LEI_TRANSPARENCIA = 1, NR_PADRAO_LEI_TRANSPARENCIA = 2")
        Executar("DELETE FROM TBL_ENTIDADES_CLASSIFICACAO")
        Executar("INSERT INTO TBL_ENTIDADES_CLASSIFICACAO (CD_CLASSIFICACAO, NR_TIPO_CLASSFICACAO) VALUES (2, 1)")
        Executar("UPDATE TBL_CLIENTES SET CD_CLASSIFICACAO = 2")
        Executar("DELETE FROM TBL_NOTAS_FATURAMENTO_SERVICOS")
        Executar("INSERT INTO TBL_NOTAS_FATURAMENTO_SERVICOS (CD_LANCAMENTO, VL_PIS_RETIDO, VL_ISS_RETIDO) VALUES (80, 1.5, 2)")
        Executar("UPDATE TBL_NOTAS_FATURAMENTO SET VL_TRIBUTOS_NF = 30, NR_ALIQUOTA_TRIBUTOS_NF = 30, DS_OBS = CASE CD_LANCAMENTO WHEN 80 THEN 'Pedido 10' END")

        Tick()

        Dim observacao = CStr(Consultar("SELECT DS_OBS FROM TBL_NOTAS_FATURAMENTO WHERE CD_LANCAMENTO = 80"))
        ' The existing text comes first, then a new line and the retentions; COFINS has no value
        ' and shows 0,00.
        Assert.StartsWith("Pedido 10" & Environment.NewLine & "Retenções de Impostos: ISS: R$ 2,00 PIS: R$ 1,50 COFINS: R$ 0,00", observacao)
        ' The total retention is 2 + 1.5 = 3.50, followed by the approximate taxes.
        Assert.EndsWith("Valor Total Retenção do Serviço: 3,50. Valor Aproximado dos Tributos R$ 30.00 (30.00%) Fonte: Propria", observacao)
        ' A note with no observation is billed too, its text starting with the retentions.
        Assert.StartsWith("2;Retenções de Impostos: ISS: R$ 0,00", Lista("SELECT CD_STATUS, DS_OBS FROM TBL_NOTAS_FATURAMENTO WHERE CD_LANCAMENTO = 81")(0))
    End Sub

    <Fact>
    Public Sub Difal_SoParaClienteDeOutroEstadoContribuinteOuPublico()
        Preparar()
        ' City 2 is in RJ, a state other than the branch's SP.
        Executar("INSERT INTO TBL_ENDERECO_CIDADES (CD_CIDADE, DS_CIDADE, DS_UF) VALUES (2, 'NITEROI', 'RJ')")
        Executar("DELETE FROM TBL_ENTIDADES_CLASSIFICACAO")
        Executar("INSERT INTO TBL_ENTIDADES_CLASSIFICACAO (CD_CLASSIFICACAO, NR_TIPO_CLASSFICACAO, X_GERAR_GRUPO_DIFAL_NFE) VALUES (2, 1, 1)")
        ' Client 5 is in the branch's state; client 6, a public entity of another state, has no indicator.
        Executar("UPDATE TBL_CLIENTES SET CD_CLASSIFICACAO = 2, NR_INDICADOR_INSC_ESTADUAL = 3")
        Executar("INSERT INTO TBL_CLIENTES (CD_CLIENTE, DS_NOME, CD_CIDADE, CD_CLASSIFICACAO, NR_INDICADOR_INSC_ESTADUAL, X_ENTIDADE_PUBLICA) VALUES (6, 'CLIENTE SEIS', 2, 2, NULL, 1)")
        Nota(85, 1, 0, 7, 1)
        Nota(86, 1, 0, 7, 1)
        ' Note 86 goes to client 6. Both notes then carry ICMS of 10 for the destination state and
        ' 2 for the sender's.
        Executar("UPDATE TBL_NOTAS_FATURAMENTO SET CD_ENTIDADE = 6 WHERE CD_LANCAMENTO = 86")
        Executar("UPDATE TBL_NOTAS_FATURAMENTO SET VL_ICMS_TOTAL_UF_DEST = 10, VL_ICMS_TOTAL_UF_REMET = 2")

        Tick()

        Dim notas = Lista("SELECT CD_STATUS, DS_OBS FROM TBL_NOTAS_FATURAMENTO ORDER BY CD_LANCAMENTO")
        ' Note 85, to a client in the branch's own state, gets no DIFAL text and an empty
        ' observation.
        Assert.Equal("2;", notas(0))
        ' Note 86 opens with the destination-state ICMS and also names the sender's.
        Assert.StartsWith("2;Valor total do ICMS Interestadual para a UF de destino: 10.00", notas(1))
        Assert.Contains("Valor total do ICMS Interestadual para a UF do remetente: 2.00", notas(1))
    End Sub

    <Fact>
    Public Sub FalhaNoMeio_CancelaANotaEDevolveOEstoque()
        Preparar()
        ' Payment form 99 is not among the seeded forms 1 and 2. A linked order-billing row is
        ' added so the cancellation's effect on it can be checked.
        Nota(60, 99, 0, 7, 3)
        Executar("INSERT INTO TBL_PEDIDOS_ITENS_FATURAMENTO (CD_LANCAMENTO_FATURAMENTO) VALUES (60)")

        Tick()

        ' The note ends in status 4 but keeps number 42, which it took before the failure.
        Assert.Equal({"4;42"}, Lista("SELECT CD_STATUS, NR_DOCUMENTO FROM TBL_NOTAS_FATURAMENTO"))
        ' Both the kardex view and the available stock are back to 10, and no sale rows are left.
        Assert.Equal(10D, Estoque(7))
        Assert.Equal(10D, CDec(Consultar("SELECT NR_ESTOQUE_DISPONIVEL FROM TBL_MATERIAIS_ESTOQUE WHERE CD_MATERIAL = 7")))
        Assert.Equal(0, CInt(Consultar("SELECT COUNT(*) FROM TBL_MATERIAIS_KARDEX_ESTOQUE WHERE CD_ORIGEM = 41")))
        Assert.Equal(0, CInt(Consultar("SELECT COUNT(*) FROM TBL_PAGAMENTOS_LANCAMENTOS")))
        ' The linked order-billing row is marked cancelled.
        Assert.True(CBool(Consultar("SELECT X_CANCELADO FROM TBL_PEDIDOS_ITENS_FATURAMENTO")))
    End Sub

End Class
