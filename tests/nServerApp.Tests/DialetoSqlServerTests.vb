Imports Xunit

''' <summary>The SQL Server forms that the program's own helpers send, run on the tests' database.</summary>
<Collection("Programa")>
Public Class DialetoSqlServerTests

    <Fact>
    Public Sub BuscaDataHoraServidor_LeOGetDate()
        ' Conectar is called on the test thread, outside Dialogos, because reading the server time
        ' opens no form.
        Conectar()

        ' The argument 4 is passed as it stands; the test only needs the server's clock to be
        ' within a minute of the test machine's.
        Dim agora = Busca_DataHora_Servidor(4)

        Assert.InRange(agora, Now.AddMinutes(-1), Now.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub VerificaDateFormat_LeODbccUserOptions()
        Conectar()
        Dim formato As String = Nothing

        ' frm_Principal is built inside Dialogos.Executar so the form lives on the shared UI
        ' thread, and any message box it raises is answered instead of blocking the test.
        Call New Dialogos().Executar(Sub()
                                         Dim principal As New frm_Principal
                                         Chamar(principal, "Verifica_DateFormat")
                                         formato = CStr(Campo(principal, "Ds_DateFormat"))
                                     End Sub)

        ' The tests' database session is expected to report the day-month-year order.
        Assert.Equal("dmy", formato)
    End Sub

    <Fact>
    Public Sub VerificarCheckSum_ConcatenaComIsNullNoEsquemaDbo()
        ' Leaves exactly one configuration row, so a match can only come from this CNPJ and a miss
        ' from any other.
        Executar("DELETE FROM TBL_CONFIGURACOES_PERSONALIZACAO")
        Executar("INSERT INTO TBL_CONFIGURACOES_PERSONALIZACAO (NR_CNPJCPF, NR_COMPUTADOR) VALUES ('CNPJ-A', 'PC1')")

        ' Taken while DS_FILIAL_NAO_UTILIZA_PDV is still null, and with the CNPJ in lower case to
        ' show the lookup still finds the upper-case row.
        Dim comFilialNula = VerificarCheckSum("cnpj-a")
        ' Puts the literal text 'NULL' in the column. The next checksum must equal the first, so a
        ' null column has to enter the concatenation as that same text.
        Executar("UPDATE TBL_CONFIGURACOES_PERSONALIZACAO SET DS_FILIAL_NAO_UTILIZA_PDV = 'NULL'")

        Assert.NotNull(comFilialNula)
        Assert.Equal(comFilialNula, VerificarCheckSum("CNPJ-A"))
        ' No row has this CNPJ, so the helper returns Nothing rather than a checksum.
        Assert.Null(VerificarCheckSum("OUTRO"))
    End Sub

    <Fact>
    Public Sub AbrirRecordSet_AcrescentaNoLockAntesDoWhere()
        Executar("DELETE FROM TBL_LOG")
        Executar("INSERT INTO TBL_LOG (CD_USUARIO, DS_FORMULARIO, DT_LOG) VALUES (7, 'Teste', GETDATE())")
        ' A client-side cursor is what makes RecordCount give the real row count, where a
        ' forward-only server cursor reports -1.
        Dim tabela As New ADODB.Recordset With {.ActiveConnection = CnBanco, .CursorLocation = ADODB.CursorLocationEnum.adUseClient}

        ' The filter is written as 'teste' against a stored 'Teste', and the table carries the
        ' DBO. prefix; one row must still come back through Abrir_RecordSet.
        Abrir_RecordSet("Teste", "Teste", 0, tabela, "SELECT CD_USUARIO FROM DBO.TBL_LOG WHERE DS_FORMULARIO = 'teste'")

        Assert.Equal(1, tabela.RecordCount)
        Assert.Equal(7, CInt(tabela.Fields("CD_USUARIO").Value))
    End Sub

    <Fact>
    Public Sub BuscaCampoTabelaTop_OrdenaPelaColuna()
        Executar("DELETE FROM TBL_LOG")
        Executar("INSERT INTO TBL_LOG (CD_USUARIO, DS_FORMULARIO, DT_LOG) VALUES (7, 'Teste', GETDATE()), (3, 'Teste', GETDATE())")
        Dim primeiro As String = Nothing
        Dim dialogos As New Dialogos

        ' Two rows, 7 then 3, are inserted. Ordering by CD_USUARIO makes 3 the top value, and it
        ' is returned as text.
        dialogos.Executar(Sub() primeiro = Busca_Campo_Tabela_Top("CD_USUARIO", "DBO.TBL_LOG", "", "CD_USUARIO"))

        Assert.Equal("3", primeiro)
        ' An empty title list means the helper raised no error message.
        Assert.Empty(dialogos.Titulos)
    End Sub

    <Fact>
    Public Sub GravaImagemBoleto_SemConexao_AvisaAFalha()
        Conectar()
        ' Closing the shared connection makes the image write fail. The failure must surface as a
        ' message box rather than as an exception.
        CnBanco.Close()
        Dim dialogos As New Dialogos

        dialogos.Executar(Sub() Grava_Imagem_Boleto("TBL_NOTAS_FATURAMENTO", "CD_LANCAMENTO = 1"))

        Assert.True(dialogos.Contem("OCORREU UMA FALHA"))
    End Sub

    <Fact>
    Public Sub FormatHoraEArredondarValor_LeemOValorDado()
        Dim hora As New System.Windows.Forms.TextBox

        ' Five digits are read as H MM SS, so 93015 becomes 9:30:15.
        Call New Dialogos().Executar(Sub() Format_Hora(hora, "93015"))

        Assert.Equal("9:30:15", hora.Text)
        ' New Decimal(1050, 0, 0, False, 3) is 1.050 with scale 3, and rounding it to two places
        ' gives 1.05.
        Assert.Equal(1.05D, ArredondarValor(New Decimal(1050, 0, 0, False, 3), 2))
        ' 0.125 sits exactly on the midpoint and must go to 0.13, away from zero, not to the even
        ' 0.12.
        Assert.Equal(0.13D, ArredondarValor(0.125D, 2))
    End Sub

    <Fact>
    Public Sub GetProxy_SemPortaOuUmPorProtocolo()
        ' Writes to the current user's Internet Settings key, which Get_Proxy reads.
        Dim chave = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings")
        Try
            chave.SetValue("ProxyEnable", 1)
            chave.SetValue("ProxyServer", "proxy.local")
            ' A ProxyServer value with no port yields port 80.
            Assert.Equal(New Uri("http://proxy.local:80/"), Get_Proxy().Address)
            chave.SetValue("ProxyServer", "http=proxy.local:3128;https=proxy.local:3129")
            ' With per-protocol entries, the http= entry is chosen, which gives port 3128.
            Assert.Equal(New Uri("http://proxy.local:3128/"), Get_Proxy().Address)
        Finally
            ' The values are removed even when an assertion fails, so the user's proxy settings
            ' are not left changed.
            chave.DeleteValue("ProxyEnable")
            chave.DeleteValue("ProxyServer")
        End Try
    End Sub

End Class
