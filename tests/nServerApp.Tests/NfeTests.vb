Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports ServicosExternos
Imports Xunit

''' <summary>NF-e issuing: a billed note of an NF-e series is signed and sent to SEFAZ's stand-in, behind the check.</summary>
<Collection("Programa")>
Public Class NfeTests

    ''' <summary>
    ''' This is the folder where the program reads webservices.xml and writes NFe/Assinadas, so the
    ''' tests write and check files here.
    ''' </summary>
    Private Shared ReadOnly Pasta As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' A self-made certificate (Mono's makecert) with its key in the current user's store (certmgr); its serial.
    ''' Mono keeps each store in a folder named as written, so "MY", which the program opens, is linked to "My".
    ''' </summary>
    Private Shared Function Certificado(nome As String, validade As String) As String
        ' Each call gets its own temporary folder, so the .pfx and .cer of one certificate never
        ' overwrite another's.
        Dim temporaria = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(temporaria)
        ' makecert -r makes the certificate self-signed, and validade adds extra makecert options
        ' such as a month count or explicit start and end dates. The same password, teste,
        ' protects the .pfx and is given to certmgr. The symlink is made only when MY does not
        ' already exist.
        Dim processo = Process.Start(New ProcessStartInfo("bash", "-c ""makecert -r -n 'CN=" & nome & ", O=Teste' " & validade & " -p12 certificado.pfx teste certificado.cer " &
                                                                "&& certmgr -add -c -p teste My certificado.pfx && cd ~/.config/.mono/certs && { [ -e MY ] || ln -s My MY; }""") With {
                                                                    .WorkingDirectory = temporaria, .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Standard output is read to the end before waiting, so a full pipe cannot block the
        ' shell.
        processo.StandardOutput.ReadToEnd()
        processo.WaitForExit()
        ' Any failure in makecert, certmgr or the link step fails the test here, before the .pfx
        ' is opened.
        Assert.Equal(0, processo.ExitCode)
        ' The serial is what Preparar stores in TBL_CONFIGURACOES_SERVER_APP, so the program can
        ' find this certificate in the store.
        Return New X509Certificate2(Path.Combine(temporaria, "certificado.pfx"), "teste").SerialNumber
    End Function

    ''' <summary>The billing data of FaturamentoAgrupadoTests, a note 90 of NF-e series 1 and the certificate's serial in the settings; the stand-in's address.</summary>
    Private Shared Function Preparar(serieCertificado As String) As String
        ' This reuses the grouped-billing data, and the updates below turn that data into a note
        ' that can be issued as an NF-e.
        FaturamentoAgrupadoTests.Preparar()
        Executar("INSERT INTO TBL_SERIES_NOTAS (CD_SERIE, DS_ESPECIE) VALUES (1, 'NFE')")
        Executar("UPDATE TBL_EMPRESAS_FILIAIS_SERIE_NOTAS SET CD_SERIE = 1")
        ' The first two digits of this IBGE code, 35, become the state code at the start of the
        ' access key asserted later.
        Executar("UPDATE TBL_ENDERECO_CIDADES SET CD_IBGE = 3509502")
        Executar("UPDATE TBL_EMPRESAS_FILIAIS SET NR_CNPJ = '12.345.678/0001-95', NR_INSCRICAO_ESTADUAL = '244.123.456.119', DS_ENDERECO = 'RUA UM', NR_ENDERECO = '10', DS_BAIRRO = 'CENTRO', NR_CEP = '13010-000'")
        Executar("UPDATE TBL_CLIENTES SET NR_CNPJCPF = '98.765.432/0001-10', DS_ENDERECO = 'RUA DOIS', NR_ENDERECO = '20', DS_BAIRRO = 'CENTRO', NR_CEP = '13020-000'")
        Executar("UPDATE TBL_MATERIAIS SET NR_NCM = '73181500', DS_UNIDADE = 'UN'")
        FaturamentoAgrupadoTests.Nota(90, 1, 0, 7, 4)
        Executar("UPDATE TBL_NOTAS_FATURAMENTO SET CD_SERIE_NF = 1, DS_OBS = 'Pedido 10'")
        ' A unit price of 25 gives a total of 100. ICMS at 18% on a base of 100 is 18, PIS at
        ' 1.65% is 1.65 and COFINS at 7.6% is 7.6. The signed XML therefore carries vNF 100.00.
        Executar("UPDATE TBL_NOTAS_FATURAMENTO_ITENS SET NR_CFOP = 5102, VL_UNITARIO = 25, VL_TOTAL = 100, VL_BASE_ICMS = 100, AL_ICMS = 18, VL_ICMS = 18, AL_PIS = 1.65, VL_PIS = 1.65, AL_COFINS = 7.6, VL_COFINS = 7.6")
        Executar("DELETE FROM TBL_CONFIGURACOES_SERVER_APP")
        Executar("INSERT INTO TBL_CONFIGURACOES_SERVER_APP (DS_SERIE_CERTIFICADO, CD_SERIE) VALUES ('" & serieCertificado & "', 1)")
        ' TBL_LOG is cleared, so the expired-certificate test counts only the entry its own run
        ' writes.
        Executar("DELETE FROM TBL_LOG")
        ' A free local port is chosen, and both the authorization and return endpoints are placed
        ' under this one prefix in the Homologacao/VN section.
        Dim prefixo = "http://127.0.0.1:" & PortaLivre() & "/"
        File.WriteAllText(Path.Combine(Pasta, "webservices.xml"),
                          "<WebServices><Homologacao><VN><NfeAutorizacao>" & prefixo & "nfe/NFeAutorizacao4</NfeAutorizacao><NfeRetAutorizacao>" & prefixo & "nfe/NFeRetAutorizacao4</NfeRetAutorizacao></VN></Homologacao></WebServices>")
        Return prefixo
    End Function

    <Fact>
    Public Sub NotaDeSerieNFe_SaiAssinadaEAutorizada()
        ' The Sefaz server listens at the returned prefix for as long as the Using block lasts,
        ' and it is disposed after the single tick.
        Using sefaz As New Sefaz(Preparar(Certificado("EMPRESA UM " & Guid.NewGuid().ToString("N"), "-m 12")))
            FaturamentoAgrupadoTests.Tick()
        End Using

        Dim chave = CStr(Consultar("SELECT NR_CHAVE_NFE FROM TBL_NOTAS_FATURAMENTO"))
        ' The key follows the NF-e layout. It starts with state 35, then the year and month, then
        ' the CNPJ digits 12345678000195. Next come model 55, series 001 and number 000000042.
        ' Last are emission type 1 and nine more digits: the random code and the check digit.
        Assert.Matches("^35" & Format(Today, "yyMM") & "12345678000195" & "55001000000042" & "1[0-9]{9}$", chave)
        Assert.Equal({"2;100;Autorizado o uso da NF-e"}, FaturamentoAgrupadoTests.Lista("SELECT CD_STATUS, CD_STATUS_NFE_RETORNO, DS_STATUS_RETORNO_NFE FROM TBL_NOTAS_FATURAMENTO"))
        Assert.NotNull(Consultar("SELECT NR_PROTOCOLO_NFE FROM TBL_NOTAS_FATURAMENTO"))
        Assert.True(File.Exists(Path.Combine(Pasta, "NFe", "Assinadas", chave & "-nfe_sign.xml")))
        Dim xml = Text.Encoding.UTF8.GetString(CType(Consultar("SELECT IM_XML FROM TBL_NOTAS_FATURAMENTO"), Byte()))
        Assert.Contains("<infCpl>Pedido 10</infCpl>", xml)
        Assert.Contains("<SignatureValue>", xml)
        ' The key and status 100 must also be copied to the series entries, not only to the note.
        Assert.Equal({chave & ";100"}, FaturamentoAgrupadoTests.Lista("SELECT NR_CHAVE_NFE, CD_STATUS_NFE FROM TBL_LANCAMENTOS_SERIE"))
    End Sub

    <Fact>
    Public Sub ArquivoAssinadoAlterado_ERejeitadoEOStatusFicaGravado()
        Dim nome = "EMPRESA UM " & Guid.NewGuid().ToString("N")
        Using sefaz As New Sefaz(Preparar(Certificado(nome, "-m 12")))
            ' No tick runs here, so the status and document number that the billing step would
            ' have set are written by hand.
            Executar("UPDATE TBL_NOTAS_FATURAMENTO SET CD_STATUS = 2, NR_DOCUMENTO = '42'")
            Call New Dialogos().Executar(
                Sub()
                    PorTrasDaLicenca()
                    Dim nfe As New NfeInvoiceProcessor("SP", "4.00", New Mivorio.Empresarial.Entities.Faturamento.NotaFiscal.NotaFiscal With {.Codigo = 90, .CodigoUsuario = 3, .CodigoFilial = 1})
                    Dim chave = ""
                    ' chave is filled in by CriaXmlNfeFaturamento and then drives the file names
                    ' of all later steps.
                    nfe.CriaXmlNfeFaturamento(chave, 90)
                    ' The subject is given as "O=Teste, CN=…", the reverse of the order passed to
                    ' makecert.
                    nfe.Assinar(chave, 0, "O=Teste, CN=" & nome, "Assinadas")
                    Dim assinado = Path.Combine(Pasta, "NFe", "Assinadas", chave & "-nfe_sign.xml")
                    ' The total is changed after signing, so the digest no longer matches and the
                    ' server answers 297.
                    File.WriteAllText(assinado, File.ReadAllText(assinado).Replace("<vNF>100.00</vNF>", "<vNF>10.00</vNF>"))
                    nfe.WS_EnviarNFE_3_10("O=Teste, CN=" & nome, nfe.WS_Endereco("NfeAutorizacao"), chave)
                    nfe.WS_Retorno_NFE_3_10("O=Teste, CN=" & nome, nfe.WS_Endereco("NfeRetAutorizacao"), chave, 6, False)
                End Sub)
        End Using

        Assert.Equal({"297;Rejeição: Assinatura difere do calculado;"}, FaturamentoAgrupadoTests.Lista("SELECT CD_STATUS_NFE_RETORNO, DS_STATUS_RETORNO_NFE, NR_PROTOCOLO_NFE FROM TBL_NOTAS_FATURAMENTO"))
        ' The rejection must also be recorded exactly once in the return-status table.
        Assert.Equal(1, CInt(Consultar("SELECT COUNT(*) FROM TBL_NFE_STATUS_RETORNO WHERE CD_STATUS_RETORNO = 297")))
    End Sub

    <Fact>
    Public Sub CertificadoVencido_ParaANFeERegistraOMotivo()
        ' The certificate's validity window lies wholly in the past.
        Using sefaz As New Sefaz(Preparar(Certificado("EMPRESA VENCIDA " & Guid.NewGuid().ToString("N"), "-b 01/01/2020 -e 01/01/2021")))
            FaturamentoAgrupadoTests.Tick()
        End Using

        ' The document number is set but the key and return code are empty, so the process stopped
        ' before the XML was built or sent.
        Assert.Equal({"2;42;;"}, FaturamentoAgrupadoTests.Lista("SELECT CD_STATUS, NR_DOCUMENTO, NR_CHAVE_NFE, CD_STATUS_NFE_RETORNO FROM TBL_NOTAS_FATURAMENTO"))
        Assert.Equal(1, CInt(Consultar("SELECT COUNT(*) FROM TBL_LOG WHERE DS_DADOS_ATUAIS LIKE 'ValidarCertificado:%O Certificado Digital Atual Encontra-se Vencido!%Data Validade do Certificado: 01/01/2021%'")))
    End Sub

    <Fact>
    Public Sub RespostaQueFalhaNaLeitura_NaoDeixaOArquivoDeRetornoAberto()
        Call New Dialogos().Executar(
            Sub()
                PorTrasDaLicenca()
                Dim nfe As New NfeInvoiceProcessor("SP", "4.00", New Mivorio.Empresarial.Entities.Faturamento.NotaFiscal.NotaFiscal With {.Codigo = 90, .CodigoUsuario = 3, .CodigoFilial = 1})
                ' The cStat value "A" is not a number, so reading this response fails partway
                ' through.
                nfe.Ler_XML_RetornoWS_3_10("nfeResultMsg", "<retEnviNFe><cStat>A</cStat></retEnviNFe>")
            End Sub)

        ' On Linux, /proc/<pid>/fd lists this process's open files. Retorno_WS_3.xml must be
        ' absent from it, showing the failed read still closed the file.
        Dim descritores = Process.Start(New ProcessStartInfo("ls", "-l /proc/" & Process.GetCurrentProcess().Id & "/fd") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.DoesNotContain("Retorno_WS_3.xml", descritores.StandardOutput.ReadToEnd())
    End Sub

End Class
