Imports System.Drawing
Imports System.Windows.Forms
Imports Xunit

''' <summary>btnFaturamento opens frmFaturamentoAgrupado, behind the check.</summary>
<Collection("Programa")>
Public Class FaturamentoAgrupadoTelaTests

    ''' <summary>
    ''' Seeds certificate series ABC123 with no note series, series 1 of kind NFE, and client 5. It
    ''' adds three notes: 30 and 31 with CD_STATUS 1 and return statuses 100 and 204, and 32 with
    ''' CD_STATUS 2.
    ''' </summary>
    Private Shared Sub Preparar()
        For Each tabela In {"TBL_CONFIGURACOES_SERVER_APP", "TBL_SERIES_NOTAS", "TBL_NOTAS_FATURAMENTO", "TBL_CLIENTES"}
            Executar("DELETE FROM " & tabela)
        Next
        Executar("INSERT INTO TBL_CONFIGURACOES_SERVER_APP (DS_SERIE_CERTIFICADO, CD_SERIE) VALUES ('ABC123', NULL)")
        Executar("INSERT INTO TBL_SERIES_NOTAS (CD_SERIE, DS_ESPECIE) VALUES (1, 'NFE')")
        Executar("INSERT INTO TBL_CLIENTES (CD_CLIENTE, DS_NOME) VALUES (5, 'CLIENTE CINCO')")
        Executar("INSERT INTO TBL_NOTAS_FATURAMENTO (CD_LANCAMENTO, CD_EMPRESA, CD_FILIAL, CD_ENTIDADE, CD_STATUS, NR_DOCUMENTO, VL_TOTAL, CD_STATUS_NFE_RETORNO, DS_STATUS_RETORNO_NFE) VALUES " &
                 "(30, 1, 1, 5, 1, '100', 50, 100, 'Autorizado'), (31, 1, 1, 5, 1, '101', 70, 204, 'Duplicidade'), (32, 1, 1, 5, 2, '102', 90, NULL, NULL)")
    End Sub

    ''' <summary>Clicks btnFaturamento; the answer runs on the screen while it is open. Returns the dialogs seen.</summary>
    Friend Shared Function Abrir(resposta As Action(Of frmFaturamentoAgrupado)) As Dialogos
        Dim dialogos As New Dialogos
        ' The key is the dialog's Text. Dialogos runs this answer on the UI thread while the
        ' dialog is modal, and closing the dialog lets btnFaturamento_Click return.
        dialogos.Respostas("Configuração de Faturamento Agrupado") = Sub(form)
                                                                           resposta(CType(form, frmFaturamentoAgrupado))
                                                                           form.Close()
                                                                       End Sub
        dialogos.Executar(Sub()
                              Dim principal = PorTrasDaLicenca()
                              ' Runs inside Executar, so the modal screen opened by the click is
                              ' met by the answer registered above.
                              Chamar(principal, "btnFaturamento_Click", principal.btnFaturamento, EventArgs.Empty)
                          End Sub)
        Return dialogos
    End Function

    <Fact>
    Public Sub Botao_AbreATelaComAsConfiguracoesEAsNotasLiberadas()
        Preparar()
        Dim serie As String = Nothing, linhas As New List(Of String), cores As New List(Of Color)

        Abrir(Sub(tela)
                  serie = tela.txtSerieCertificado.Text
                  For Each linha As DataGridViewRow In tela.dgvNotas.Rows
                      ' Cell 0 holds the document code and cell 2 the client's name.
                      linhas.Add(CStr(linha.Cells(0).Value) & ";" & CStr(linha.Cells(2).Value))
                      cores.Add(linha.Cells("colStatusRetornoNfe").Style.BackColor)
                  Next
              End Sub)

        Assert.Equal("ABC123", serie)
        ' Note 32 is absent: only rows with CD_STATUS 1 are expected.
        Assert.Equal({"30;CLIENTE CINCO", "31;CLIENTE CINCO"}, linhas)
        ' Note 30 (return 100) is coloured light green and note 31 (return 204) light salmon.
        Assert.Equal({Color.LightGreen, Color.LightSalmon}, cores)
    End Sub

    <Fact>
    Public Sub Ok_GravaASerieEOCertificadoEASerieDesconhecidaESinalizada()
        Preparar()
        Dim erroSerieDesconhecida As String = Nothing, reaberto As String = Nothing

        Abrir(Sub(tela)
                  tela.txtCodigoSerieNota.Text = "999"
                  ' Validating is raised by hand, because the field never loses focus in the test.
                  Chamar(tela, "txtCodigoSerieNota_Validating", tela.txtCodigoSerieNota, New System.ComponentModel.CancelEventArgs())
                  ' The error is read from the ErrorProvider of frm_Principal's default instance,
                  ' not from the screen itself.
                  erroSerieDesconhecida = Global.nServerApp.My.MyProject.Forms.frm_Principal.ErrorProvider.GetError(tela.txtCodigoSerieNota)
                  tela.txtSerieCertificado.Text = "SERIE-XYZ"
                  tela.txtCodigoSerieNota.Text = "1"
                  Chamar(tela, "txtCodigoSerieNota_Validating", tela.txtCodigoSerieNota, New System.ComponentModel.CancelEventArgs())
                  ' Series 1 is validated before saving, so the save writes series 1 together with
                  ' certificate SERIE-XYZ.
                  Chamar(tela, "btnGravar_Click", tela.btnGravar, EventArgs.Empty)
              End Sub)
        ' A second opening reads back what was saved; the label shows series 1's kind, NFE.
        Abrir(Sub(tela) reaberto = tela.txtSerieCertificado.Text & ";" & tela.txtCodigoSerieNota.Text & ";" & tela.lblSerieNotaFiscal.Text)

        Assert.NotEqual("", erroSerieDesconhecida)
        Assert.Equal("SERIE-XYZ;1;NFE", reaberto)
    End Sub

    <Fact>
    Public Sub Faturar_UmaFalhaAoFaturarEAvisada()
        Preparar()

        Dim dialogos = Abrir(Sub(tela)
                                 ' A released note with no company cannot be read.
                                 Executar("INSERT INTO TBL_NOTAS_FATURAMENTO (CD_LANCAMENTO, CD_STATUS) VALUES (33, 1)")
                                 ' Button1_Click is called with no sender, as the screen's Faturar
                                 ' handler.
                                 Chamar(tela, "Button1_Click", Nothing, EventArgs.Empty)
                             End Sub)

        ' One message for the billing, one for the grid reloaded after it.
        Assert.Equal(2, dialogos.Titulos.Where(Function(titulo) titulo.Contains("OCORREU UMA FALHA")).Count())
    End Sub

End Class
