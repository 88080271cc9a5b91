Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>The mobile integration's error log file, behind the check.</summary>
<Collection("Programa")>
Public Class LogIntegracaoMobileTests

    <Fact>
    Public Sub LogDeErros_EscreveOsErrosDaEmpresaELimpaATabela()
        ' Emptying the table first means the three rows inserted next are the only error rows the
        ' log step can see.
        Executar("DELETE FROM TBL_EMPRESAS_ECOMMERCE_LOG_ERROS")
        ' Rows 7 and 8 belong to company 0, branch 0; row 9 belongs to company 1, branch 1 and
        ' must survive both runs untouched.
        Executar("INSERT INTO TBL_EMPRESAS_ECOMMERCE_LOG_ERROS (CD_EMPRESA, CD_FILIAL, CD_REGISTRO, DS_ERRO, DS_TIPO_SERVICO) VALUES " &
                 "(0, 0, '7', 'Chave inválida', 'PRODUTO'), (0, 0, '8', 'Chave inválida', 'ESTOQUE'), (1, 1, '9', 'Outra filial', 'CLIENTE')")
        ' The file name carries today's date as day-month-year, so the test must build it the same
        ' way the program does.
        Dim arquivo = Path.Combine(Application.StartupPath, "Log_Integracao_Mobile", "Log Erro Integração Mobile " & Format(Now, "dd-MM-yyyy") & ".txt")
        ' Deleting any earlier file makes the assertions depend only on this run, since the second
        ' call adds its text to the same file.
        If File.Exists(arquivo) Then File.Delete(arquivo)

        Call New Dialogos().Executar(Sub()
                                         Dim principal = PorTrasDaLicenca()
                                         Chamar(principal, "CriarArquivoLogErroIntegracaoMobile")
                                         ' The first call writes rows 7 and 8 and removes them
                                         ' from the table, so this second call finds nothing for
                                         ' the company and writes the no-errors message instead.
                                         Chamar(principal, "CriarArquivoLogErroIntegracaoMobile")
                                     End Sub)

        Dim texto = File.ReadAllText(arquivo)
        Assert.Contains("CodigoRegistro: 7;", texto)
        Assert.Contains("CodigoRegistro: 8;", texto)
        Assert.Contains("Erro: Chave inválida;", texto)
        Assert.DoesNotContain("Outra filial", texto)
        Assert.Contains("Não existe erros a serem listados", texto)
        ' CnBanco is connected before the raw query, whose string_agg over the leftover rows must
        ' yield exactly "9".
        Conectar()
        Assert.Equal("9", CStr(CnBanco.Execute("SELECT string_agg(CD_REGISTRO, ',') FROM TBL_EMPRESAS_ECOMMERCE_LOG_ERROS").Fields(0).Value))
    End Sub

End Class
