Imports System.Threading
Imports System.Windows.Forms
Imports Mivorio.Empresarial.DBO
Imports Mivorio.Empresarial.Negocios.Configuracoes
Imports Mivorio.Empresarial.Repositorio.Padroes
Imports Xunit

''' <summary>The main window behind the licence check, on a database the test fills.</summary>
<Collection("Programa")>
Public Class JanelaPrincipalTests

    ''' <summary>
    ''' Encrypts values the same way the app stores them, so the test can insert and compare
    ''' encrypted columns.
    ''' </summary>
    Private Shared ReadOnly Cripto As New Cryptografia

    Private Shared Function AbrirSessao(programa As String) As Process
        ' Starts psql running pg_sleep(30), which holds one database session open for up to 30
        ' seconds under a chosen application name.
        Dim info As New ProcessStartInfo("psql", "-h " & Servidor & " -U " & Usuario & " -d " & Banco & " -c ""SELECT pg_sleep(30)""") With {.UseShellExecute = False, .RedirectStandardError = True}
        ' PGPASSWORD avoids a password prompt, PGAPPNAME sets the application_name that the counts
        ' match on, and LC_ALL=C fixes psql's locale.
        info.EnvironmentVariables("PGPASSWORD") = Senha
        info.EnvironmentVariables("PGAPPNAME") = programa
        info.EnvironmentVariables("LC_ALL") = "C"
        Return Process.Start(info)
    End Function

    <Fact>
    Public Sub Carregamento_LeAsConfiguracoesEOsModulosLicenciados()
        Executar("DELETE FROM TBL_CONFIGURACOES_SERVER_APP")
        ' NR_SEGUNDOS 60 is expected to become an update timer interval of 60000 ms.
        Executar("INSERT INTO TBL_CONFIGURACOES_SERVER_APP (NR_SEGUNDOS, CD_METODO_CAL_CUSTO_MEDIO, X_MATERIAL_ESTOQUE_AUDITADO, DT_MATERIAL_ESTOQUE_AUDITADO) VALUES (60, 2, 1, '2026-01-05')")
        ' The company's CNPJ is stored encrypted, and the personalization row is keyed by the same
        ' encrypted value.
        Dim cnpj = Cripto.clsCrypto("12345678000190", True)
        Executar("DELETE FROM TBL_EMPRESAS")
        Executar("INSERT INTO TBL_EMPRESAS (DS_EMPRESA, NR_CNPJCPF) VALUES ('EMPRESA', '" & cnpj & "')")
        Executar("DELETE FROM TBL_CONFIGURACOES_PERSONALIZACAO")
        ' The expected combo indexes are 1 for the 001True value, 1 for True and 0 for False.
        Executar("INSERT INTO TBL_CONFIGURACOES_PERSONALIZACAO (NR_CNPJCPF, X_FATURAMENTO, X_NFE, X_PDV) VALUES ('" & cnpj & "', '" &
                 Cripto.clsCrypto("001True", True) & "', '" & Cripto.clsCrypto("True", True) & "', '" & Cripto.clsCrypto("False", True) & "')")
        Dim atualizacao, licenca As Boolean, intervalo, faturamento, nfe, pdv As Integer

        Call New Dialogos().Executar(Sub()
                                         Dim principal = PorTrasDaLicenca()
                                         ' Calls the private loaders directly; Get_Personalizacao
                                         ' takes the plain CNPJ.
                                         Chamar(principal, "Carrega_Configuracoes")
                                         Chamar(principal, "Get_Personalizacao", "12345678000190")
                                         atualizacao = principal.tim_Atualizacao.Enabled
                                         intervalo = principal.tim_Atualizacao.Interval
                                         licenca = principal.tLicenca.Enabled
                                         faturamento = principal.cmb_Faturamento.SelectedIndex
                                         nfe = principal.cmb_Nfe.SelectedIndex
                                         pdv = principal.cmb_Pdv.SelectedIndex
                                     End Sub)

        Assert.True(atualizacao)
        Assert.Equal(60000, intervalo)
        Assert.True(licenca)
        ' VB date literals are month/day, so this is the same day as the ISO value inserted above,
        ' read back through Dt_Material_Estoque_Auditado.
        Assert.Equal(#1/5/2026#, Dt_Material_Estoque_Auditado)
        Assert.Equal(1, faturamento)
        Assert.Equal(1, nfe)
        Assert.Equal(0, pdv)
    End Sub

    <Fact>
    Public Sub UsuariosLogados_ContaOsProcessosPorProgramaEAtualizar_Reconta()
        ' Opens two sessions under the Empresarial name and one under nServerApp, each with a |90x
        ' suffix that the queries match.
        Dim sessoes = {AbrirSessao("Mivorio Empresarial|901"), AbrirSessao("Mivorio Empresarial|902"), AbrirSessao("nServerApp|903")}
        Dim empresarial As String = Nothing, serverApp As String = Nothing, recontado As String = Nothing
        Try
            ' Sessions appear asynchronously, so the loop waits until all three are visible in
            ' pg_stat_activity.
            Do Until CInt(Consultar("SELECT COUNT(*) FROM pg_stat_activity WHERE application_name LIKE '%|90_'")) = 3
                Thread.Sleep(100)
            Loop
            Call New Dialogos().Executar(Sub()
                                             Dim principal = PorTrasDaLicenca()
                                             Chamar(principal, "Get_Usuarios_Logados")
                                             empresarial = principal.Nr_Empresarial.Text
                                             serverApp = principal.Nr_ServerAPP.Text
                                             ' Terminates the two Empresarial sessions; COUNT
                                             ' wraps the call so that Consultar gets a single
                                             ' value.
                                             Consultar("SELECT COUNT(pg_terminate_backend(pid)) FROM pg_stat_activity WHERE application_name LIKE 'Mivorio Empresarial|90_'")
                                             ' Termination is asynchronous too, so the loop waits
                                             ' until the sessions are gone before recounting.
                                             Do Until CInt(Consultar("SELECT COUNT(*) FROM pg_stat_activity WHERE application_name LIKE 'Mivorio Empresarial|90_'")) = 0
                                                 Thread.Sleep(100)
                                             Loop
                                             Chamar(principal, "btn_Atualizar_Usuarios_Click", principal.btn_Atualizar_Usuarios, EventArgs.Empty)
                                             recontado = principal.Nr_Empresarial.Text
                                         End Sub)
        Finally
            ' Kills any psql process still sleeping, so none outlives the test.
            For Each sessao In sessoes.Where(Function(s) Not s.HasExited)
                sessao.Kill()
            Next
        End Try

        ' Expects two Empresarial sessions and one nServerApp session, then zero after the button
        ' recounts.
        Assert.Equal("2", empresarial)
        Assert.Equal("1", serverApp)
        Assert.Equal("0", recontado)
    End Sub

    <Fact>
    Public Sub Fechar_PeloBotaoDesativaOServidorEPeloXSoEsconde()
        GravarArquivoConexao()
        Executar("DELETE FROM TBL_CONFIGURACOES_SERVER_APP")
        ' The server-active flag is stored encrypted, with 1 marking the server as running.
        Executar("INSERT INTO TBL_CONFIGURACOES_SERVER_APP (X_SERVER_ATIVO) VALUES ('" & Cripto.clsCrypto("1", True) & "')")
        Dim cancelouPeloX, fechouPeloX, fechouNoCancelar, fechouPeloBotao As Boolean
        Dim dialogos As New Dialogos

        dialogos.Executar(Sub()
                              Dim principal = PorTrasDaLicenca()
                              ' A close from the title-bar X arrives as UserClosing.
                              Dim peloX As New FormClosingEventArgs(CloseReason.UserClosing, False)
                              Chamar(principal, "frm_Principal_FormClosing", principal, peloX)
                              ' The handler is expected to cancel the close and leave X_Fechar
                              ' false, so the window only hides.
                              cancelouPeloX = peloX.Cancel
                              fechouPeloX = CBool(Campo(principal, "X_Fechar"))
                              ' No answer is registered yet, so the confirmation is not accepted
                              ' and X_Fechar stays false.
                              Chamar(principal, "btn_Fechar_Click", principal.btn_Fechar, EventArgs.Empty)
                              fechouNoCancelar = CBool(Campo(principal, "X_Fechar"))
                              ' From here on the confirmation is answered Yes, so the second click
                              ' goes through.
                              dialogos.Respostas("Servidor de Aplicação") = Sub(confirmacao) confirmacao.DialogResult = DialogResult.Yes
                              Chamar(principal, "btn_Fechar_Click", principal.btn_Fechar, EventArgs.Empty)
                              fechouPeloBotao = CBool(Campo(principal, "X_Fechar"))
                          End Sub)

        Assert.True(cancelouPeloX)
        Assert.False(fechouPeloX)
        ' Both button clicks showed a confirmation.
        Assert.Equal(2, dialogos.Titulos.Where(Function(titulo) titulo.Contains("Confirma Fechar")).Count())
        Assert.False(fechouNoCancelar)
        Assert.True(fechouPeloBotao)
        ' Closing through the button writes the encrypted 0 to the server flag.
        Assert.Equal(Cripto.clsCrypto("0", True), CStr(Consultar("SELECT X_SERVER_ATIVO FROM TBL_CONFIGURACOES_SERVER_APP")))
    End Sub

    <Fact>
    Public Sub SolicitacaoDeFechamento_GravadaELidaPelaConfiguracaoPadrao()
        Executar("DELETE FROM TBL_CONFIGURACOES_PADRAO_SISTEMA")
        ' The single row of defaults is the row that the service updates and the repository reads.
        Executar("INSERT INTO TBL_CONFIGURACOES_PADRAO_SISTEMA DEFAULT VALUES")
        Conectar()
        Dim servico As New ControleServerAppAtualizacaoServico(RepositorioBaseEmpresarial.ObterInstancia())
        Dim padroes As New PadroesRepositorio(RepositorioBaseEmpresarial.ObterInstancia())

        ' Sets the close request, reads it back, clears it, then reads it again.
        servico.AtualizarSoliticacaoFechamento(True)
        Dim pedido = padroes.ObterConfiguracoesPadraoSistema().FecharApp
        servico.AtualizarSoliticacaoFechamento(False)

        Assert.True(pedido)
        Assert.False(padroes.ObterConfiguracoesPadraoSistema().FecharApp)
    End Sub

    <Fact>
    Public Sub RemocaoDeDuplicados_ApagaACopiaDoKardex()
        Executar("DELETE FROM TBL_MATERIAIS_KARDEX_ESTOQUE")
        ' Rows 1 and 2 match on company, branch, origin, entry, item and material; row 3 differs
        ' only in its entry.
        Executar("INSERT INTO TBL_MATERIAIS_KARDEX_ESTOQUE (CD_ID, CD_EMPRESA, CD_FILIAL, CD_ORIGEM, CD_LANCAMENTO, CD_ITEM, CD_MATERIAL) VALUES " &
                 "(1, 1, 1, 2, 50, 1, 7), (2, 1, 1, 2, 50, 1, 7), (3, 1, 1, 2, 51, 1, 7)")

        Call New Dialogos().Executar(Sub()
                                         Dim principal = PorTrasDaLicenca()
                                         Chamar(principal, "timRemocaoDuplicados_Tick", principal.timRemocaoDuplicados, EventArgs.Empty)
                                         ' The task lives in the _processo field of the object
                                         ' held in _tratamentoRegistrosDuplicados.
                                         CType(Campo(Campo(principal, "_tratamentoRegistrosDuplicados"), "_processo"), Task).Wait()
                                     End Sub)

        ' Only the copy is removed: row 2, which has the higher id, goes while rows 1 and 3 stay.
        Assert.Equal("1,3", CStr(Consultar("SELECT string_agg(CD_ID::text, ',' ORDER BY CD_ID) FROM TBL_MATERIAIS_KARDEX_ESTOQUE")))
    End Sub

End Class
