Imports System.IO
Imports System.Xml
Imports ADODB
Imports Mivorio.Empresarial.Utilitarios.DadosConexao

Partial Public Class frm_Principal

    Private _bloqueioInstancia As FileStream

    ''' <summary>
    ''' Reads the user and the encrypted password of the chosen connection from
    ''' conexao_gerenciador.xml, opens CnBanco and joins the framework to the same database.
    ''' </summary>
    Private Sub Abre_Link()
        Dim X_Crypto As New Cryptografia
        Dim doc As New XmlDocument
        doc.Load(My.Application.Info.DirectoryPath & "\conexao_gerenciador.xml")
        Dim node As XmlNode = doc.SelectSingleNode("//conection_" & txt_Servidor.Text)

        nomeBancoDeDados = txt_Database.Text
        User_DB = node.SelectSingleNode("user").InnerText
        Senha_DB = X_Crypto.clsCrypto(node.SelectSingleNode("password").InnerText, False)

        ' The connection dialog's test leaves CnBanco open on the values it tried.
        If CnBanco.State = ObjectStateEnum.adStateOpen Then CnBanco.Close()
        CnBanco.CursorLocation = CursorLocationEnum.adUseClient
        CnBanco.ConnectionString = "Provider=SQLOLEDB.1;Password = " & Senha_DB & ";Persist Security Info = True; User ID = " & User_DB & " ;Initial Catalog = " & nomeBancoDeDados & "; Data Source = " & Endereco_Conexao
        CnBanco.Open()

        InjetarDependencias(CnBanco.ConnectionString)
        ResolverDependencias()
    End Sub

    ''' <summary>
    ''' False when another nServerApp process is already running from this folder: the running copy
    ''' holds a lock on nServerApp.lock for as long as it lives.
    ''' </summary>
    Private Function Busca_Programa_Aberto() As Boolean
        Try
            _bloqueioInstancia = New FileStream(My.Application.Info.DirectoryPath & "\nServerApp.lock", FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
            _bloqueioInstancia.Lock(0, 1)
            Return True
        Catch ex As IOException
            Return False
        End Try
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
