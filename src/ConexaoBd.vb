Imports System.Data.SqlClient

Friend Module ConexaoBd

    ''' <summary>
    ''' WithEvents lets Handles clauses elsewhere subscribe to this connection's events, and As New
    ''' creates it when the module initializes.
    ''' </summary>
    Public WithEvents CnBanco As New ADODB.Connection
    Public CnRelatorio As String
    Public Endereco_Conexao As String
    Public nomeBancoDeDados As String
    Public User_DB As String
    Public Senha_DB As String

    ''' <summary>
    ''' Unlike CnBanco, these SqlConnection fields start as Nothing until assigned.
    ''' </summary>
    Public CnBanco_ADONET As SqlConnection

    Public CnBanco_ADONET_Calcula_Custo As SqlConnection
    Public CnBanco_ADONET_Calcula_Estoque As SqlConnection

End Module
