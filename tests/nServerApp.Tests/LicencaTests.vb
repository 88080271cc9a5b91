Imports System.Windows.Forms
Imports Xunit

''' <summary>The licence check stays in force: the licence server can't be had here and refuses.</summary>
<Collection("Programa")>
Public Class LicencaTests

    ''' <summary>
    ''' Uses the same encryption as the app's stored licence and company values.
    ''' </summary>
    Private Shared ReadOnly Cripto As New Cryptografia

    ''' <summary>
    ''' Counts through CnBanco; the argument is pasted after FROM, so it may carry a WHERE clause,
    ''' as the log check below does.
    ''' </summary>
    Private Shared Function Contar(tabela As String) As Integer
        Conectar()
        Return CInt(CnBanco.Execute("SELECT COUNT(*) AS N FROM " & tabela).Fields("N").Value)
    End Function

    ''' <summary>
    ''' Empties the licence, company and log tables, so each test starts without a licence.
    ''' </summary>
    Private Shared Sub Limpar()
        Executar("DELETE FROM TBL_CONFIGURACOES_PERSONALIZACAO")
        Executar("DELETE FROM TBL_EMPRESAS")
        Executar("DELETE FROM TBL_LOG")
    End Sub

    ''' <summary>
    ''' Starts the default instance of frm_Principal directly, so the full start-up licence flow
    ''' runs.
    ''' </summary>
    <Fact>
    Public Sub Inicio_SemLicenca_CadastraAEmpresaEOServidorDeLicencasRecusa()
        Limpar()
        GravarArquivoConexao()
        Dim dialogos As New Dialogos
        ' Answers the licensing dialog with a CNPJ, and answers the company form by pressing its
        ' save button.
        dialogos.Respostas("Licenciamento") = Sub(form)
                                                  Dim licenciamento = CType(form, frm_Licenciamento)
                                                  licenciamento.txt_NrCNPJ.Text = "12345678000190"
                                                  licenciamento.btn_Licenciar.PerformClick()
                                              End Sub
        dialogos.Respostas("Cadastro de Empresas") = Sub(form) CType(form, frm_Empresa).Button1.PerformClick()

        dialogos.Executar(Sub() Global.nServerApp.My.MyProject.Forms.frm_Principal.Show())

        ' The company save succeeded, the licence server could not be reached, and no licence was
        ' found.
        Assert.True(dialogos.Contem("Dados Atualizados com Sucesso."))
        Assert.True(dialogos.Contem("Não foi Possível Obter a Licença no Servidor de Licenças"))
        Assert.True(dialogos.Contem("Nenhuma Licença Encontrada."))
        Conectar()
        ' The CNPJ is saved in its formatted form, encrypted.
        Assert.Equal(Cripto.clsCrypto("12.345.678/0001-90", True), CStr(CnBanco.Execute("SELECT NR_CNPJCPF FROM TBL_EMPRESAS").Fields("NR_CNPJCPF").Value))
        ' No licence row is written when the server refuses.
        Assert.Equal(0, Contar("TBL_CONFIGURACOES_PERSONALIZACAO"))
        Assert.Equal(1, Contar("TBL_LOG WHERE DS_DADOS_ATUAIS LIKE 'Não foi Possível Obter a Licença%'"))
    End Sub

    ''' <summary>
    ''' Covers an empty CNPJ and a malformed one.
    ''' </summary>
    <Theory>
    <InlineData("")>
    <InlineData("1.234567890123")>
    Public Sub CadastroDeEmpresa_SemCnpjOuComCnpjInvalido_SinalizaENaoGrava(cnpj As String)
        Limpar()
        Conectar()
        Dim erro As String = Nothing

        Call New Dialogos().Executar(Sub()
                                         Dim empresa = Global.nServerApp.My.MyProject.Forms.frm_Empresa
                                         empresa.Show()
                                         empresa.txt_Empresa.Text = "EMPRESA TESTE"
                                         empresa.txt_NrCNPJ.Text = cnpj
                                         empresa.Button1.PerformClick()
                                         ' The error is read from the ErrorProvider of the main
                                         ' form's default instance, keyed by the company form's
                                         ' CNPJ box.
                                         erro = Global.nServerApp.My.MyProject.Forms.frm_Principal.ErrorProvider.GetError(empresa.txt_NrCNPJ)
                                     End Sub)

        ' Some error text is expected on the box, and no company row may be written.
        Assert.NotEqual("", erro)
        Assert.Equal(0, Contar("TBL_EMPRESAS"))
    End Sub

    <Fact>
    Public Sub VerificaLicenca_ComLinhaSemChecksumValido_Recusa()
        Limpar()
        ' Every licence field is encrypted, but CHECKSUM holds x, which must not pass the check.
        Executar("INSERT INTO TBL_CONFIGURACOES_PERSONALIZACAO (NR_CNPJCPF, NR_COMPUTADOR, NR_CODIGO_REGISTRO, DS_DATABASE, NR_ACESSOS_LIBERADOS, NR_EMPRESAS_LIBERADAS, DT_EXPIRACAO, CHECKSUM) VALUES ('" &
                 Cripto.clsCrypto("12345678000190", True) & "', 'PC', '" & Cripto.clsCrypto("PC", True) & "', '" & Cripto.clsCrypto(Banco, True) & "', '" &
                 Cripto.clsCrypto("010PC", True) & "', '" & Cripto.clsCrypto("001PC", True) & "', '" & Cripto.clsCrypto("31/12/2099PC", True) & "', 'x')")
        ' A fresh last-update date keeps the check on the stored row rather than a new server
        ' request, as the 19-day test shows.
        Global.nServerApp.My.MySettings.Default.DataUltimaAtualizacao = Now
        Dim valida As Boolean = True
        Dim dialogos As New Dialogos

        dialogos.Executar(Sub()
                              Dim principal = PorTrasDaLicenca()
                              valida = CBool(Chamar(principal, "Verifica_Licenca_Server", False))
                          End Sub)

        Assert.False(valida)
        Assert.True(dialogos.Contem("A Licença do Sistema não Confere com os dados de Registro."))
    End Sub

    <Fact>
    Public Sub GetLicenca_PedidaHaMenosDe20Dias_NaoPerguntaDeNovo()
        Limpar()
        Conectar()
        ' Nineteen days is under the 20-day limit, so no request is made and nothing is logged.
        Global.nServerApp.My.MySettings.Default.DataUltimaAtualizacao = Now.AddDays(-19)
        Dim principal As frm_Principal = Nothing

        Call New Dialogos().Executar(Sub()
                                         principal = PorTrasDaLicenca()
                                         Chamar(principal, "Get_Licenca", False)
                                     End Sub)

        Assert.Equal(0, Contar("TBL_LOG"))
    End Sub

    <Fact>
    Public Sub BtnLicenca_PedeALicencaAgoraEContinuaSemLicenca()
        Limpar()
        Conectar()
        ' The last-update date is fresh, yet the button still asks the server for a licence.
        Global.nServerApp.My.MySettings.Default.DataUltimaAtualizacao = Now
        Dim dialogos As New Dialogos

        dialogos.Executar(Sub()
                              Dim principal = PorTrasDaLicenca()
                              Chamar(principal, "btn_Licenca_Click", principal.btn_Licenca, EventArgs.Empty)
                          End Sub)

        Assert.True(dialogos.Contem("Não foi Possível Obter a Licença no Servidor de Licenças"))
        Assert.True(dialogos.Contem("Nenhuma Licença Encontrada."))
        Assert.Equal(0, Contar("TBL_CONFIGURACOES_PERSONALIZACAO"))
    End Sub

    <Fact>
    Public Sub TLicenca_SemLicencaValida_DesativaOServidorEEncerra()
        Limpar()
        Executar("DELETE FROM TBL_CONFIGURACOES_SERVER_APP")
        ' Sets the server flag to encrypted 1, so the test can see it switched off afterwards.
        Executar("INSERT INTO TBL_CONFIGURACOES_SERVER_APP (X_SERVER_ATIVO) VALUES ('" & Cripto.clsCrypto("1", True) & "')")
        Dim fechar As Boolean
        Dim dialogos As New Dialogos

        dialogos.Executar(Sub()
                              Dim principal = PorTrasDaLicenca()
                              Chamar(principal, "tLicenca_Tick", principal.tLicenca, EventArgs.Empty)
                              fechar = CBool(Campo(principal, "X_Fechar"))
                          End Sub)

        ' X_Fechar being true means the app is set to close, and the flag now holds encrypted 0.
        Assert.True(fechar)
        Assert.Equal(Cripto.clsCrypto("0", True), CStr(CnBanco.Execute("SELECT X_SERVER_ATIVO FROM TBL_CONFIGURACOES_SERVER_APP").Fields("X_SERVER_ATIVO").Value))
    End Sub

End Class
