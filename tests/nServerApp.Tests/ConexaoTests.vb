Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' All the test classes share the xUnit collection "Programa", so their tests run one at a time.
''' They share the default forms, CnBanco, the connection file and the database.
''' </summary>
<Collection("Programa")>
Public Class ConexaoTests

    ''' <summary>
    ''' Fills the connection dialog for the connection named LOCAL. Callers overwrite single fields
    ''' afterwards to vary one input.
    ''' </summary>
    Private Shared Sub Preencher(dialogo As frm_Login_Configuracao, ip As String, senha As String)
        dialogo.txt_Conexao.Text = "LOCAL"
        dialogo.txt_IP.Text = ip
        dialogo.txt_Database.Text = Banco
        dialogo.txt_Usuario.Text = Usuario
        dialogo.txt_Senha.Text = senha
    End Sub

    <Fact>
    Public Sub Gravar_SalvaAConexaoComASenhaCriptografada()
        ' No file exists, so the save takes the path that creates it.
        If File.Exists(ArquivoConexao) Then File.Delete(ArquivoConexao)
        Dim senhaLida As String = Nothing

        Call New Dialogos().Executar(Sub()
                                         ' The default instance from My.Forms is the same one the
                                         ' main window's code reaches.
                                         Dim dialogo = Global.nServerApp.My.MyProject.Forms.frm_Login_Configuracao
                                         dialogo.Show()
                                         Preencher(dialogo, Servidor, Senha)
                                         dialogo.cmd_Gravar.PerformClick()

                                         ' Set before the new dialog is built, since the password
                                         ' read back below is expected from the LOCAL entry named
                                         ' in the main window.
                                         Global.nServerApp.My.MyProject.Forms.frm_Principal.txt_Servidor.Text = "LOCAL"
                                         ' A new instance instead of the default one, so its
                                         ' fields are filled from the saved file and not from what
                                         ' was typed.
                                         Dim reaberto As New frm_Login_Configuracao
                                         reaberto.Show()
                                         senhaLida = reaberto.txt_Senha.Text
                                         reaberto.Close()
                                     End Sub)

        Dim xml As New XmlDocument
        xml.Load(ArquivoConexao)
        Assert.Equal(Servidor, xml.SelectSingleNode("//conection_LOCAL/ip").InnerText)
        Assert.Equal(Banco, xml.SelectSingleNode("//conection_LOCAL/bd").InnerText)
        ' The stored password must differ from the plain one, while the reopened dialog must show
        ' the plain one again, so encryption and decryption round-trip.
        Assert.NotEqual(Senha, xml.SelectSingleNode("//conection_LOCAL/password").InnerText)
        Assert.Equal(Senha, senhaLida)
    End Sub

    <Fact>
    Public Sub Gravar_ComOArquivoExistente_AcrescentaANovaConexao()
        ' A file holding only LOCAL, so saving LOJA2 has to add an entry to it.
        GravarArquivoConexao()

        Call New Dialogos().Executar(Sub()
                                         Global.nServerApp.My.MyProject.Forms.frm_Principal.txt_Servidor.Text = "LOCAL"
                                         Dim dialogo = Global.nServerApp.My.MyProject.Forms.frm_Login_Configuracao
                                         dialogo.Show()
                                         Preencher(dialogo, "10.0.0.2", Senha)
                                         dialogo.txt_Conexao.Text = "LOJA2"
                                         dialogo.cmd_Gravar.PerformClick()
                                     End Sub)

        Dim xml As New XmlDocument
        xml.Load(ArquivoConexao)
        ' LOCAL must still be present and unchanged after LOJA2 is added.
        Assert.Equal(Servidor, xml.SelectSingleNode("//conection_LOCAL/ip").InnerText)
        Assert.Equal("10.0.0.2", xml.SelectSingleNode("//conection_LOJA2/ip").InnerText)
    End Sub

    <Fact>
    Public Sub Gravar_PrimeiraVez_ComCaracteresDeMarcacao_GravaXmlValido()
        If File.Exists(ArquivoConexao) Then File.Delete(ArquivoConexao)

        Call New Dialogos().Executar(Sub()
                                         Dim dialogo = Global.nServerApp.My.MyProject.Forms.frm_Login_Configuracao
                                         dialogo.Show()
                                         Preencher(dialogo, Servidor, Senha)
                                         ' An "&" has to be escaped in XML. XmlDocument.Load
                                         ' throws on a raw one, so a successful load that reads
                                         ' back "P&D" shows it was escaped.
                                         dialogo.txt_Database.Text = "P&D"
                                         dialogo.cmd_Gravar.PerformClick()
                                     End Sub)

        Dim xml As New XmlDocument
        xml.Load(ArquivoConexao)
        Assert.Equal("P&D", xml.SelectSingleNode("//conection_LOCAL/bd").InnerText)
    End Sub

    <Fact>
    Public Sub Gravar_ComCampoVazio_SinalizaONaoPreenchidoENaoSalva()
        If File.Exists(ArquivoConexao) Then File.Delete(ArquivoConexao)
        Dim erroIp As String = Nothing, erroSenha As String = Nothing
        Dim dialogos As New Dialogos

        dialogos.Executar(Sub()
                              Dim dialogo = Global.nServerApp.My.MyProject.Forms.frm_Login_Configuracao
                              dialogo.Show()
                              ' IP left empty and password filled, so each field's flag can be
                              ' checked on its own.
                              Preencher(dialogo, "", Senha)
                              dialogo.cmd_Gravar.PerformClick()
                              ' The errors are read from the main window's ErrorProvider, not from
                              ' the dialog.
                              erroIp = Global.nServerApp.My.MyProject.Forms.frm_Principal.ErrorProvider.GetError(dialogo.txt_IP)
                              erroSenha = Global.nServerApp.My.MyProject.Forms.frm_Principal.ErrorProvider.GetError(dialogo.txt_Senha)
                          End Sub)

        Assert.NotEqual("", erroIp)
        Assert.Equal("", erroSenha)
        ' No file may be written when a field is flagged.
        Assert.False(File.Exists(ArquivoConexao))
    End Sub

    <Fact>
    Public Sub Testar_AbreAConexaoComASenhaCertaENaoComAErrada()
        ' The state is captured right after each click because CnBanco is global and the next
        ' click changes it.
        Dim abertaComACerta, abertaComAErrada As Integer
        Dim dialogos As New Dialogos

        dialogos.Executar(Sub()
                              Dim dialogo = Global.nServerApp.My.MyProject.Forms.frm_Login_Configuracao
                              dialogo.Show()
                              ' The wrong password is tried first, so the later open state cannot
                              ' be left over from it.
                              Preencher(dialogo, Servidor, "errada")
                              dialogo.btn_Testar.PerformClick()
                              abertaComAErrada = CnBanco.State
                              Preencher(dialogo, Servidor, Senha)
                              dialogo.btn_Testar.PerformClick()
                              abertaComACerta = CnBanco.State
                          End Sub)

        Assert.Equal(ADODB.ObjectStateEnum.adStateClosed, CType(abertaComAErrada, ADODB.ObjectStateEnum))
        Assert.Equal(ADODB.ObjectStateEnum.adStateOpen, CType(abertaComACerta, ADODB.ObjectStateEnum))
        ' Two titles for the two test clicks.
        Assert.Equal(2, dialogos.Titulos.Count)
    End Sub

    <Fact>
    Public Sub Inicio_ConectaPeloArquivoEChegaAVerificacaoDaLicenca()
        ' The connection comes from the file, and with no personalization row the start has to end
        ' at licensing.
        GravarArquivoConexao()
        Executar("DELETE FROM TBL_CONFIGURACOES_PERSONALIZACAO")
        Dim contexto As Object = Nothing
        Dim dialogos As New Dialogos

        dialogos.Executar(Sub()
                              Dim principal As New frm_Principal
                              principal.Show()
                              contexto = Campo(principal, "_InstanciaBancoContexto")
                          End Sub)

        ' A "Licenciamento" title shows the start reached the licence check.
        Assert.Contains("Licenciamento", dialogos.Titulos)
        Assert.NotNull(contexto)
        ' The globals nomeBancoDeDados and Senha_DB come from the file, with the password
        ' decrypted.
        Assert.Equal(Banco, nomeBancoDeDados)
        Assert.Equal(Senha, Senha_DB)
    End Sub

    <Fact>
    Public Sub BuscaProgramaAberto_FalsoQuandoOutraCopiaEstaAberta()
        Dim travaArquivo = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "nServerApp.lock")
        ' Python takes an exclusive fcntl lock on the first byte of the lock file, prints "ok"
        ' once it holds it, and keeps it for 30 s, playing the other running copy.
        Dim outraCopia = Process.Start(New ProcessStartInfo("python3", "-c ""import fcntl,sys,time; f=open(sys.argv[1],'a+'); fcntl.lockf(f, fcntl.LOCK_EX, 1, 0); print('ok', flush=True); time.sleep(30)"" """ & travaArquivo & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim comOutraCopia, semOutraCopia As Boolean

        Call New Dialogos().Executar(Sub()
                                         Dim principal As New frm_Principal
                                         ' Blocks until "ok", so the lock is surely held before
                                         ' the first check.
                                         outraCopia.StandardOutput.ReadLine()
                                         comOutraCopia = CBool(Chamar(principal, "Busca_Programa_Aberto"))
                                         ' fcntl locks end with their process, and WaitForExit
                                         ' makes sure the lock is gone before the second call.
                                         outraCopia.Kill()
                                         outraCopia.WaitForExit()
                                         semOutraCopia = CBool(Chamar(principal, "Busca_Programa_Aberto"))
                                     End Sub)

        ' False while the other copy holds the lock, True once it is released.
        Assert.False(comOutraCopia)
        Assert.True(semOutraCopia)
    End Sub

End Class
