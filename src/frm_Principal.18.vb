Imports ADODB
Imports Mivorio.Empresarial.Utilitarios.DadosConexao

Partial Public Class frm_Principal

    ''' <summary>
    ''' Reads the connection from conexao_gerenciador.xml, opens CnBanco and joins the framework.
    ''' </summary>
    Private Sub Abre_Link()
        Throw New NotImplementedException()
    End Sub

    ''' <summary>False when another nServerApp process is already running.</summary>
    Private Function Busca_Programa_Aberto() As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>Asks the licence server for this company's licence and stores it.</summary>
    Private Sub Get_Licenca(ByVal X_Mostrar_MsgBox As Boolean)
        Throw New NotImplementedException()
    End Sub

    Private Function GetTotaisConexoesLicenciadas() As String
        Throw New NotImplementedException()
    End Function

    Private Sub CarregarConfiguracoesIniciaisEmpresarial()
        Throw New NotImplementedException()
    End Sub

    Private Sub VerificarThreadAtualizacaoEstoque()
        Throw New NotImplementedException()
    End Sub

    Private Sub HabilitarBI(habilitar As Boolean, minutos As Integer)
        Throw New NotImplementedException()
    End Sub

    Private Function ObterConexaoRelatorio() As ConexaoDados
        Throw New NotImplementedException()
    End Function

    Private Function ValidarConfiguracaoHoraExportacao() As Boolean
        Throw New NotImplementedException()
    End Function

    Private Function RetornarComandoSqlNotasEmitidasCanceladas() As String
        Throw New NotImplementedException()
    End Function

    Private Function RetornarComandoSqlNotasFaturamentoCanceladas() As String
        Throw New NotImplementedException()
    End Function

    Private Sub Verifica_Estoque_Kardex(ByRef cn As Connection)
        Throw New NotImplementedException()
    End Sub

    Private Function Atualiza_Custo(ByRef conexaoBanco As Connection,
                                    ByVal Cd_Empresa As Long,
                                    ByVal Cd_Material As Long,
                                    ByVal Dt_Movimento As Date,
                                    ByVal Cd_Filial As Long,
                                    ByVal Cd_Lancamento As Long,
                                    ByVal Cd_Origem As Long,
                                    ByVal Cd_Id_Item_lancamento As Long,
                                    Optional ByVal Cd_ContadorAuxiliar As Long = 0,
                                    Optional ByVal X_Saldo_Diferente As Boolean = False) As Boolean
        Throw New NotImplementedException()
    End Function

End Class
