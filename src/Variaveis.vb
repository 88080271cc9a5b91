''' <summary>
''' Holds program-wide values as public fields of a Module, so each one is a single Shared copy read
''' and written directly by any code in the program. Fields start at their type defaults (0, False,
''' Nothing or Date.MinValue) until some code assigns them, and nothing here guards concurrent reads
''' or writes from different threads.
''' </summary>
Module Variaveis
    Public Codigo_Pesquisado As Long
    Public Codigo_Usuario As Long
    Public Codigo_Empresa As Long
    Public Codigo_Filial As Long
    Public Cd_CalcCustoMedio As Long
    Public Cod_Faturamento As Long

    Public X_Material_Estoque_Auditado As Integer
    Public Dt_Material_Estoque_Auditado As Date

    Public Nr_Serie_HD As String
    Public Nr_CNPJCPF As String
    Public CodigoIDLicenca As Integer

    Public Cd_Novo As Integer
    Public Cd_Editar As Integer
    Public Cd_Excluir As Integer
    Public Cd_Pesquisar As Integer
    Public Cd_Imprimir As Integer
    Public Cd_Salvar As Integer
    Public Cd_Cancelar As Integer
    Public Cd_Ajuda As Integer
    Public Cd_InfoTab As Integer
    Public Cd_Sair As Integer

    Public Cd_Campo_Pesq As Integer
    Public Codigo_Campo As Integer
    Public X_Metodo As Boolean
    Public frm_Nome As String
    Public frm_Chamou As String
    Public txt_DescCampo As String
    Public Ds_Nome_Certificado As String

    Public _nomeEmpresa As String

    Public Ds_ServerName_Relatorio As String
    Public Ds_DatabaseName_Relatorio As String
    Public Ds_Formula_Relatorio As String


    Public Imp_Estilo As Byte
    Public Imp_Destino As Byte

    Public X_UsuarioADM As Byte
End Module
