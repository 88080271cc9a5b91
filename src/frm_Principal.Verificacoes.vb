' These routines keep the stock ledgers consistent and manage the connection to the licensing
' database. Verifica_Nulos_Fora_Fila_Anteriores takes the first pending row of the auxiliary audit
' table. For that material and branch it clears duplicated counters in the cost and stock ledgers.
' It then runs the stock procedure and the audit for the earliest uncounted entry and closes any
' matching queue row. VerificarEInstanciarConexao rebuilds the licensing connection and flips the
' stored port when the socket error it checks for is raised.
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.ComponentModel

Partial Public Class frm_Principal
    Inherits Form

    ''' <summary>
    ''' Runs inside one Try, so any failure is written to TBL_HISTORICO_ERROS and shown in the menu
    ''' label instead of reaching the caller. ADO recordsets are reused across statements, so each
    ''' one is closed before it is reopened.
    ''' </summary>
    Private Sub Verifica_Nulos_Fora_Fila_Anteriores(ByRef conexaoBanco As ADODB.Connection)
        Try
            Dim rs As New ADODB.Recordset

            Dim rs_Auxiliar As New ADODB.Recordset

            Dim Ds_Sql As String = ""

            Dim rsFila As New ADODB.Recordset

            'snippet usando rs_auxiliar (que retorna linha por linha de uma auditoria inicial executada até o estagio 3 do frm_Auditoria) + select para verificar nulos fora de ordem

            With rs_Auxiliar
                If .State = ADODB.ObjectStateEnum.adStateOpen Then .Close()
                .ActiveConnection = conexaoBanco
                ' A client-side cursor makes RecordCount return the real row count, which the
                ' checks below rely on instead of a -1 from a server forward-only cursor.
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' TOP 1 means the outer loop handles at most one auxiliary row per call. Later
                ' calls reach further rows only because that row is deleted at the end of each
                ' pass.
                Ds_Sql = "SELECT TOP 1 CD_ID, CD_MATERIAL, CD_FILIAL FROM DBO.TMP_MATERIAIS_AUDITORIA_AUXILIAR ORDER BY CD_FILIAL, CD_MATERIAL"
                .Open(Ds_Sql, , ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)
                Ds_Sql = String.Empty
                If .RecordCount > 0 Then
                    .MoveFirst()
                    While Not .EOF

                        'paliativo de nulos fora de ordens
                        'executar antes do trecho de uma nova auditoria.
                        Dim sql As New Text.StringBuilder

                        ' Nulls every counter from the smallest duplicated counter upward for this
                        ' branch and material. For example, counters 1,2,3,3,4 have 3 as the
                        ' smallest duplicate, so the rows holding 3,3,4 become NULL. With no
                        ' duplicates the subquery yields NULL, the comparison is unknown and no
                        ' row changes.
                        sql.Append("UPDATE DBO.TBL_MATERIAIS_KARDEX_CUSTO SET CD_CONTADOR = NULL ")
                        sql.Append(String.Format("WHERE CD_FILIAL = {0} AND ", rs_Auxiliar.Fields("CD_FILIAL").Value))
                        sql.Append(String.Format("CD_MATERIAL = {0} AND ", rs_Auxiliar.Fields("CD_MATERIAL").Value))
                        sql.Append("CD_CONTADOR >= (")
                        sql.Append(String.Format("SELECT TOP 1 CD_CONTADOR FROM TBL_MATERIAIS_KARDEX_CUSTO WHERE CD_MATERIAL = {0} AND ", rs_Auxiliar.Fields("CD_MATERIAL").Value))
                        sql.Append(String.Format("CD_FILIAL = {0} GROUP BY CD_CONTADOR HAVING (COUNT(CD_CONTADOR) > 1) ORDER BY CD_CONTADOR ASC)", rs_Auxiliar.Fields("CD_FILIAL").Value))

                        conexaoBanco.Execute(sql.ToString())
                        ' Clears the builder so the stock-ledger statement does not append to the
                        ' cost-ledger text.
                        sql.Clear()

                        ' Applies the same duplicate-counter rule to the stock ledger, with the
                        ' subquery scoped to this table.
                        sql.Append("UPDATE DBO.TBL_MATERIAIS_KARDEX_ESTOQUE SET CD_CONTADOR = NULL ")
                        sql.Append(String.Format("WHERE CD_FILIAL = {0} AND ", rs_Auxiliar.Fields("CD_FILIAL").Value))
                        sql.Append(String.Format("CD_MATERIAL = {0} AND ", rs_Auxiliar.Fields("CD_MATERIAL").Value))
                        sql.Append("CD_CONTADOR >= (")
                        sql.Append(String.Format("SELECT TOP 1 CD_CONTADOR FROM TBL_MATERIAIS_KARDEX_ESTOQUE WHERE CD_MATERIAL = {0} AND ", rs_Auxiliar.Fields("CD_MATERIAL").Value))
                        sql.Append(String.Format("CD_FILIAL = {0} GROUP BY CD_CONTADOR HAVING (COUNT(CD_CONTADOR) > 1) ORDER BY CD_CONTADOR ASC)", rs_Auxiliar.Fields("CD_FILIAL").Value))

                        conexaoBanco.Execute(sql.ToString())
                        'fim snippet

                        MudarLabelProduto("Produto: " & rs_Auxiliar.Fields("CD_MATERIAL").Value)

                        With rs
                            MudarLabeMenu("AGUARDE... AUDITORIA.")
                            ' DoEvents lets the form repaint the label text while the long
                            ' database work keeps the UI thread busy.
                            Application.DoEvents()

                            If .State = ADODB.ObjectStateEnum.adStateOpen Then .Close()
                            .ActiveConnection = conexaoBanco
                            .CursorLocation = ADODB.CursorLocationEnum.adUseClient

                            ' Only the earliest cost-ledger entry without a counter is fetched,
                            ' ordered by launch date and time. At most one entry is handled per
                            ' auxiliary row.
                            Ds_Sql = " SELECT TOP 1  * FROM DBO.TBL_MATERIAIS_KARDEX_CUSTO C WHERE C.CD_FILIAL = " & rs_Auxiliar.Fields("CD_FILIAL").Value & " AND C.CD_CONTADOR IS NULL AND (C.CD_MATERIAL = " & rs_Auxiliar.Fields("CD_MATERIAL").Value & " )" &
                            " ORDER BY C.DT_LANCAMENTO, DT_HORA_LCTO "

                            .Open(Ds_Sql, , ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)
                            Ds_Sql = String.Empty
                            If .RecordCount > 0 Then
                                .MoveFirst()
                                While Not .EOF

                                    MudarLabeMenu("ATUALIZANDO NULOS FORA DA FILA (<2015).")
                                    Application.DoEvents()
                                    'executar procedure calcula estoque antes do produto 
                                    If Ds_DateFormat = "dmy" Then
                                        conexaoBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " & rs("CD_EMPRESA").Value & " , " & rs("CD_ORIGEM").Value & ", " & rs("CD_LANCAMENTO").Value & ", " & rs("CD_ITEM").Value & ",  '" & Format(rs("DT_LANCAMENTO").Value, "dd-MM-yyyy") & "' , " & rs("CD_FILIAL").Value & ", " & rs("CD_MATERIAL").Value)
                                    Else
                                        conexaoBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " & rs("CD_EMPRESA").Value & " , " & rs("CD_ORIGEM").Value & ", " & rs("CD_LANCAMENTO").Value & ", " & rs("CD_ITEM").Value & ",  '" & Format(rs("DT_LANCAMENTO").Value, "yyyy-MM-dd") & "' , " & rs("CD_FILIAL").Value & ", " & rs("CD_MATERIAL").Value)
                                    End If

                                    MudarLabelProcesso("99 - AUDITORIA")
                                    Application.DoEvents()

                                    ' The material and branch come from the uncounted ledger row,
                                    ' so the audit runs for the same product the procedure just
                                    ' recalculated.
                                    Auditoria_Produto_Anteriores(conexaoBanco, .Fields("CD_MATERIAL").Value, .Fields("CD_FILIAL").Value)

                                    'fim paliativo nulos fora da fila
                                    With rsFila
                                        If .State = ADODB.ObjectStateEnum.adStateOpen Then .Close()
                                        .ActiveConnection = conexaoBanco
                                        .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                        'verificando se realmente não entrou na fila
                                        Ds_Sql = "SELECT * FROM TBL_MATERIAIS_ESTOQUE_FILA WHERE CD_EMPRESA = " & rs.Fields("CD_EMPRESA").Value & " AND CD_FILIAL = " & rs.Fields("CD_FILIAL").Value & " AND CD_MATERIAL = " & rs.Fields("CD_MATERIAL").Value & " AND CD_ORIGEM = " & rs.Fields("CD_ORIGEM").Value & " AND CD_LANCAMENTO = " & rs.Fields("CD_LANCAMENTO").Value & " AND CD_ID_ITEM_LANCAMENTO = " & rs.Fields("CD_ITEM").Value & " AND DT_PROCESSAMENTO IS NULL"
                                        .Open(Ds_Sql, , ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)
                                        Ds_Sql = String.Empty
                                        If .RecordCount > 0 Then
                                            ' Stamping X_OK and DT_PROCESSAMENTO makes the row
                                            ' fail the IS NULL filter afterwards, so a repeat call
                                            ' leaves it alone.
                                            conexaoBanco.Execute(" UPDATE dbo.TBL_MATERIAIS_ESTOQUE_FILA SET X_OK = 1, DT_PROCESSAMENTO = GETDATE() WHERE  CD_EMPRESA = " & rs.Fields("CD_EMPRESA").Value & " AND CD_FILIAL = " & rs.Fields("CD_FILIAL").Value &
                                                                 " AND CD_MATERIAL = " & rs.Fields("CD_MATERIAL").Value & " AND CD_ORIGEM = " & rs.Fields("CD_ORIGEM").Value &
                                                                 " AND CD_LANCAMENTO = " & rs.Fields("CD_LANCAMENTO").Value & " AND CD_ID_ITEM_LANCAMENTO = " & rs.Fields("CD_ITEM").Value &
                                                                 " AND DT_PROCESSAMENTO IS NULL")
                                        End If
                                    End With

                                    MudarLabeMenu("ATUALIZANDO NULOS FORA DA FILA. (<2015) ")
                                    Application.DoEvents()
                                    .MoveNext()
                                End While
                            End If
                        End With
                        'descer tudo
                        conexaoBanco.Execute("DELETE FROM DBO.TMP_MATERIAIS_AUDITORIA_AUXILIAR WHERE CD_ID = " & rs_Auxiliar.Fields("CD_ID").Value)
                        .MoveNext()

                    End While
                End If
                .Close()
            End With
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            If rsFila.State = ADODB.ObjectStateEnum.adStateOpen Then rsFila.Close()
        Catch ex As Exception
            ' Single quotes are stripped from the message so it cannot end the SQL string literal
            ' early. The method name comes from reflection at run time.
            conexaoBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Pesquisa Estoque', '" & Replace(ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodBase.GetCurrentMethod().Name & "','')")
            MudarLabeMenu("Ocorreu Erro. Verifique o Arquivo de Log. " & ex.Message)
        End Try
    End Sub
    '------------------------------------------------'

    Private Sub Verifica_Numero_Usuarios()
        ' Uses the shared ConexaoBd.CnBanco connection and not a connection passed in by the
        ' caller.
        Try
            Dim rsUsuarios As New ADODB.RecordsetClass

            rsUsuarios.ActiveConnection = ConexaoBd.CnBanco
            rsUsuarios.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            MudarLabeMenu("AGUARDE... VERIFICANDO NÚMERO DE USUÁRIOS LOGADOS.")
            Application.DoEvents()

            ' Joins sysprocesses to sysdatabases for the connection's default database and groups
            ' by HOSTNAME, giving one count row per host.
            Dim strSql As String = "SELECT COUNT(*) FROM MASTER.DBO.SYSPROCESSES P JOIN MASTER.DBO.SYSDATABASES  D ON P.DBID = D.DBID WHERE D.NAME = '" & ConexaoBd.CnBanco.DefaultDatabase & "' GROUP BY HOSTNAME"
            rsUsuarios.Open(strSql, , ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)
            strSql = String.Empty
            rsUsuarios.Close()
        Catch ex As Exception
            ' Errors are shown in the label and written through GravarLog, and the caller is not
            ' told about them.
            Me.MudarLabeMenu(ex.Message)
            GravarLog(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Always discards any open licensing connection and builds a new one, so callers get a freshly
    ''' opened cnBancoLiberacoes or an exception.
    ''' </summary>
    Private Sub VerificarEInstanciarConexao()
        Try
            ' Close and Dispose run only when the connection exists and is not already closed. The
            ' field is then reset to Nothing before being replaced.
            If cnBancoLiberacoes IsNot Nothing AndAlso cnBancoLiberacoes.State <> ConnectionState.Closed Then
                Call cnBancoLiberacoes.Close()
                Call cnBancoLiberacoes.Dispose()
                cnBancoLiberacoes = Nothing
            End If

            ' An empty or whitespace port setting is replaced with "391" and saved, so the
            ' connection string below always gets a port value.
            If String.IsNullOrWhiteSpace(My.Settings.Porta) Then
                My.Settings.Porta = "391"
                My.Settings.Save()
            End If

            ' The port is put in after the server name with a comma. Pooling=False means every
            ' Open makes a new physical connection instead of reusing one.
            cnBancoLiberacoes = New SqlConnection(
                String.Format("Password = <PASSWORD>;" &
                              "Persist Security Info = True; " &
                              "User ID = <USER_ID>;" &
                              "Initial Catalog = nLiberacoes; " &
                              "Data Source = licenses-server.example,{0};" &
                              "Pooling=False;" &
                              "MultipleActiveResultSets=True;", My.Settings.Porta)
            )

            cnBancoLiberacoes.Open()
        Catch ex As Exception
            ' The log receives the current label text, not the exception message.
            GravarLog(lbl_Mensagens.Text)
            ' The check compares the exact type, so only a Win32Exception itself matches, not a
            ' subclass of it.
            If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType() = GetType(Win32Exception) Then
                If CType(ex.InnerException, Win32Exception).NativeErrorCode = 1225 Then
                    ' Swaps the saved port between "391" and "1433", saves it, and retries through
                    ' a recursive call. Success on the other port returns normally.
                    My.Settings.Porta = IIf(My.Settings.Porta = "391", "1433", "391")
                    My.Settings.Save()
                    Call VerificarEInstanciarConexao()

                    Exit Sub
                End If
            End If

            ' Any other failure is rethrown with its original stack trace to the caller.
            Throw
        End Try
    End Sub

End Class
