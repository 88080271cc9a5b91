' Recalculates stock-kardex numbering and balances for movements that have no CD_CONTADOR yet, and
' reports progress on the main form. Processar_Auditoria_Anteriores collects the pending movements
' of one material in one branch and company from the cost and stock kardex tables. For each
' movement, in date order, it runs the two verification calls, then Atualiza_Custo, then
' Atualiza_Estoque_Produto. Atualiza_Estoque_Produto numbers and balances the stock rows of a
' single movement, then rewrites the material's available stock from the sum of all
' stock-affecting rows. Both methods use the form's ADO connection CnBanco and its label and
' progress helpers, and they write failures to TBL_HISTORICO_ERROS instead of raising them. The
' timer tick only forwards to the closing and stock-thread checks.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Threading
Imports ADODB
Imports nMivorio.Utils.Global
Imports nMivorio.Utils.Registry
Imports nServerApp.App_Code
Imports System.Reflection
Imports nMivorio.Utils.MsSql

Partial Public Class frm_Principal
    Inherits Form

#Region "Turbinando"

    ''' <summary>
    ''' Walks every pending (CD_CONTADOR IS NULL) movement of one material, branch and company, and
    ''' pushes each one through verification, cost and stock recalculation. Cd_Contador applies only
    ''' to the first movement, because it is zeroed after each pass, so later movements continue
    ''' from the highest counter already stored. Errors are logged to the history table and shown on
    ''' the label, never rethrown.
    ''' </summary>
    Private Sub Processar_Auditoria_Anteriores(ByVal Cd_Empresa As Long,
                                               ByVal Cd_Material As Long,
                                               ByVal Cd_Filial As Long,
                                               ByVal Cd_Contador As Long,
                                               ByVal X_Saldo_Diferente As Boolean)
        Try
            Dim Rst_Lctos As Recordset = New Recordset
            Dim Sql As String = String.Empty
            Dim Nr_Linhas As Long = 0

            ' A client-side cursor is required so that RecordCount returns the real row count
            ' instead of -1, and both the Nr_Linhas > 0 check and the progress-bar maximum depend
            ' on that count.
            With Rst_Lctos
                .ActiveConnection = CnBanco
                .CursorLocation = CursorLocationEnum.adUseClient
                If .State = ObjectStateEnum.adStateOpen Then .Close()
            End With

            ' The date literal follows Ds_DateFormat: with dmy, '01-01-1990' is read as
            ' day-month-year, otherwise the year-first form is used, so both branches express the
            ' same cutoff.
            If Ds_DateFormat = "dmy" Then
                ' UNION merges cost and stock kardex rows and drops exact duplicates, so a
                ' movement present in both tables with identical keys is processed once. The ORDER
                ' BY applies to the combined result, giving chronological order with CD_ORIGEM and
                ' CD_ID as tie-breakers.
                Sql = "SELECT CD_EMPRESA, " &
                                        "CD_FILIAL, " &
                                        "CD_MATERIAL, " &
                                        "DT_LANCAMENTO, " &
                                        "CD_ITEM, " &
                                        "CD_ORIGEM, " &
                                        "CD_LANCAMENTO, " &
                                        "CD_ID " &
                                    "FROM DBO.TBL_MATERIAIS_KARDEX_CUSTO" & vbTab & "  " &
                                     "WHERE CD_CONTADOR IS NULL" &
                                     " AND CD_MATERIAL =  " & Cd_Material &
                                     " AND CD_FILIAL = " & Cd_Filial &
                                     "   AND CD_EMPRESA = " & Cd_Empresa &
                                     " AND DT_LANCAMENTO > '01-01-1990' " &
                                     " UNION  " &
                                     "SELECT CD_EMPRESA, " &
                                            "CD_FILIAL, " &
                                            "CD_MATERIAL, " &
                                            "DT_LANCAMENTO, " &
                                            "CD_ITEM, " &
                                            "CD_ORIGEM, " &
                                            "CD_LANCAMENTO, " &
                                            "CD_ID " &
                                     "FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE   " &
                                     "WHERE CD_CONTADOR IS NULL" &
                                     " AND CD_MATERIAL =  " & Cd_Material &
                                     " AND CD_FILIAL = " & Cd_Filial &
                                     "   AND CD_EMPRESA = " & Cd_Empresa &
                                     " AND DT_LANCAMENTO > '01-01-1990' " &
                                     "  ORDER BY DT_LANCAMENTO, CD_ORIGEM, CD_ID " & " "
            Else
                Sql = "SELECT CD_EMPRESA, " &
                                       "CD_FILIAL, " &
                                       "CD_MATERIAL, " &
                                       "DT_LANCAMENTO, " &
                                       "CD_ITEM, " &
                                       "CD_ORIGEM, " &
                                       "CD_LANCAMENTO, " &
                                       "CD_ID " &
                                       "FROM DBO.TBL_MATERIAIS_KARDEX_CUSTO" & vbTab & "  " &
                                       "WHERE CD_CONTADOR IS NULL" &
                                       " AND CD_MATERIAL =  " & Cd_Material &
                                       " AND CD_FILIAL = " & Cd_Filial &
                                       "   AND CD_EMPRESA = " & Cd_Empresa &
                                       " AND DT_LANCAMENTO > '1990-01-01'" &
                                       " UNION  " &
                                       "SELECT CD_EMPRESA, " &
                                              "CD_FILIAL, " &
                                              "CD_MATERIAL, " &
                                              "DT_LANCAMENTO, " &
                                              "CD_ITEM, " &
                                              "CD_ORIGEM, " &
                                              "CD_LANCAMENTO, " &
                                              "CD_ID " &
                                       "FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE   " &
                                       "WHERE CD_CONTADOR IS NULL" &
                                       " AND CD_MATERIAL =  " & Cd_Material &
                                       " AND CD_FILIAL = " & Cd_Filial &
                                       "   AND CD_EMPRESA = " & Cd_Empresa &
                                       " AND DT_LANCAMENTO > '1990-01-01' " &
                                       " ORDER BY DT_LANCAMENTO, CD_ORIGEM, CD_ID " & " "
            End If

            Rst_Lctos.Open(Sql, , CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)

            Sql = String.Empty
            Nr_Linhas = Rst_Lctos.RecordCount

            If Nr_Linhas > 0 Then

                ' Progress is reset and scaled to the row count before the loop. DoEvents lets the
                ' form repaint while this long loop runs on the UI thread.
                MudarValorProgressBar(0)
                MudarMaximoProgressBar(Nr_Linhas)
                Application.DoEvents()
                Rst_Lctos.MoveFirst()

                While Not Rst_Lctos.EOF

                    ' The two verification calls receive the date as yyyy-MM-dd text, while the
                    ' update calls below receive the raw field value.
                    Call Verifica_Lancamento(Rst_Lctos.Fields("CD_EMPRESA").Value,
                                                 Rst_Lctos.Fields("CD_ORIGEM").Value,
                                                 Rst_Lctos.Fields("CD_LANCAMENTO").Value,
                                                 Rst_Lctos.Fields("CD_ITEM").Value,
                                                 Format(Rst_Lctos.Fields("DT_LANCAMENTO").Value, "yyyy-MM-dd"),
                                                 Rst_Lctos.Fields("CD_FILIAL").Value,
                                                 Rst_Lctos.Fields("CD_MATERIAL").Value)

                    Call Verifica_Lancamento_Fila(Rst_Lctos.Fields("CD_EMPRESA").Value,
                                                Rst_Lctos.Fields("CD_ORIGEM").Value,
                                                Rst_Lctos.Fields("CD_LANCAMENTO").Value,
                                                Rst_Lctos.Fields("CD_ITEM").Value,
                                                Format(Rst_Lctos.Fields("DT_LANCAMENTO").Value, "yyyy-MM-dd"),
                                                Rst_Lctos.Fields("CD_FILIAL").Value,
                                                Rst_Lctos.Fields("CD_MATERIAL").Value)

                    ' Cost is recalculated before stock for the same movement. X_Saldo_Diferente
                    ' is forwarded only to the cost update.
                    Atualiza_Custo(CnBanco,
                                    Rst_Lctos.Fields("CD_EMPRESA").Value,
                                    Rst_Lctos.Fields("CD_MATERIAL").Value,
                                    Rst_Lctos.Fields("DT_LANCAMENTO").Value,
                                    Rst_Lctos.Fields("CD_FILIAL").Value,
                                    Rst_Lctos.Fields("CD_LANCAMENTO").Value,
                                    Rst_Lctos.Fields("CD_ORIGEM").Value,
                                    Rst_Lctos.Fields("CD_ITEM").Value,
                                    Cd_Contador,
                                    X_Saldo_Diferente)

                    ' The Boolean result is ignored, so a movement whose stock update gives up
                    ' after its retries does not stop the remaining movements.
                    Atualiza_Estoque_Produto(CnBanco,
                                            Rst_Lctos.Fields("CD_EMPRESA").Value,
                                            Rst_Lctos.Fields("CD_MATERIAL").Value,
                                            Rst_Lctos.Fields("DT_LANCAMENTO").Value,
                                            Rst_Lctos.Fields("CD_FILIAL").Value,
                                            Rst_Lctos.Fields("CD_LANCAMENTO").Value,
                                            Rst_Lctos.Fields("CD_ORIGEM").Value,
                                            Rst_Lctos.Fields("CD_ITEM").Value,
                                            Cd_Contador)

                    ' A progress-bar failure is only logged, so it cannot abort the loop.
                    Try
                        MudarValorProgressBar(1)
                        Application.DoEvents()
                    Catch ex As Exception
                        GravarLog(ex.Message)
                    End Try

                    Cd_Contador = 0

                    Rst_Lctos.MoveNext()

                End While

            End If

            Rst_Lctos.Close()
            Rst_Lctos = Nothing

        Catch ex As Exception

            ' Apostrophes are stripped from the message so it cannot end the SQL string literal
            ' early. The current method name is appended to identify where the error happened.
            CnBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Pesquisa Estoque', '" & Replace(ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodInfo.GetCurrentMethod().Name & "', '')")
            MudarLabeMenu("Ocorreu Erro. Verifique o Arquivo de Log. " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Numbers and balances the still-unnumbered stock-kardex rows of one movement (origin, launch,
    ''' item), then rewrites the material's available stock in TBL_MATERIAIS_ESTOQUE. Returns True
    ''' unless the numbering phase fails six times in a row, in which case it returns False. Along
    ''' the way it updates the form-level fields X_Reprocessar, Nr_Tentativas and
    ''' Nr_Tentativas_Total.
    ''' </summary>
    Private Function Atualiza_Estoque_Produto(ByRef conexaoBanco As Connection,
                                              ByVal Cd_Empresa As Long,
                                              ByVal Cd_Material As Long,
                                              ByVal Dt_Movimento As Date,
                                              ByVal Cd_Filial As Long,
                                              ByVal Cd_Lancamento As Long,
                                              ByVal Cd_Origem As Long,
                                              ByVal Cd_Id_Item_lancamento As Long,
                                              Optional ByVal Cd_ContadorAuxiliar As Long = 0) As Boolean

        Atualiza_Estoque_Produto = True
        X_Reprocessar = False
        Nr_Tentativas = 0

        ' Each pass of this loop is one attempt. A clean pass reaches Exit While, while a failing
        ' pass is retried from the top after a one-second pause.
        While True
            Try
                Dim Rst_Lctos As Recordset = New Recordset
                Dim Sql As String = String.Empty
                Dim Nr_Saldo_Anterior As Double = 0
                Dim Nr_Saida_Gravada As Double = 0
                Dim Nr_Saldo_Calculado As Double = 0
                Dim Nr_Entrada As Double = 0
                Dim Nr_Saida As Double = 0
                Dim Nr_Contador_Calculado As Long = 0
                Dim Nr_Contador_Inicio As Long

                With Rst_Lctos
                    .ActiveConnection = conexaoBanco
                    .CursorLocation = CursorLocationEnum.adUseClient

                    MudarLabeMenu("BUSCANDO VALORES INICIAIS - ESTOQUE.")
                    MudarLabelProduto("PRODUTO: " & Cd_Material & "   FILIAL: " & Cd_Filial & ".")
                    Application.DoEvents()

                    ' Reads the highest stored counter and the balance beside it. With DESC
                    ' ordering, SQL Server sorts NULL counters last, so the row found has a NULL
                    ' counter only when no row is numbered yet; in that case the starting balance
                    ' stays 0.
                    Sql = "SELECT TOP 1 CD_CONTADOR, NR_SALDO FROM dbo.TBL_MATERIAIS_KARDEX_ESTOQUE WITH (NOLOCK) WHERE (CD_EMPRESA = " & Cd_Empresa & ") AND (CD_FILIAL = " & Cd_Filial & ") AND (CD_MATERIAL = " & Cd_Material & ")ORDER BY CD_CONTADOR DESC, DT_LANCAMENTO DESC"
                    .Open(Sql, , CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)

                    Sql = String.Empty

                    If .RecordCount > 0 Then
                        If Not IsDBNull(.Fields("CD_CONTADOR").Value) Then
                            ' A non-zero Cd_ContadorAuxiliar overrides the stored counter.
                            ' Subtracting 1 makes the first pending row receive exactly that
                            ' value: 10 gives 9 + 1 = 10. The override only takes effect when a
                            ' numbered row already exists.
                            If Cd_ContadorAuxiliar = 0 Then
                                Nr_Contador_Inicio = .Fields("CD_CONTADOR").Value
                            Else
                                Nr_Contador_Inicio = Cd_ContadorAuxiliar - 1
                            End If

                            Nr_Saldo_Anterior = .Fields("NR_SALDO").Value
                            Nr_Saldo_Calculado = .Fields("NR_SALDO").Value

                        End If
                    End If
                    ' The same recordset object is closed here and reopened for the second query.
                    .Close()

                    MudarLabeMenu("BUSCANDO MOVIMENTAÇÕES PENDENTES - ESTOQUE.")
                    Application.DoEvents()

                    ' Selects only this single movement's unnumbered rows. Other pending movements
                    ' are handled by later calls, in the caller's date order.
                    Sql = "SELECT CD_ID, CD_ORIGEM, CD_LANCAMENTO, CD_ITEM, CD_CONTADOR, DT_LANCAMENTO, NR_ENTRADA, NR_SAIDA, NR_SALDO, NR_ANTERIOR, X_ESTOQUE " &
                    "FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE WITH (NOLOCK) " &
                    "WHERE CD_CONTADOR IS NULL AND " &
                    " (CD_ORIGEM = " & Cd_Origem & ")" &
                    " AND (CD_LANCAMENTO = " & Cd_Lancamento & ")" &
                    " AND (CD_EMPRESA = " & Cd_Empresa & ")" &
                    " AND (CD_FILIAL = " & Cd_Filial & ")" &
                    " AND (CD_MATERIAL = " & Cd_Material & ")" &
                    " AND (CD_ITEM = " & Cd_Id_Item_lancamento & ")"

                    .Open(Sql, , CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)

                    Sql = String.Empty

                    If .RecordCount > 0 Then
                        ' AbsolutePosition is 1 on the first row, so rows receive start+1,
                        ' start+2, and so on. For example, a last stored counter of 41 with two
                        ' pending rows gives 42 and 43.
                        Nr_Contador_Calculado = .AbsolutePosition

                        While Not .EOF

                            Cod_Origem = .Fields("CD_ORIGEM").Value
                            Nr_Entrada = .Fields("NR_ENTRADA").Value
                            Nr_Saida = .Fields("NR_SAIDA").Value

                            MudarLabeMenu("CALCULANDO ESTOQUE.")
                            MudarLabelProduto("PRODUTO: " & Cd_Material & "   FILIAL: " & Cd_Filial & ". LANCAMENTO : " & Cd_Lancamento & " ORIGEM: " & .Fields("CD_ORIGEM").Value)
                            Application.DoEvents()

                            ' Rows without X_ESTOQUE still receive a counter but carry the running
                            ' balance unchanged. Origin 99 is an opening balance and replaces the
                            ' running balance with its entry; any other origin adds entry minus
                            ' exit, e.g. 30 + (5 - 2) = 33.
                            If .Fields("X_ESTOQUE").Value Then

                                If Cod_Origem = 99 Then    '------Por ser o saldo inicial
                                    Nr_Saldo_Calculado = Nr_Entrada
                                Else
                                    Nr_Saldo_Calculado = Nr_Saldo_Calculado + (Nr_Entrada - Nr_Saida)
                                End If

                            End If

                            ' For origin 99, the previous balance is stored as the exit. With a
                            ' previous balance of 30 and an entry of 50, the row gets exit 30 and
                            ' balance 50. If the earlier rows summed to 30, the overall
                            ' entry-minus-exit sum becomes 30 + 50 - 30 = 50, which matches the
                            ' aggregate computed below.
                            If Cod_Origem = 99 Then 'Saldo Inicial
                                Nr_Saida_Gravada = Nr_Saldo_Anterior
                            Else
                                Nr_Saida_Gravada = Nr_Saida
                            End If

                            MudarLabeMenu("ATUALIZANDO ESTOQUE.")
                            Application.DoEvents()
                            ' Doubles are converted to text using the current culture, so a comma
                            ' decimal separator is replaced with a point to form a valid SQL
                            ' number (12,5 becomes 12.5).
                            conexaoBanco.Execute("UPDATE DBO.TBL_MATERIAIS_KARDEX_ESTOQUE SET CD_CONTADOR = " & Nr_Contador_Inicio + Nr_Contador_Calculado & ", NR_ANTERIOR = " & Replace(Nr_Saldo_Anterior, ",", ".") & ", NR_SAIDA = " & Replace(Nr_Saida_Gravada, ",", ".") & ", NR_SALDO = " & Replace(Nr_Saldo_Calculado, ",", ".") & " WHERE (CD_ID = " & .Fields("CD_ID").Value & ")")

                            ' The balance just written becomes the previous balance of the next
                            ' row.
                            Nr_Saldo_Anterior = Nr_Saldo_Calculado
                            Nr_Contador_Calculado += 1
                            .MoveNext()

                        End While
                    End If

                    .Close()
                    Rst_Lctos = Nothing


                    MudarLabeMenu("ATUALIZANDO TABELA ESTOQUE. PRODUTO: " & Cd_Material & "   FILIAL: " & Cd_Filial & ".")
                    Application.DoEvents()

                    ' A failure in this summary step is only logged. It does not trigger a retry,
                    ' and the function still returns True.
                    Try
                        Dim Rst_Saldo As New Recordset

                        With Rst_Saldo

                            .ActiveConnection = conexaoBanco
                            .CursorLocation = CursorLocationEnum.adUseClient
                            If .State = ObjectStateEnum.adStateOpen Then .Close()

                            ' Available stock is recomputed from scratch as the sum of entries
                            ' minus exits over all stock-affecting rows, numbered or not, rather
                            ' than taken from the running balance above. When no rows match, the
                            ' stock is set to 0.
                            Sql = " SELECT CD_MATERIAL, CD_FILIAL, CD_EMPRESA, SUM(NR_ENTRADA) ENTRADA, SUM(NR_SAIDA) SAIDA, SUM(NR_ENTRADA)-SUM(NR_SAIDA) AS SALDO " &
                                  "FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE " &
                                  "WHERE (CD_EMPRESA = " & Cd_Empresa & ") AND (CD_FILIAL = " & Cd_Filial & ") AND (CD_MATERIAL = " & Cd_Material & ") AND (X_ESTOQUE = 1) " &
                                  " GROUP BY CD_MATERIAL, CD_FILIAL, CD_EMPRESA ORDER BY CD_FILIAL  "

                            Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, Me.Name, 0, Rst_Saldo, Sql)

                            If .RecordCount > 0 Then
                                Nr_Saldo_Calculado = .Fields("SALDO").Value
                            Else
                                Nr_Saldo_Calculado = 0
                            End If

                            ' Clears X_CALCESTOQUE and stores Get_MD5_Texto values of the new
                            ' balance, the material code and the movement date. The balance is
                            ' hashed in its point-decimal form, the same text written to
                            ' NR_ESTOQUE_DISPONIVEL.
                            Sql = "UPDATE DBO.TBL_MATERIAIS_ESTOQUE " &
                                  "SET NR_ESTOQUE_DISPONIVEL = " & Replace(Nr_Saldo_Calculado, ",", ".") & ", " &
                                  "X_CALCESTOQUE = 0, " &
                                  "DT_ATUALIZACAO = GETDATE(), " &
                                  "DS_MD5_ESTOQUE = '" & Get_MD5_Texto(Replace(Nr_Saldo_Calculado, ",", ".")) & "', " &
                                  "DS_MD5_CD_MATERIAL = '" & Get_MD5_Texto(Cd_Material) & "', " &
                                  "DS_MD5_DT_MOVKARDEX = '" & Get_MD5_Texto(Dt_Movimento) & "'" &
                                  "WHERE (CD_EMPRESA = " & Cd_Empresa & ") AND (CD_FILIAL = " & Cd_Filial & ") AND (CD_MATERIAL = " & Cd_Material & ")"

                            conexaoBanco.Execute(Sql)

                            .Close()
                            Rst_Saldo = Nothing

                        End With

                    Catch ex As Exception

                        conexaoBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Estoque', '" & Replace(ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodInfo.GetCurrentMethod().Name & "','')")

                    End Try

                    Cd_Empresa = 0
                    Cd_Material = 0
                    Nr_Contador_Inicio = 0
                    Nr_Saldo_Anterior = 0
                    Nr_Saida_Gravada = 0
                    Nr_Saldo_Calculado = 0
                    Nr_Saldo_Calculado = 0
                    Sql = String.Empty

                End With

            Catch ex As Exception

                ' Any failure in the numbering phase counts as one attempt. Rows already updated
                ' in a failed pass are no longer NULL, so the retry re-reads the top counter and
                ' continues with the rows still pending. After the sixth failure (Nr_Tentativas >
                ' 5) the function returns False.
                X_Reprocessar = True
                Nr_Tentativas = Nr_Tentativas + 1
                Nr_Tentativas_Total = Nr_Tentativas_Total + 1

                Thread.Sleep(1000)

                conexaoBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Estoque', '" & Replace(ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodInfo.GetCurrentMethod().Name & "','')")
                MudarLabeMenu("Ocorreu Erro. Verifique o Tabela de Log. " & ex.Message)

                If Nr_Tentativas > 5 Then
                    Atualiza_Estoque_Produto = False
                    Exit Function
                Else
                    Continue While
                End If

            End Try

            ' Reached only after a pass with no unhandled error.
            Exit While

        End While

    End Function

    ''' <summary>
    ''' Each tick runs VerificarSolicitacaoFechamento first, then VerificarThreadAtualizacaoEstoque.
    ''' </summary>
    Private Sub timProcessamentoEstoque_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timProcessamentoEstoque.Tick
        VerificarSolicitacaoFechamento()
        VerificarThreadAtualizacaoEstoque()
    End Sub

#End Region


End Class
