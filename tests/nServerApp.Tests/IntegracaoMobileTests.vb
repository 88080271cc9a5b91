Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms
Imports Mivorio.Empresarial.DBO
Imports ServicosExternos
Imports Xunit

''' <summary>timIntegracaoMobile: the Mercos mobile integration with the API's stand-in, behind the check.</summary>
<Collection("Programa")>
Public Class IntegracaoMobileTests

    ''' <summary>
    ''' Path of the log the app writes for the mobile integration: the startup folder, a fixed
    ''' subfolder, and today's date in dd-MM-yyyy.
    ''' </summary>
    Private Shared ReadOnly ArquivoLog As String = Path.Combine(Application.StartupPath, "Log_Integracao_Mobile", "Log Erro Integração Mobile " & Format(Now, "dd-MM-yyyy") & ".txt")

    Private Shared Function Preparar() As String
        Dim prefixo = "http://127.0.0.1:" & PortaLivre() & "/"
        For Each tabela In {"TBL_PEDIDOS_CONFIGURACOES", "TBL_MATERIAIS", "TBL_MATERIAIS_ESTOQUE", "TBL_CLIENTES", "TBL_PEDIDOS", "TBL_PEDIDOS_ITENS", "TBL_EMPRESAS_ECOMMERCE_LOG_ERROS"}
            Executar("DELETE FROM " & tabela)
        Next
        Executar("INSERT INTO TBL_PEDIDOS_CONFIGURACOES (CD_EMPRESA, CD_FILIAL, DS_MOBILE_CHAVE_APLICACAO, DS_MOBILE_CHAVE_EMPRESA, X_INTEGRAR_PRODUTOS_MERCOS, X_EXPORTAR_CLIENTES_MERCOS, " &
                 "X_INTEGRAR_ESTOQUE_MERCOS, X_INTEGRAR_PEDIDOS_MERCOS, NR_INTEGRACAO_AUTOMATIZADA, HR_INTEGRACAO_AUTOMATIZADA_MERCOS, DS_URL_MERCOS) VALUES (0, 0, 'APP', 'EMP', 1, 1, 1, 1, 1, '2026-01-01 08:00', '" & prefixo & "')")
        Executar("INSERT INTO TBL_MATERIAIS (CD_MATERIAL, DS_MATERIAL, AL_IPI) VALUES (7, 'PRODUTO A', 0), (8, 'PRODUTO B', 0)")
        Executar("INSERT INTO TBL_MATERIAIS_ESTOQUE (CD_EMPRESA, CD_FILIAL, CD_MATERIAL, NR_ESTOQUE_DISPONIVEL) VALUES (0, 0, 7, 6), (0, 0, 8, 3)")
        Executar("INSERT INTO TBL_CLIENTES (DS_NOME, NR_CNPJCPF) VALUES ('CLIENTE UM', '12345678000190')")
        ' Removes today's log, so the assertions read only what this run writes.
        If File.Exists(ArquivoLog) Then File.Delete(ArquivoLog)
        Return prefixo
    End Function

    Private Shared Sub Tick()
        Call New Dialogos().Executar(Sub()
                                         Dim principal = PorTrasDaLicenca()
                                         ' Loads the order configuration for company 0, branch 0
                                         ' through the business service, then puts it and its
                                         ' IntegracaoAutomatizada value into the form's private
                                         ' fields.
                                         Dim configuracao = New Mivorio.Empresarial.Negocios.Faturamento.PedidoServico(RepositorioBaseEmpresarial.ObterInstancia(), Nothing).BuscarConfiguracaoPedido(0, 0)
                                         principal.GetType().GetField("_configuracaoPedido", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(principal, configuracao)
                                         principal.GetType().GetField("_integracaoAutomatizadaMobile", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(principal, configuracao.IntegracaoAutomatizada.Value)
                                         ' Moves the last mobile integration one minute into the
                                         ' past before the tick, which the test needs for a pass
                                         ' to take place.
                                         Global.nServerApp.My.MySettings.Default.dataUltimaIntegracaoMobile = Now.AddMinutes(-1)
                                         Chamar(principal, "timIntegracaoMobile_Tick", principal.timIntegracaoMobile, EventArgs.Empty)
                                         ' Waits the same way as the other timer tests: it polls
                                         ' the task with DoEvents and short sleeps.
                                         Dim processo = CType(Campo(principal, "_processoIntegracaoAutomatizadaMobile"), Task)
                                         Do Until processo.IsCompleted
                                             Application.DoEvents()
                                             Thread.Sleep(10)
                                         Loop
                                         ' One more DoEvents after the task ends handles any
                                         ' messages it queued before the dialog scope closes.
                                         Application.DoEvents()
                                     End Sub)
    End Sub

    <Fact>
    Public Sub ComAsChavesCertas_EnviaProdutosEstoqueEClienteETrazOPedido()
        Dim recebidos As Dictionary(Of String, List(Of String))
        Using mercos As New MercosApi(Preparar(), "APP", "EMP")
            ' Offers one order, 555, with a single item: product 7, quantity 2, price 10.5.
            mercos.Disponiveis("pedidos") = "[{""id"":555,""cliente"":5,""itens"":[{""produto"":7,""quantidade"":2,""preco"":10.5}]}]"
            Tick()
            recebidos = mercos.Recebidos
        End Using

        ' Both products arrive in a single products request.
        Assert.Contains("""codigo"":7", recebidos("produtos").Single())
        Assert.Contains("""codigo"":8", recebidos("produtos").Single())
        ' The stock of product 8 is sent as 3, the value inserted in Preparar.
        Assert.Contains("""produto"":8,""quantidade"":3", recebidos("estoque").Single())
        Assert.Contains("CLIENTE UM", recebidos("clientes").Single())
        ' The order is stored under CD_PEDIDO_MERCOS 555, with its item as 7, 2 and 10.5.
        Assert.Equal("7;2;10.5", CStr(Consultar("SELECT I.CD_MATERIAL || ';' || I.NR_QUANTIDADE || ';' || I.VL_UNITARIO FROM TBL_PEDIDOS P JOIN TBL_PEDIDOS_ITENS I ON I.CD_PEDIDO = P.CD_PEDIDO WHERE P.CD_PEDIDO_MERCOS = 555")))
        ' The log file is written even when nothing failed.
        Assert.Contains("Não existe erros a serem listados", File.ReadAllText(ArquivoLog))
    End Sub

    <Fact>
    Public Sub ComChaveErrada_OsErrosVaoParaOArquivoEATabelaELimpa()
        Using mercos As New MercosApi(Preparar(), "OUTRA", "EMP")
            Tick()
        End Using

        Dim texto = File.ReadAllText(ArquivoLog)
        ' The log records the HTTP 401 and the service that received it.
        Assert.Contains("(401)", texto)
        Assert.Contains("TipoServico: ESTOQUE", texto)
        ' The e-commerce error table is expected to be empty after the pass.
        Assert.Equal(0, CInt(Consultar("SELECT COUNT(*) FROM TBL_EMPRESAS_ECOMMERCE_LOG_ERROS")))
    End Sub

End Class
