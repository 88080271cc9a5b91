' Reads NF-e (Brazilian electronic invoice) data for the invoice processor. It checks whether an
' item's CME asks for previously retained ICMS ST, loads the CPF/CNPJ list authorized for the
' invoice's branch and decides whether to generate the DIFAL group. It also checks whether the
' company and branch have store-integration keys. Get_Classificacao_Entidade sets the shared
' Gera_Grupo_Difal_NFe field by comparing state codes against _uf, with ValidaUfEnderecoEntrega
' and GerarSqlPesquisaUfEnderecoEntrega supplying the delivery-address state. Several catch blocks
' log through _buscaLogServico using _notaFiscal.Codigo, so logging depends on those members being
' assigned.
Imports System.Reflection
Imports Mivorio.Empresarial
Imports Mivorio.Empresarial.BD
Imports Mivorio.Empresarial.DBO
Imports Mivorio.Empresarial.Negocios.Cadastros

Partial Public Class NfeInvoiceProcessor

    ''' <summary>
    ''' Read only by RetornarSqlPesquisaEmpresaLojaFranca, so its value at call time decides which
    ''' branch's configuration is checked.
    ''' </summary>
    Private _codigoFilial As Integer
    ''' <summary>
    ''' Output of Get_Classificacao_Entidade, which sets it False before any lookup, so it reflects
    ''' the latest entity evaluated rather than an earlier call.
    ''' </summary>
    Private Gera_Grupo_Difal_NFe As Boolean

    ''' <summary>
    ''' Reads the flag from the CME linked to one invoice item, identified by both item number and
    ''' lancamento; a rethrown exception carries only the original message.
    ''' </summary>
    Private Function GerarIcmsStRetidoAnteriormente(codigoLancamento As Integer, item As Integer) As Boolean
        Dim repositorioNota As New Mivorio.Empresarial.Repositorio.RepositorioBase
        Dim query As New Text.StringBuilder

        Try
            query.AppendLine("SELECT X_GERAR_ICMS_ST_RETIDO_ANTERIORMENTE")
            query.AppendLine("FROM TBL_NOTAS_FATURAMENTO_ITENS")
            query.AppendLine("JOIN TBL_CME")
            query.AppendLine("	ON TBL_CME.CD_CME = TBL_NOTAS_FATURAMENTO_ITENS.CD_CME")
            query.AppendLine($"WHERE CD_ITEM = {item}")
            query.AppendLine($"	AND CD_LANCAMENTO = {codigoLancamento}")

            Return repositorioNota.BuscarPorQuery(Of Boolean)(query.ToString)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the CPF/CNPJ numbers registered for the branch (CD_FILIAL) of the given invoice,
    ''' stripped of punctuation; codLancamento goes through CLng, so non-numeric text fails into the
    ''' catch, where the error is logged with the method name instead of rethrown.
    ''' </summary>
    Public Function BuscarCpfCnpjPessoasAutorizadas(codLancamento As String) As List(Of String)
        Try
            Dim query As New Text.StringBuilder

            query.AppendLine("SELECT NR_CPFCNPJ FROM TBL_NOTAS_FATURAMENTO ")
            query.AppendLine("INNER JOIN TBL_ENTIDADES_AUTORIZA_XML ON TBL_NOTAS_FATURAMENTO.CD_FILIAL = TBL_ENTIDADES_AUTORIZA_XML.CD_FILIAL")
            query.AppendLine($"WHERE CD_LANCAMENTO = {CLng(codLancamento)}")

            ' DirectCast requires the repository result to be a List(Of String) at runtime.
            Return RemoverCaracteresPessoasAutorizadas(DirectCast(RepositorioBaseEmpresarial.ObterInstancia.BuscarTodosPorQuery(Of String)(query.ToString()), List(Of String)))

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{MethodBase.GetCurrentMethod.Name}: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Removes only '.', '/' and '-', so "123.456.789-09" becomes "12345678909", while spaces or
    ''' other characters stay.
    ''' </summary>
    Private Function RemoverCaracteresPessoasAutorizadas(cpfCnpj As List(Of String)) As List(Of String)
        Try
            Dim cpfCnpjSemCaracteresEspeciais As New List(Of String)

            For Each cpfCnpjComCaracteresEspeciais As String In cpfCnpj

                cpfCnpjSemCaracteresEspeciais.Add(cpfCnpjComCaracteresEspeciais.Replace(".", "").Replace("/", "").Replace("-", ""))

            Next

            Return cpfCnpjSemCaracteresEspeciais

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{MethodBase.GetCurrentMethod.Name}: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Both stages must pass for the flag to end True. For example, an entity with indicator 3 in a
    ''' state other than _uf and a classification of type 1 with X_GERAR_GRUPO_DIFAL_NFE true yields
    ''' True, while the same entity with a type 2 classification yields False.
    ''' </summary>
    Public Sub Get_Classificacao_Entidade(Cod_Entidade As String, codigoLancamento As String)
        Dim rst As ADODB.Recordset = Nothing
        Try
            ' The code is concatenated into the SQL as a number, so non-numeric input exits before
            ' any query with the flag False.
            If Not IsNumeric(Cod_Entidade) Then
                Gera_Grupo_Difal_NFe = False
                Exit Sub
            End If

            Dim Cd_Classificacao As String
            Dim strSql As String
            ' Lets the Windows Forms message loop run before the blocking database reads.
            System.Windows.Forms.Application.DoEvents()
            Cd_Classificacao = ""
            rst = New ADODB.Recordset
            strSql = ""
            Gera_Grupo_Difal_NFe = False
            With rst
                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                If .State = ADODB.ObjectStateEnum.adStateOpen Then .Close()
                strSql = "SELECT CD_CLASSIFICACAO, DS_UF, NR_INDICADOR_INSC_ESTADUAL, X_ENTIDADE_PUBLICA FROM DBO.SEL_ENTIDADES WHERE CD_ENTIDADE = " & Cod_Entidade
                Procedures.Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod.Name, "", 0, rst, strSql)
                strSql = String.Empty
                ' RecordCount is meaningful here because the cursor is client-side; a server-side
                ' forward-only cursor would report -1.
                If .RecordCount > 0 Then
                    If Not IsDBNull(.Fields("CD_CLASSIFICACAO").Value) Then
                        ' The group is considered only when NR_INDICADOR_INSC_ESTADUAL is 3 or
                        ' X_ENTIDADE_PUBLICA is set. Any other combination leaves the flag False.
                        If If(IsDBNull(.Fields("NR_INDICADOR_INSC_ESTADUAL").Value), 0, .Fields("NR_INDICADOR_INSC_ESTADUAL").Value) = 3 OrElse .Fields("X_ENTIDADE_PUBLICA").Value = True Then
                            ' Either the delivery-address state or the entity's registered state
                            ' must differ from _uf, so an entity registered in the same state but
                            ' delivering elsewhere still qualifies.
                            If ValidaUfEnderecoEntrega(Cod_Entidade, codigoLancamento) OrElse _uf <> .Fields("DS_UF").Value Then
                                Gera_Grupo_Difal_NFe = True
                                Cd_Classificacao = .Fields("CD_CLASSIFICACAO").Value
                            Else
                                Gera_Grupo_Difal_NFe = False
                            End If
                        Else
                            Gera_Grupo_Difal_NFe = False
                        End If
                    Else
                        Gera_Grupo_Difal_NFe = False
                    End If
                    ' The second lookup reuses the same recordset and the classification code
                    ' captured in stage one.
                    If Gera_Grupo_Difal_NFe = True Then
                        If .State = ADODB.ObjectStateEnum.adStateOpen Then .Close()
                        strSql = "SELECT NR_TIPO_CLASSFICACAO, X_CONTRIBUINTE, X_GERAR_GRUPO_DIFAL_NFE FROM DBO.TBL_ENTIDADES_CLASSIFICACAO WHERE CD_CLASSIFICACAO = " & Cd_Classificacao
                        Procedures.Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod.Name, "", 0, rst, strSql)
                        strSql = String.Empty
                        ' With no classification row, the flag keeps the True set in stage one.
                        If .RecordCount > 0 Then
                            If .Fields("NR_TIPO_CLASSFICACAO").Value = 1 Then
                                If .Fields("X_GERAR_GRUPO_DIFAL_NFE").Value = True Then
                                    Gera_Grupo_Difal_NFe = True
                                Else
                                    Gera_Grupo_Difal_NFe = False
                                End If
                            Else
                                Gera_Grupo_Difal_NFe = False
                            End If
                        End If
                    End If
                End If
                ' Reached whether or not the entity row exists, so the recordset is closed on
                ' every normal path.
                .Close()
            End With
            rst = Nothing
        Catch ex As Exception
            ' After an error, the flag keeps whatever value it held when the exception occurred.
            If rst IsNot Nothing AndAlso rst.State = ADODB.ObjectStateEnum.adStateOpen Then rst.Close()
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{MethodBase.GetCurrentMethod.Name}: {ex.Message}")
        End Try

    End Sub

    ''' <summary>
    ''' Returns False when the invoice has no delivery address or its state is empty, leaving the
    ''' caller to fall back on the entity's own state.
    ''' </summary>
    Private Function ValidaUfEnderecoEntrega(codigoEntidade As String, codigoLancamento As String) As Boolean

        Dim ufEnderecoEntrega As String = RepositorioBaseEmpresarial.ObterInstancia().BuscarPorQuery(Of String)(GerarSqlPesquisaUfEnderecoEntrega(codigoEntidade, codigoLancamento))

        If String.IsNullOrEmpty(ufEnderecoEntrega) Then

            Return False

        Else

            Return ufEnderecoEntrega <> _uf

        End If

    End Function

    ''' <summary>
    ''' Links the invoice to its chosen delivery address through NR_ITEM_ENDERECO_ENTREGA_NF, then
    ''' to the city table to get DS_UF; codigoEntidade is inserted as given, and codigoLancamento is
    ''' inserted through CLng.
    ''' </summary>
    Private Function GerarSqlPesquisaUfEnderecoEntrega(codigoEntidade As String, codigoLancamento As String) As String

        Dim sql As New Text.StringBuilder

        sql.AppendLine("SELECT DS_UF")
        sql.AppendLine("FROM TBL_ENTIDADES_ENDERECO_ENTREGA")
        sql.AppendLine("INNER JOIN TBL_NOTAS_FATURAMENTO ON TBL_NOTAS_FATURAMENTO.NR_ITEM_ENDERECO_ENTREGA_NF = TBL_ENTIDADES_ENDERECO_ENTREGA.CD_ITEM")
        sql.AppendLine("INNER JOIN TBL_ENDERECO_CIDADES ON TBL_ENDERECO_CIDADES.CD_CIDADE = TBL_ENTIDADES_ENDERECO_ENTREGA.CD_CIDADE_ENTREGA")
        sql.AppendLine($"WHERE TBL_ENTIDADES_ENDERECO_ENTREGA.CD_ENTIDADE = {codigoEntidade}")
        sql.AppendLine($"  AND CD_LANCAMENTO = {CLng(codigoLancamento)}")

        Return sql.ToString

    End Function

    Public Function VerificarIntegracaoLojaFranca() As Boolean

        ' The query selects the constant 1 for a matching row, so the comparison with 0 turns row
        ' existence into True.
        Return Funcoes.retornarValorConsulta(Of Integer)(RetornarSqlPesquisaEmpresaLojaFranca(), 0, False) > 0

    End Function

    Private Function RetornarSqlPesquisaEmpresaLojaFranca() As String

        Dim query As New Text.StringBuilder

        query.AppendLine("SELECT 1")
        query.AppendLine("FROM TBL_EMPRESAS")
        query.AppendLine("INNER JOIN TBL_NOTAS_FATURAMENTO_CONFIGURACOES ON TBL_NOTAS_FATURAMENTO_CONFIGURACOES.CD_EMPRESA = TBL_EMPRESAS.CD_EMPRESA")
        query.AppendLine("WHERE NR_TIPO_EMPRESA = 13")
        ' ISNULL makes NULL and empty text equivalent, so both the consumer key and the secret
        ' must hold real text.
        query.AppendLine("		AND ISNULL(TBL_NOTAS_FATURAMENTO_CONFIGURACOES.DS_CONSUMER_KEY_LOJA_FRANCA, '') <> ''")
        query.AppendLine("		AND ISNULL(TBL_NOTAS_FATURAMENTO_CONFIGURACOES.DS_CONSUMER_SECRET_LOJA_FRANCA, '') <> ''")
        ' The company comes from the global Variaveis.Codigo_Empresa and the branch from this
        ' instance's _codigoFilial.
        query.AppendLine($"		AND TBL_EMPRESAS.CD_EMPRESA = {Variaveis.Codigo_Empresa}")
        query.AppendLine($"		AND TBL_NOTAS_FATURAMENTO_CONFIGURACOES.CD_FILIAL = {_codigoFilial}")

        Return query.ToString()

    End Function

End Class
