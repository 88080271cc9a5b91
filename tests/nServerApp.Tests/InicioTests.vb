Imports System.IO
Imports Xunit

<Collection("Programa")>
Public Class InicioTests

    <Fact>
    Public Sub SemArquivoDeConexao_AbreAConfiguracaoDeConexoes()
        ' Deletes the connection file beside the test binaries, so that start-up finds none.
        Dim arquivo = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "conexao_gerenciador.xml")
        If File.Exists(arquivo) Then File.Delete(arquivo)
        Dim dialogos As New Dialogos
        Dim fechou As Boolean

        dialogos.Executar(Sub()
                              Dim principal As New frm_Principal
                              principal.Show()
                              ' Read right after Show: the form is expected to have disposed
                              ' itself once the connection setup dialog has closed.
                              fechou = principal.IsDisposed
                          End Sub)

        Assert.Contains("Configuração de Conexões", dialogos.Titulos)
        ' The dialog is expected not to create the connection file.
        Assert.False(File.Exists(arquivo))
        Assert.True(fechou)
    End Sub

End Class
