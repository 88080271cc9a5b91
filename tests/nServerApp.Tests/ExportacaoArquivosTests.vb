Imports System.IO
Imports Xunit

''' <summary>timExportacaoArquivos: the authorised NF-e, their DANFE and the CT-e written to the folders, behind the check.</summary>
<Collection("Programa")>
Public Class ExportacaoArquivosTests

    ''' <summary>
    ''' Both folders live under the test run's base directory, and Preparar recreates them empty.
    ''' </summary>
    Private Shared ReadOnly PastaNfe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "exportacao", "nfe")
    Private Shared ReadOnly PastaCte As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "exportacao", "cte")

    Private Shared Sub Preparar(comPastaCte As Boolean)
        For Each pasta In {PastaNfe, PastaCte}
            If Directory.Exists(pasta) Then Directory.Delete(pasta, True)
            Directory.CreateDirectory(pasta)
        Next
        For Each tabela In {"TBL_CONFIGURACOES_PADRAO_SISTEMA", "TBL_CTE_CONFIGURACOES", "TBL_NOTAS_FATURAMENTO", "TBL_CTE"}
            Executar("DELETE FROM " & tabela)
        Next
        ' Sets the NF-e folder and an export hour of 0 in the system configuration.
        Executar("INSERT INTO TBL_CONFIGURACOES_PADRAO_SISTEMA (DS_DIRETORIO_GERACAO_ARQUIVOS_DANFE, NR_HORA_EXPORTACAO_ARQUIVOS) VALUES ('" & PastaNfe & "', 0)")
        ' Without this row there is no CT-e folder; the second test uses this to show that the
        ' CT-e is then not written.
        If comPastaCte Then Executar("INSERT INTO TBL_CTE_CONFIGURACOES (DS_DIRETORIO_PADRAO_EXPORTACAO_XML) VALUES ('" & PastaCte & "')")
        ' Notes 20 and 21 carry return status 100 and note 22 carries 204. Only the first two are
        ' expected among the exported files.
        Executar("INSERT INTO TBL_NOTAS_FATURAMENTO (CD_LANCAMENTO, CD_EMPRESA, CD_FILIAL, NR_CHAVE_NFE, CD_STATUS_NFE_RETORNO, IM_XML) VALUES " &
                 "(20, 1, 1, 'CHAVE20', 100, convert_to('<nfeProc>20</nfeProc>', 'UTF8')), (21, 1, 1, 'CHAVE21', 100, convert_to('<nfeProc>21</nfeProc>', 'UTF8')), " &
                 "(22, 1, 1, 'CHAVE22', 204, convert_to('<nfeProc>22</nfeProc>', 'UTF8'))")
        Executar("INSERT INTO TBL_CTE (NR_CHAVE_CTE, CD_STATUS, IM_XML) VALUES ('CTE1', 100, convert_to('<cteProc>1</cteProc>', 'UTF8'))")
    End Sub

    Private Shared Function Arquivos() As String
        ' File names from both folders, sorted and joined with spaces, so that one string compares
        ' the whole output.
        Return String.Join(" ", Directory.GetFiles(PastaNfe).Concat(Directory.GetFiles(PastaCte)).Select(Function(arquivo) Path.GetFileName(arquivo)).OrderBy(Function(nome) nome))
    End Function

    Private Shared _xmlNota20 As String

    Private Shared Function Tick() As String
        Dim escritos As String = Nothing
        Call New Dialogos().Executar(Sub()
                                         Dim principal = PorTrasDaLicenca()
                                         ' Endereco_Conexao is set to Servidor before the handler
                                         ' runs.
                                         Endereco_Conexao = Servidor
                                         Chamar(principal, "timExportacaoArquivos_Tick", principal.timExportacaoArquivos, EventArgs.Empty)
                                         ' Wait blocks until the task that the tick stored in
                                         ' _processoDownloadArquivos finishes.
                                         CType(Campo(principal, "_processoDownloadArquivos"), Task).Wait()
                                         escritos = Arquivos()
                                         ' Kept so the test can compare it with the XML stored for
                                         ' note 20.
                                         _xmlNota20 = File.ReadAllText(Path.Combine(PastaNfe, "CHAVE20-nfe.xml"))
                                         ' Clears the folders and ticks again; anything written
                                         ' now would be a document exported twice.
                                         For Each arquivo In Directory.GetFiles(PastaNfe).Concat(Directory.GetFiles(PastaCte))
                                             File.Delete(arquivo)
                                         Next
                                         Chamar(principal, "timExportacaoArquivos_Tick", principal.timExportacaoArquivos, EventArgs.Empty)
                                         CType(Campo(principal, "_processoDownloadArquivos"), Task).Wait()
                                     End Sub)
        Return escritos
    End Function

    <Fact>
    Public Sub NaHora_EscreveAsNfeAutorizadasComDanfeEOCteUmaVez()
        Preparar(True)

        ' Each authorised note gives an XML and a DANFE PDF named by its key, and the CT-e gives
        ' an XML; note 22 gives nothing.
        Assert.Equal("CHAVE20-danfe.pdf CHAVE20-nfe.xml CHAVE21-danfe.pdf CHAVE21-nfe.xml CTE1-cte.xml", Tick())
        Assert.Equal("<nfeProc>20</nfeProc>", _xmlNota20)
        ' The second tick wrote nothing.
        Assert.Equal("", Arquivos())
    End Sub

    <Fact>
    Public Sub SemPastaDeCte_SoAsNfeSaoEscritas()
        Preparar(False)

        Assert.Equal("CHAVE20-danfe.pdf CHAVE20-nfe.xml CHAVE21-danfe.pdf CHAVE21-nfe.xml", Tick())
    End Sub

End Class
