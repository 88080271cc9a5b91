' Edits the stored settings for grouped automatic invoicing, namely the certificate serial and the
' invoice series code, and lists the invoices that service returns. On load the three services are
' built and then Consultar reads the settings into the fields and fills the grid, so any later
' handler can rely on those fields. Field checks only set or clear messages on the main form's
' ErrorProvider, and Gravar reads those messages before writing the settings back. Both the save
' and the billing button reload the grid afterwards, even when they fail.
Imports System.ComponentModel
Imports System.Security.Cryptography.X509Certificates
Imports Ninject
Imports Mivorio.Empresarial
Imports Mivorio.Empresarial.Negocios
Imports Mivorio.Empresarial.Utilitarios.Seguranca
Imports Mivorio.Empresarial.BD.Tabelas.ServerApp
Imports Mivorio.Empresarial.Entities.Filial
Imports Mivorio.Empresarial.Negocios.Faturamento
Imports Mivorio.Empresarial.Repositorio

Public Class frmFaturamentoAgrupado

    Private _buscarIntegracaoWelvedexServico As ServerApp.BuscarServerAppServico
    Private _filialRepositorio As FilialRepositorio.FilialRepositorio
    Private _faturamentoAgrupadoAutomaticoServico As FaturamentoAgrupadoAutomaticoServico
    ''' <summary>
    ''' Settings record read by Consultar and changed in place by Gravar; Gravar does nothing while
    ''' it is Nothing.
    ''' </summary>
    Private configuracoesServerApp As ConfiguracoesServerApp

    Private Sub frmFaturamentoAgrupado_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The services must exist before Consultar runs, because it uses all three.
        Me._buscarIntegracaoWelvedexServico = New ServerApp.BuscarServerAppServico(IoC.Kernel.Get(Of BD.BancoContexto))
        Me._faturamentoAgrupadoAutomaticoServico = New FaturamentoAgrupadoAutomaticoServico(IoC.Kernel.Get(Of BD.BancoContexto))
        Me._filialRepositorio = New Repositorio.FilialRepositorio.FilialRepositorio(DBO.RepositorioBaseEmpresarial.ObterInstancia)

        Me.Consultar()

        Me.SetarToolTip()
    End Sub

    Private Sub btnGravar_Click(sender As Object, e As EventArgs) Handles btnGravar.Click
        Me.Gravar()
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        Me.Dispose()
    End Sub

    Private Sub frmFaturamentoAgrupado_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        Enter_Tab(Me, e)
    End Sub

    Private Sub frmFaturamentoAgrupado_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Libera_Form(Me)
    End Sub

    ''' <summary>
    ''' Never sets e.Cancel, so focus can still leave an empty field; the message stays in the
    ''' ErrorProvider until Gravar checks it.
    ''' </summary>
    Private Sub txtSerieCertificado_Validating(sender As Object, e As CancelEventArgs) Handles txtSerieCertificado.Validating
        Try
            If String.IsNullOrEmpty(Me.txtSerieCertificado.Text) Then
                Provider_Erro(frm_Principal.ErrorProvider, Me.txtSerieCertificado, "A Série do Certificado é Obrigatório.")
            Else
                Provider_Erro(frm_Principal.ErrorProvider, Me.txtSerieCertificado, String.Empty)
            End If
        Catch ex As Exception
            Trata_Erros(ex.Message)
        End Try
    End Sub

    Private Sub txtSerieCertificado_GotFocus(sender As Object, e As EventArgs) Handles txtSerieCertificado.GotFocus
        ComFocus(Me.txtSerieCertificado, "Número de série do certificado.", 0)
    End Sub

    Private Sub txtSerieCertificado_LostFocus(sender As Object, e As EventArgs) Handles txtSerieCertificado.LostFocus
        SemFocus(Me.txtSerieCertificado, 1)
    End Sub

    Private Sub txtCodigoSerieNota_Validating(sender As Object, e As CancelEventArgs) Handles txtCodigoSerieNota.Validating
        Try
            ' The label is cleared first so a rejected or empty code never keeps the previous
            ' series' description.
            Me.lblSerieNotaFiscal.Text = String.Empty

            If String.IsNullOrEmpty(Me.txtCodigoSerieNota.Text) Then
                Provider_Erro(frm_Principal.ErrorProvider, Me.txtCodigoSerieNota, "O Código de Série da Nota é Obrigatório.")
            Else
                ' CInt throws on text it cannot convert; the Catch then reports the message and
                ' the field keeps its text.
                Dim serieNota = Me._filialRepositorio.ObterSerieNota(CInt(Me.txtCodigoSerieNota.Text))

                If serieNota Is Nothing Then
                    Provider_Erro(frm_Principal.ErrorProvider, Me.txtCodigoSerieNota, "Informe um código de série válido.")
                    ' Clearing a rejected code means Gravar later sees an empty field and flags it
                    ' as required.
                    Me.txtCodigoSerieNota.Text = String.Empty
                    Exit Sub
                End If

                Provider_Erro(frm_Principal.ErrorProvider, Me.txtCodigoSerieNota, String.Empty)
                Me.lblSerieNotaFiscal.Text = serieNota.Especie
            End If
        Catch ex As Exception
            Trata_Erros(ex.Message)
        End Try
    End Sub

    Private Sub txtCodigoSerieNota_GotFocus(sender As Object, e As EventArgs) Handles txtCodigoSerieNota.GotFocus
        ComFocus(Me.txtCodigoSerieNota, "Código da série da nota fiscal.", 0)
    End Sub

    Private Sub txtCodigoSerieNota_LostFocus(sender As Object, e As EventArgs) Handles txtCodigoSerieNota.LostFocus
        SemFocus(Me.txtCodigoSerieNota, 1)
    End Sub

    Private Sub txtCodigoSerieNota_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtCodigoSerieNota.KeyPress
        ' Every key is swapped for the character code that Numeros returns for it, which limits
        ' what reaches the CInt calls on this field.
        e.KeyChar = Convert.ToChar(Numeros(Convert.ToInt32(e.KeyChar)))
    End Sub

    ''' <summary>
    ''' Saves only after Consultar has loaded a settings record; without one the click just reloads
    ''' the grid.
    ''' </summary>
    Private Sub Gravar()
        Try
            If Me.configuracoesServerApp IsNot Nothing Then
                frm_Principal.st_Menu.Text = "Aguarde... Validando Campos Obrigatórios."
                ' DoEvents lets the status bar text repaint before the slower work that follows.
                Application.DoEvents()

                ' These repeat the Validating checks, because a field that never received focus
                ' was never validated.
                If String.IsNullOrEmpty(Me.txtSerieCertificado.Text) Then
                    Provider_Erro(frm_Principal.ErrorProvider, Me.txtSerieCertificado, "A Série do Certificado é Obrigatório.")
                End If

                If String.IsNullOrEmpty(Me.txtCodigoSerieNota.Text) Then
                    Provider_Erro(frm_Principal.ErrorProvider, Me.txtCodigoSerieNota, "O Código de Série da Nota é Obrigatório.")
                End If

                ' Any ErrorProvider message on the form blocks the save, including a stale one
                ' left by Validating on an invalid series code.
                If Verifica_ErrorProvider(Me, frm_Principal.ErrorProvider) Then
                    MsgBox("Existem Campos que ainda não Foram Válidados. Favor Corrigir!", MsgBoxStyle.Critical, My.Application.Info.Title)
                    Seta_Foco_Erro(frm_Principal.ErrorProvider, Me)
                    ' Exit Sub still runs the Finally block, so the grid is refreshed even when
                    ' validation stops the save.
                    Exit Sub
                End If

                frm_Principal.st_Menu.Text = "Aguarde... Iniciando Gravação."
                Application.DoEvents()

                Me.configuracoesServerApp.SerieCertificado = Me.txtSerieCertificado.Text
                Me.configuracoesServerApp.CodigoSerie = CInt(Me.txtCodigoSerieNota.Text)
                ' The same record returned by ObterConfiguracao is sent back with the two fields
                ' changed.
                Me._buscarIntegracaoWelvedexServico.AtualizarConfiguracoesServerApp(Me.configuracoesServerApp)

                MsgBox("Dados Atualizados com Sucesso.", MsgBoxStyle.Information, My.Application.Info.Title)
                frm_Principal.st_Menu.Text = "Pronto."
            End If
        Catch ex As Exception
            Trata_Erros(ex.Message)
        Finally
            Me.PopularGrid()
        End Try
    End Sub


    ''' <summary>
    ''' Fields are cleared first, so when no settings record exists they stay empty and the series
    ''' label stays blank.
    ''' </summary>
    Private Sub Consultar()
        Try
            LimparCampos()

            Me.configuracoesServerApp = Me._buscarIntegracaoWelvedexServico.ObterConfiguracao()

            If Me.configuracoesServerApp IsNot Nothing Then
                With configuracoesServerApp
                    Me.txtSerieCertificado.Text = .SerieCertificado
                    ' IIf returns Object; a CodigoSerie with no value becomes empty text, and
                    ' otherwise the number is shown as text, e.g. 3 becomes "3".
                    Me.txtCodigoSerieNota.Text = IIf(Not .CodigoSerie.HasValue, String.Empty, .CodigoSerie)
                End With
            End If

            ' The label lookup runs here directly because loading the text does not trigger the
            ' Validating handler.
            If Not String.IsNullOrEmpty(Me.txtCodigoSerieNota.Text) Then
                Dim serieNota = Me._filialRepositorio.ObterSerieNota(CInt(Me.txtCodigoSerieNota.Text))

                If serieNota IsNot Nothing Then
                    Me.lblSerieNotaFiscal.Text = serieNota.Especie
                End If
            End If

            Me.PopularGrid()
        Catch ex As Exception
            Trata_Erros(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rows are cleared outside the Try, so a failure while loading leaves the grid empty or partly
    ''' filled instead of showing old rows.
    ''' </summary>
    Private Sub PopularGrid()
        dgvNotas.Rows.Clear()
        Try
            For Each nota In Me._faturamentoAgrupadoAutomaticoServico.ObterNotasFiscais()
                ' Values are given in column order; the last column joins the return code and its
                ' message, e.g. code 204 with message X becomes "204 : X", or is empty when there
                ' is no code.
                Dim indiceLinha = dgvNotas.Rows.Add(nota.Codigo,
                                           nota.DataCadastro,
                                           nota.Cliente.Nome,
                                           nota.Status,
                                           nota.NumeroDocumento,
                                           nota.Valor,
                                           nota.ChaveEletronica,
                                           IIf(Not nota.CodigoStatusNfeRetorno.HasValue, String.Empty, String.Format("{0} : {1}", nota.CodigoStatusNfeRetorno, nota.StatusRetornoNFe)))

                ' Code "100" is painted light green with black text, any other code salmon with
                ' white text, and a row without a code keeps the default style.
                If nota.CodigoStatusNfeRetorno = "100" Then
                    dgvNotas.Rows(indiceLinha).Cells("colStatusRetornoNfe").Style.ForeColor = Color.Black
                    dgvNotas.Rows(indiceLinha).Cells("colStatusRetornoNfe").Style.BackColor = Color.LightGreen
                ElseIf Not String.IsNullOrEmpty(nota.CodigoStatusNfeRetorno.ToString) Then
                    dgvNotas.Rows(indiceLinha).Cells("colStatusRetornoNfe").Style.BackColor = Color.LightSalmon
                    dgvNotas.Rows(indiceLinha).Cells("colStatusRetornoNfe").Style.ForeColor = Color.White
                End If
            Next
        Catch ex As Exception
            Trata_Erros(ex.Message)
        End Try
    End Sub

    Private Sub LimparCampos()
        Me.txtSerieCertificado.Text = String.Empty
        Me.txtCodigoSerieNota.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Opens the certificate picker in UtilitarioCertificadoDigital; any error text it returns is
    ''' shown as a warning before the serial is copied.
    ''' </summary>
    Private Sub btnSerieCertificado_Click(sender As System.Object, e As System.EventArgs) Handles btnSerieCertificado.Click
        Try
            Dim erro As String = ""
            Dim certificado As X509Certificate2 = UtilitarioCertificadoDigital.ObterCertificado(erro, False)

            If Not String.IsNullOrEmpty(erro) Then
                MsgBox(erro, MsgBoxStyle.Exclamation, My.Application.Info.Title)
            End If

            Me.txtSerieCertificado.Text = certificado.SerialNumber
        Catch ex As Exception
            Trata_Erros(ex.Message)
        Finally
            ' Validation is run again in Finally so the ErrorProvider matches the field whether or
            ' not a certificate was chosen.
            Me.txtSerieCertificado_Validating(sender, New CancelEventArgs)
        End Try
    End Sub

    Private Sub SetarToolTip()
        Me.ToolTip1.SetToolTip(Me.btnSerieCertificado, "Localizar um certificado!")

        Me.ToolTip1.SetToolTip(Me.btnPesquisarSerieNota, "Pesquisar serie da nota!")

        Me.ToolTip1.SetToolTip(Me.btnGravar, "Clique para confirmar a gravação!")

        Me.ToolTip1.SetToolTip(Me.btnCancelar, "Clique para cancelar!")
    End Sub

    ''' <summary>
    ''' Bills the invoices with a new service instance and a fresh BancoContexto instead of the
    ''' form's fields, passing FaturarNotas the list that ObterNotasFiscais returns at the moment of
    ''' the click.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            Dim faturamento As New FaturamentoAgrupadoAutomaticoServico(IoC.Kernel.Get(Of BD.BancoContexto))

            Dim servico As New FaturamentoAgrupadoServico

            servico.FaturarNotas(faturamento.ObterNotasFiscais)

        Catch ex As Exception
            Trata_Erros(ex.Message)
        Finally
            ' Reloads the grid after billing, even when billing fails, so the return codes and
            ' colours shown are current.
            PopularGrid()
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the grid on demand without running a query for settings.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        PopularGrid()
    End Sub
End Class
