' Supports the main form's automatic tasks. It starts the automatic collection-letter send and
' records when adjustments, backup and two other tasks last ran. Three small classes wrap single
' jobs, and each one only forwards to the service in its public field, so that field must be
' assigned before the job method is called.
Imports Mivorio.Empresarial.Negocios.Dtos
Imports Mivorio.Empresarial.Negocios.Financeiro.CartaCobranca
Imports Mivorio.Empresarial.Negocios.BancoDados
Imports Mivorio.Empresarial.DBO
Imports nMivorio.IntegradorAccera

Partial Public Class frm_Principal

    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Hands back the service's task without awaiting it, so the caller chooses when to await it
    ''' and read its integer result.
    ''' </summary>
    Private Function RunAutomaticCollectionLetter() As Task(Of Integer)
        Return _cartaCobrancaService.EnvioCartaCobrancaAutomatico()
    End Function

    ''' <summary>
    ''' Each Mark method overwrites its field with the current local time from Now.
    ''' </summary>
    Private Sub MarkAjustesExecution()
        _dataExecucaoAjustes = Now()
    End Sub
    Private Sub MarkBackupExecution()
        _dataExecucaoBackup = Now()
    End Sub
    Private Sub MarkBasfExecution()
        _dataExecucaoBasf = Now()
    End Sub
    Private Sub MarkBayerExecution()
        _dataExecucaoBayer = Now()
    End Sub

    Friend NotInheritable Class AdjustmentsJob
        Public AjustesService As AjustesBancoDadosServico

        Friend Sub ExecuteAutomaticAdjustments()
            AjustesService.ExecutarAjustesAutomaticos()
        End Sub
    End Class

    Friend NotInheritable Class BackupJob
        Public BackupService As BackupBancoDadosServico

        Friend Sub PerformAutomaticBackup()
            BackupService.RealizarBackupAutomatico()
        End Sub
    End Class

    Friend NotInheritable Class AcceraIntegrationRunner
        Public AcceraGenerator As GeradorAccera

        Friend Sub RunAutomaticIntegration()
            AcceraGenerator.ExecutarIntegracaoAutomatica(RepositorioBaseEmpresarial.ObterInstancia)
        End Sub
    End Class
End Class
