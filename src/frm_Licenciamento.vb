''' <summary>
''' Licensing of an installation with no licence: the company is registered (frm_Empresa) and its
''' licence is asked of the licence server (frm_Principal.Get_Licenca).
''' </summary>
Public Class frm_Licenciamento

    Private Sub btn_Licenciar_Click(sender As Object, e As EventArgs) Handles btn_Licenciar.Click
        Try
            frm_Empresa.ShowDialog()
            My.Settings.DataUltimaAtualizacao = DateTime.Now.AddDays(-20)
            My.Settings.Save()
            frm_Principal.Get_Licenca(True)
            DialogResult = DialogResult.OK
        Catch ex As Exception
            Trata_Erros(ex.Message)
        End Try
    End Sub

End Class
