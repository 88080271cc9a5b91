Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>The taxes of orders received through the API (timProcessamentoCalculoImpostoPedidoApi), behind the check.</summary>
<Collection("Programa")>
Public Class ImpostosPedidoApiTests

    ''' <summary>
    ''' Runs one pass of the API tax timer by calling its private Tick handler, then waits for the
    ''' background task that the handler stores in _processoCalculoImpostoPedidoApi.
    ''' </summary>
    Private Shared Sub Tick(principal As frm_Principal)
        Chamar(principal, "timProcessamentoCalculoImpostoPedidoApi_Tick", principal.timProcessamentoCalculoImpostoPedidoApi, EventArgs.Empty)
        Dim processo = CType(Campo(principal, "_processoCalculoImpostoPedidoApi"), Task)
        ' Polls the task with DoEvents and short sleeps instead of blocking on it, so the form's
        ' message loop keeps running while the task works.
        Do Until processo.IsCompleted
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    <Fact>
    Public Sub PedidosPendentes_RecebemImpostosETotaisOuFicamNaoProcessados()
        ' Clears every table the calculation reads or writes, so the totals and counts checked
        ' below come only from the rows inserted here.
        For Each tabela In {"TBL_PEDIDOS", "TBL_PEDIDOS_ITENS", "TBL_MATERIAIS", "TBL_CME", "TBL_EMPRESAS", "TBL_HISTORICO_ERROS", "TBL_CONFIGURACOES_PADRAO_SISTEMA"}
            Executar("DELETE FROM " & tabela)
        Next
        ' Company rates are PIS 1.65, COFINS 7.6, IBS 0.1 and CBS 0.9 percent; materials 7 and 8
        ' carry IPI 10 and 5, and CME 1 carries ICMS 18.
        Executar("INSERT INTO TBL_EMPRESAS (CD_EMPRESA, DS_EMPRESA, AL_PIS, AL_COFINS, AL_IBS, AL_CBS) VALUES (1, 'EMPRESA', 1.65, 7.6, 0.1, 0.9)")
        Executar("INSERT INTO TBL_MATERIAIS (CD_MATERIAL, DS_MATERIAL, AL_IPI) VALUES (7, 'A', 10), (8, 'B', 5)")
        Executar("INSERT INTO TBL_CME (CD_CME, AL_ICMS) VALUES (1, 18)")
        ' Orders 100 and 101 are pending, and 100 has freight 30; order 102 already has status 1,
        ' so the timer must leave it alone.
        Executar("INSERT INTO TBL_PEDIDOS (CD_PEDIDO, CD_EMPRESA, CD_ENTIDADE, X_PEDIDO_API, CD_STATUS_CALCULO_IMPOSTO, VL_FRETE) VALUES (100, 1, 5, 1, 0, 30), (101, 1, 5, 1, 0, 0), (102, 1, 5, 1, 1, 0)")
        ' Item 1 of order 101 points at CME 99, which has no row, so that order cannot be
        ' calculated.
        Executar("INSERT INTO TBL_PEDIDOS_ITENS (CD_PEDIDO, CD_ITEM, CD_MATERIAL, CD_CME, NR_QUANTIDADE, VL_UNITARIO) VALUES " &
                 "(100, 1, 7, 1, 2, 50), (100, 2, 8, 1, 1, 200), (101, 1, 7, 99, 1, 10), (102, 1, 7, 1, 1, 10)")

        Call New Dialogos().Executar(Sub()
                                         Dim principal = PorTrasDaLicenca()
                                         Tick(principal)
                                         ' The prices change between the two passes, but the
                                         ' asserted values still come from 50 and 200, so an order
                                         ' already at status 1 is not recalculated.
                                         Executar("UPDATE TBL_PEDIDOS_ITENS SET VL_UNITARIO = 999 WHERE CD_PEDIDO = 100")
                                         Tick(principal)
                                     End Sub)

        ' Item 1 is 2 x 50 = 100, giving IPI 10, ICMS 18, PIS 1.65 and COFINS 7.60; item 2 is 200,
        ' giving IPI 10, ICMS 36, PIS 3.30 and COFINS 15.20.
        Assert.Equal("10.00;18.00;1.65;7.60|10.00;36.00;3.30;15.20", CStr(Consultar("SELECT string_agg(VL_IPI::numeric(12,2) || ';' || VL_ICMS::numeric(12,2) || ';' || VL_PIS::numeric(12,2) || ';' || VL_COFINS::numeric(12,2), '|' ORDER BY CD_ITEM) FROM TBL_PEDIDOS_ITENS WHERE CD_PEDIDO = 100")))
        ' Products total 300, IPI 20 and ICMS 54; the total is 350 = 300 + 20 IPI + 30 freight,
        ' with ICMS left out; IBS 0.30 and CBS 2.70 are taken on the 300.
        Assert.Equal("300.00;20.00;54.00;350.00;0.30;2.70;1", CStr(Consultar("SELECT VL_PRODUTOS::numeric(12,2) || ';' || VL_IPI::numeric(12,2) || ';' || VL_ICMS::numeric(12,2) || ';' || VL_TOTAL::numeric(12,2) || ';' || VL_IBS::numeric(12,2) || ';' || VL_CBS::numeric(12,2) || ';' || CD_STATUS_CALCULO_IMPOSTO FROM TBL_PEDIDOS WHERE CD_PEDIDO = 100")))
        ' The freight of 30 is shared out by item value: 100/300 x 30 = 10 and 200/300 x 30 = 20.
        Assert.Equal("10.00|20.00", CStr(Consultar("SELECT string_agg(VL_FRETE_RATEADO::numeric(12,2)::text, '|' ORDER BY CD_ITEM) FROM TBL_PEDIDOS_ITENS WHERE CD_PEDIDO = 100")))
        ' Status 2 marks the order whose calculation failed.
        Assert.Equal(2, CInt(Consultar("SELECT CD_STATUS_CALCULO_IMPOSTO FROM TBL_PEDIDOS WHERE CD_PEDIDO = 101")))
        ' The failure is logged with the order number in DS_ERRO_ADICIONAL, and the test expects
        ' exactly five such rows after the two passes.
        Assert.Equal(5, CInt(Consultar("SELECT COUNT(*) FROM TBL_HISTORICO_ERROS WHERE DS_ERRO_ADICIONAL = '101' AND DS_ERRO LIKE '%CME do item 1 do pedido 101%'")))
        Assert.Equal(0, CInt(Consultar("SELECT VL_TOTAL FROM TBL_PEDIDOS WHERE CD_PEDIDO = 102")))
    End Sub

    <Fact>
    Public Sub FalhaAoBuscarOsPedidos_FicaRegistradaNoHistoricoDeErros()
        Executar("DELETE FROM TBL_HISTORICO_ERROS")
        ' Renaming the table makes the order query fail; the Finally restores the name so that
        ' later tests in the collection find the table.
        Executar("ALTER TABLE TBL_PEDIDOS RENAME TO TBL_PEDIDOS_FORA")
        Try
            Call New Dialogos().Executar(Sub() Tick(PorTrasDaLicenca()))
        Finally
            Executar("ALTER TABLE TBL_PEDIDOS_FORA RENAME TO TBL_PEDIDOS")
        End Try

        ' Exactly one history row carries the timer's form title, and its message names the table
        ' in lower case, as PostgreSQL reports unquoted names.
        Assert.Equal(1, CInt(Consultar("SELECT COUNT(*) FROM TBL_HISTORICO_ERROS WHERE DS_FORM = 'Server App - Impostos Pedido API Empresarial' AND DS_ERRO LIKE '%tbl_pedidos%'")))
    End Sub

End Class
