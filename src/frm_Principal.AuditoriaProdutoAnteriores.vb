' Audits one material at one branch. It finds the earliest kardex stock entry that has no counter
' yet and also has a matching cost row, and hands that entry to Processar_Auditoria_Anteriores. It
' then recalculates stock for the warehouse recorded for that same entry. The two query texts
' differ only in the date literal, and Ds_DateFormat chooses between them. Progress is shown
' through MudarLabeMenu, with DoEvents so the form repaints. Any exception is logged to
' TBL_HISTORICO_ERROS on the same connection and shown in the label instead of being rethrown.
Imports nMivorio.ServicosBancarios
Imports System.Management
Imports Mivorio.MercosMobile.Helper
Imports System.Security.Principal
Imports Mivorio.Empresarial.Utilitarios
Imports Mivorio.Empresarial.Bibliotecas
Imports Mivorio.Empresarial.Utilitarios.Enumeradores
Imports Mivorio.Empresarial.Entities
Imports Mivorio.Empresarial.Repositorio

Partial Public Class frm_Principal
    Inherits System.Windows.Forms.Form

#Region "Declaração de Variaveis do Sistema"

#End Region

#Region "Declaração de Funções e Procedimentos do Sistema"

#Region "Procedimentos de Auditoria. Ativa quanto existir diferença na tablea de CUSTO mezenie e KARDEX de PRODUTOS estoque "

    ''' <summary>
    ''' Cd_Material_Auditar goes through CLng before it is placed in the SQL, so it must be numeric
    ''' text; otherwise the conversion throws and the Catch logs it. Cd_Filial_Auditar is
    ''' concatenated into the query as-is.
    ''' </summary>
    Private Sub Auditoria_Produto_Anteriores(ByRef conexaoBanco As ADODB.Connection, Optional ByVal Cd_Material_Auditar As String = "", Optional ByVal Cd_Filial_Auditar As Integer = 0)

        Try

            Dim recMateriais As New ADODB.Recordset
            Dim Sql As String = String.Empty
            Dim CD_ALMOXARIFADO As String = String.Empty
            Dim Cd_Material As Long = 0
            Dim Cd_Contador As Long = 0
            Dim Cd_FilialEstoque As Long = 0
            Dim X_Saldo_Diferente As Boolean = False
            Dim CD_LANCAMENTO As String = String.Empty
            Dim cd_origem As String = String.Empty
            Dim cd_filial_auditada As String = String.Empty
            Dim cd_material_auditado As String = String.Empty

            Dim rsAuxiliar As New ADODB.Recordset

            ' A client-side cursor makes RecordCount return the real row count, so the RecordCount
            ' > 0 test below works.
            recMateriais.ActiveConnection = conexaoBanco
            recMateriais.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            rsAuxiliar.ActiveConnection = conexaoBanco
            rsAuxiliar.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            Dim Cd_Material_Zerado As Boolean = False

            With recMateriais
                ' An open recordset must be closed before Open can be called again.
                If (.State = ADODB.ObjectStateEnum.adStateOpen) Then .Close()

                ' Both branches must be edited together. Only the '01-01-1990' versus '1990-01-01'
                ' literal differs, matched to the date order expected by the server session.
                If Ds_DateFormat = "dmy" Then

                    ' The inner join on CD_ORIGEM, CD_LANCAMENTO and CD_ITEM keeps only stock
                    ' entries with a cost row. CD_CONTADOR IS NULL keeps only entries not yet
                    ' numbered. Branch and material are fixed, so TOP (1) with this ORDER BY
                    ' returns the earliest date, then the lowest origin.
                    Sql = " SELECT TOP (1) dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_LANCAMENTO, " &
                          " dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ITEM, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_EMPRESA, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_CUSTO.DT_LANCAMENTO, " &
                          " dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_SAIDA AS NR_SAIDA_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_SAIDA AS NR_SAIDA_CUSTO, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_SALDO AS " &
                          " NR_SALDO_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_SALDO AS NR_SALDO_CUSTO, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_ANTERIOR AS NR_ANTERIOR_ESTOQUE, " &
                          " dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_ANTERIOR AS NR_ANTERIOR_CUSTO, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_ENTRADA AS NR_ENTRADA_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_ENTRADA " &
                          " AS NR_ENTRADA_CUSTO, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_CONTADOR AS CD_CONTADOR_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_CONTADOR AS CD_CONTADOR_CUSTO" &
                          " FROM  dbo.TBL_MATERIAIS_KARDEX_CUSTO INNER JOIN dbo.TBL_MATERIAIS_KARDEX_ESTOQUE ON dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_ORIGEM = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM AND " &
                          " dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_LANCAMENTO = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_LANCAMENTO AND dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_ITEM = " &
                          " dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ITEM WHERE DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.DT_LANCAMENTO > '01-01-1990' AND (dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_CONTADOR IS NULL) " &
                          " AND dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL = " & Cd_Filial_Auditar & " AND dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL = " & CLng(Cd_Material_Auditar) & " ORDER BY " &
                          " dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.DT_LANCAMENTO, " &
                          " dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM, CD_CONTADOR_ESTOQUE "

                Else

                    Sql = " SELECT TOP (1) dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_LANCAMENTO, " &
                          " dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ITEM, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_EMPRESA, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_CUSTO.DT_LANCAMENTO, " &
                          " dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_SAIDA AS NR_SAIDA_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_SAIDA AS NR_SAIDA_CUSTO, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_SALDO AS " &
                          " NR_SALDO_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_SALDO AS NR_SALDO_CUSTO, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_ANTERIOR AS NR_ANTERIOR_ESTOQUE, " &
                          " dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_ANTERIOR AS NR_ANTERIOR_CUSTO, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_ENTRADA AS NR_ENTRADA_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_ENTRADA " &
                          " AS NR_ENTRADA_CUSTO, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_CONTADOR AS CD_CONTADOR_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_CONTADOR AS CD_CONTADOR_CUSTO" &
                          " FROM  dbo.TBL_MATERIAIS_KARDEX_CUSTO INNER JOIN dbo.TBL_MATERIAIS_KARDEX_ESTOQUE ON dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_ORIGEM = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM AND " &
                          " dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_LANCAMENTO = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_LANCAMENTO AND dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_ITEM = " &
                          " dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ITEM WHERE DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.DT_LANCAMENTO > '1990-01-01' AND (dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_CONTADOR IS NULL) " &
                          " AND dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL = " & Cd_Filial_Auditar & " AND dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL = " & CLng(Cd_Material_Auditar) & " ORDER BY " &
                          " dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.DT_LANCAMENTO, " &
                          " dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM, CD_CONTADOR_ESTOQUE "

                End If
                .Open(Sql)

                Sql = String.Empty

                ' With no qualifying entry, cd_material_auditado stays empty and the warehouse
                ' step below is skipped.
                If .RecordCount > 0 Then
                    ' These values are captured from the first row before the loop because the
                    ' recordset is closed before they are used in the warehouse lookup.
                    CD_LANCAMENTO = .Fields("CD_LANCAMENTO").Value
                    cd_origem = .Fields("CD_ORIGEM").Value
                    cd_material_auditado = CStr(.Fields("CD_MATERIAL").Value)
                    cd_filial_auditada = CStr(.Fields("CD_FILIAL").Value)
                    ' Because of TOP (1), this loop runs at most once.
                    Do Until .EOF

                        MudarLabeMenu("AUDITANDO MATERIAL: " & .Fields("CD_MATERIAL").Value & " - FILIAL: " & .Fields("CD_FILIAL").Value)

                        ' DoEvents lets the label update show. It also lets other pending form
                        ' events run in the middle of the audit.
                        System.Windows.Forms.Application.DoEvents()

                        ' The company, material and branch all come from the found row.
                        ' Cd_Contador and X_Saldo_Diferente are the local values declared above.
                        Processar_Auditoria_Anteriores(.Fields("CD_EMPRESA").Value, .Fields("CD_MATERIAL").Value, .Fields("CD_FILIAL").Value, Cd_Contador, X_Saldo_Diferente)

                        .MoveNext()
                    Loop
                End If

                If Cd_Material_Zerado = True Then
                    conexaoBanco.Execute("DELETE dbo.TMP_MATERIAIS_MANUTENCAO_ESTOQUE_AUDITADO WHERE X_EXECUTOU_AUDITORIA = 1 AND CD_MATERIAL = " & CStr(Cd_Material))
                End If

                .Close()

            End With

            ' This point is reached only when a row was found, since cd_material_auditado is
            ' filled only in that case.
            If Trim(cd_material_auditado) <> "" Then

                MudarLabeMenu("VALIDANDO ALMOXARIFADO MATERIAL: " & cd_material_auditado & " - " & cd_origem & " - " & CD_LANCAMENTO & " - " & cd_filial_auditada)

                System.Windows.Forms.Application.DoEvents()

                ' cd_origem and CD_LANCAMENTO are concatenated unquoted, so the lookup relies on
                ' them being numeric.
                CD_ALMOXARIFADO = Busca_Campo_Tabela("CD_ALMOXARIFADO", "TBL_MATERIAIS_KARDEX_ESTOQUE_ALMOXARIFADO", "CD_ORIGEM = " & cd_origem & " AND CD_LANCAMENTO = " & CD_LANCAMENTO & " AND CD_FILIAL = " & cd_filial_auditada & " AND CD_MATERIAL = " & cd_material_auditado)

                ' Only a numeric result is passed to SP_CALCULA_ESTOQUE_ALMOXARIFADO; any other
                ' returned value skips the recalculation.
                If IsNumeric(CD_ALMOXARIFADO) Then
                    conexaoBanco.Execute("SP_CALCULA_ESTOQUE_ALMOXARIFADO " & CD_ALMOXARIFADO & ", " & cd_material_auditado)
                End If

                cd_material_auditado = String.Empty
            End If

        Catch Ex As Exception
            ' Single quotes are removed from the message so it cannot end the SQL string literal
            ' early. The current method name is appended so the log shows where the error
            ' happened. If this insert fails too, that exception leaves the method.
            conexaoBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, '" & "Server App - Pesquisa Estoque" & "', '" & Replace(Ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodInfo.GetCurrentMethod.Name & "','')")
            ' The error text is also shown in the menu label so the operator sees it without
            ' opening the log.
            MudarLabeMenu("Ocorreu Erro. Verifique o Arquivo de Log. " & Ex.Message)
        End Try

    End Sub

#End Region

#End Region

End Class
