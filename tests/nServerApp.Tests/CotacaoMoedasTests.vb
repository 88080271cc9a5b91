Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms
Imports ServicosExternos
Imports Xunit

''' <summary>timCotacaoMoedas: the day's quotes from the quotes service's stand-in, behind the check.</summary>
<Collection("Programa")>
Public Class CotacaoMoedasTests

    ''' <summary>
    ''' Three currencies with quotes dated 2026-01-01 (5, 6 and 0.03), so an update shows in both
    ''' the value and the date.
    ''' </summary>
    Private Shared Function Preparar() As String
        Dim prefixo = "http://127.0.0.1:" & PortaLivre() & "/"
        For Each tabela In {"TBL_CONFIGURACOES_PADRAO_SISTEMA", "TBL_MOEDAS", "TBL_LOG"}
            Executar("DELETE FROM " & tabela)
        Next
        Executar("INSERT INTO TBL_CONFIGURACOES_PADRAO_SISTEMA (DS_URL_COTACOES) VALUES ('" & prefixo & "')")
        Executar("INSERT INTO TBL_MOEDAS (DS_SIGLA, DS_MOEDA, VL_COTACAO, DT_COTACAO) VALUES ('USD', 'DÓLAR', 5, '2026-01-01'), ('EUR', 'EURO', 6, '2026-01-01'), ('JPY', 'IENE', 0.03, '2026-01-01')")
        Return prefixo
    End Function

    ''' <summary>Ticks, then waits for the update the first tick started; answers whether each later tick reused it.</summary>
    Private Shared Function Ticks(quantidade As Integer) As Boolean
        ' Starts True, so with quantidade 1 the loop does not run and the result stays True.
        Dim reutilizou = True
        Call New Dialogos().Executar(Sub()
                                         Dim principal = PorTrasDaLicenca()
                                         Chamar(principal, "timCotacaoMoedas_Tick", principal.timCotacaoMoedas, EventArgs.Empty)
                                         ' The first tick's object is kept so later ticks can be
                                         ' compared to it by reference.
                                         Dim busca = Campo(principal, "_processoBuscaCotacao")
                                         For tick = 2 To quantidade
                                             Chamar(principal, "timCotacaoMoedas_Tick", principal.timCotacaoMoedas, EventArgs.Empty)
                                             ' Is compares references, so the same object means
                                             ' that tick did not start a new search.
                                             reutilizou = reutilizou AndAlso Campo(principal, "_processoBuscaCotacao") Is busca
                                         Next
                                         ' Waits for _processoAtualizaMoeda, pumping messages,
                                         ' with no time limit. A task that never completes blocks
                                         ' the test.
                                         Dim atualizacao = CType(Campo(principal, "_processoAtualizaMoeda"), Task)
                                         Do Until atualizacao.IsCompleted
                                             Application.DoEvents()
                                             Thread.Sleep(10)
                                         Loop
                                     End Sub)
        Return reutilizou
    End Function

    Private Shared Function Cotacoes() As String
        ' Formats each quote with two decimals in CD_MOEDA order, giving for example "USD=5.25
        ' EUR=5.75 JPY=0.03".
        Return CStr(Consultar("SELECT string_agg(DS_SIGLA || '=' || VL_COTACAO::numeric(10,2), ' ' ORDER BY CD_MOEDA) FROM TBL_MOEDAS"))
    End Function

    <Fact>
    Public Sub Tick_AtualizaAsMoedasComACotacaoDoDia()
        Using servico As New CotacaoMoedas(Preparar())
            ' JPY gets no quote, so it keeps 0.03 and only two rows get today's date.
            servico.Cotacoes("USD") = 5.25D
            servico.Cotacoes("EUR") = 5.75D
            Ticks(1)
        End Using

        Assert.Equal("USD=5.25 EUR=5.75 JPY=0.03", Cotacoes())
        Assert.Equal(2, CInt(Consultar("SELECT COUNT(*) FROM TBL_MOEDAS WHERE DT_COTACAO = CAST(GETDATE() AS DATE)")))
    End Sub

    <Fact>
    Public Sub TickComABuscaAindaRodando_NaoComecaOutra()
        Dim pedidos As Integer, reutilizou As Boolean
        ' An Atraso of 1500 keeps the first request pending while ticks 2 and 3 fire.
        Using servico As New CotacaoMoedas(Preparar()) With {.Atraso = 1500}
            servico.Cotacoes("USD") = 5.25D
            reutilizou = Ticks(3)
            pedidos = servico.Pedidos
        End Using

        Assert.True(reutilizou)
        ' Three ticks, one request.
        Assert.Equal(1, pedidos)
    End Sub

    <Fact>
    Public Sub ServicoForaDoAr_RegistraAFalhaEMantemAsCotacoes()
        ' No CotacaoMoedas is started, so nothing answers at the stored URL.
        Preparar()

        Ticks(1)

        ' The original values, shown with two decimals, remain untouched.
        Assert.Equal("USD=5.00 EUR=6.00 JPY=0.03", Cotacoes())
        ' Exactly one log row starting with "Cotação de Moedas:".
        Assert.Equal(1, CInt(Consultar("SELECT COUNT(*) FROM TBL_LOG WHERE DS_DADOS_ATUAIS LIKE 'Cotação de Moedas:%'")))
    End Sub

End Class
