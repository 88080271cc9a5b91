Imports System.IO
Imports Xunit

<Collection("Programa")>
Public Class InicioTests

    <Fact>
    Public Sub SemArquivoDeConexao_AbreAConfiguracaoDeConexoes()
        Dim arquivo = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "conexao_gerenciador.xml")
        If File.Exists(arquivo) Then File.Delete(arquivo)
        Dim dialogos As New Dialogos

        dialogos.Executar(Sub()
                              Dim principal As New frm_Principal
                              principal.Show()
                          End Sub)

        Assert.Contains("Configuração de Conexões", dialogos.Titulos)
        Assert.False(File.Exists(arquivo))
    End Sub

End Class
