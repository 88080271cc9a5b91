Imports System.Net
Imports System.Net.Sockets
Imports ServicosExternos
Imports Xunit

''' <summary>timIntegracao: the billing notes sent to the tax integration partner's stand-in, behind the check.</summary>
<Collection("Programa")>
Public Class IntegracaoAutomatizadaTests

    ''' <summary>
    ''' Runs one pass of the integration timer through its private handler and blocks on the task
    ''' kept in _processoIntegracao until that task ends.
    ''' </summary>
    Private Shared Sub Tick()
        Call New Dialogos().Executar(Sub()
                                         Dim principal = PorTrasDaLicenca()
                                         Chamar(principal, "timIntegracao_Tick", principal.timIntegracao, EventArgs.Empty)
                                         CType(Campo(principal, "_processoIntegracao"), Task).Wait()
                                     End Sub)
    End Sub

    Private Shared Function Preparar() As String
        ' Each test gets a local port from PortaLivre, and that port becomes part of the company's
        ' integration URL.
        Dim prefixo = "http://127.0.0.1:" & PortaLivre() & "/"
        For Each tabela In {"TBL_EMPRESAS_CONFIGURACOES_INTEGRACAO", "TBL_NOTAS_FATURAMENTO", "TBL_NOTAS_FATURAMENTO_ITENS", "TBL_LOG"}
            Executar("DELETE FROM " & tabela)
        Next
        Executar("INSERT INTO TBL_EMPRESAS_CONFIGURACOES_INTEGRACAO (CD_EMPRESA, X_INTEGRACAO_AUTOMATIZADA, DS_URL_INTEGRACAO) VALUES (1, 1, '" & prefixo & "')")
        ' Note 20 is pending, note 21 is pending but cancelled, and note 22 is already integrated,
        ' so only note 20 should be sent.
        Executar("INSERT INTO TBL_NOTAS_FATURAMENTO (CD_LANCAMENTO, CD_EMPRESA, CD_FILIAL, DT_EMISSAO, DT_CANCELAMENTO, X_INTEGRADO) VALUES " &
                 "(20, 1, 1, '2026-12-01', NULL, 0), (21, 1, 1, '2026-12-01', '2026-12-01', 0), (22, 1, 1, '2026-11-30', NULL, 1)")
        ' Note 20 has one item, material 7 with quantity 4, which the payload must carry.
        Executar("INSERT INTO TBL_NOTAS_FATURAMENTO_ITENS (CD_ID, CD_LANCAMENTO, CD_MATERIAL, NR_QUANTIDADE) VALUES (1, 20, 7, 4)")
        Return prefixo
    End Function

    <Fact>
    Public Sub ComAIntegracaoLigada_EnviaAsNotasEsperandoUmaVez()
        Dim recebidosPrimeiroTick As List(Of String), recebidosSegundoTick As List(Of String)
        Using parceiro As New IntegracaoTributaria(Preparar())
            Tick()
            recebidosPrimeiroTick = parceiro.Recebidos
            Tick()
            recebidosSegundoTick = parceiro.Recebidos
        End Using

        Assert.Equal(1, recebidosPrimeiroTick.Count)
        Assert.Contains("""nota"":20", recebidosPrimeiroTick(0))
        Assert.Contains("""material"":7", recebidosPrimeiroTick(0))
        ' The second pass sends nothing new, because the first pass marked note 20 as integrated.
        Assert.Equal(1, recebidosSegundoTick.Count)
        Assert.True(CBool(Consultar("SELECT X_INTEGRADO FROM TBL_NOTAS_FATURAMENTO WHERE CD_LANCAMENTO = 20")))
        ' The cancelled note stays unmarked.
        Assert.False(CBool(Consultar("SELECT X_INTEGRADO FROM TBL_NOTAS_FATURAMENTO WHERE CD_LANCAMENTO = 21")))
    End Sub

    <Fact>
    Public Sub ComOParceiroForaDoAr_RegistraAFalhaEANotaContinuaEsperando()
        Preparar()

        Tick()

        Assert.False(CBool(Consultar("SELECT X_INTEGRADO FROM TBL_NOTAS_FATURAMENTO WHERE CD_LANCAMENTO = 20")))
        ' The failure is written to TBL_LOG once, under the integration's prefix, while note 20
        ' keeps X_INTEGRADO at 0.
        Assert.Equal(1, CInt(Consultar("SELECT COUNT(*) FROM TBL_LOG WHERE DS_DADOS_ATUAIS LIKE '[SERVER APP(INTEGRACAO AUTOMATIZADA)] Erro:%'")))
    End Sub

End Class
