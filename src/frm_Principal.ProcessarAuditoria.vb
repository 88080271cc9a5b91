' Replays the stock ledger movements of one material after an audit. It reads every movement for
' the company, branch and material that is dated after Dt_Material_Estoque_Auditado and has a null
' CD_CONTADOR, taken from the cost and stock ledger tables together. It then walks them in order,
' running Verifica_Lancamento, PROCEDURE_CALCULA_ESTOQUE, Atualiza_Custo and
' Atualiza_Estoque_Produto on each. All database work goes through the shared cnBanco connection,
' and the choice of date literal depends on Ds_DateFormat. Progress is reported through
' MudarValorProgressBar and MudarMaximoProgressBar, and any failure is written to
' TBL_HISTORICO_ERROS.
Imports nMivorio.ServicosBancarios
Imports nMivorio.Empresarial
Imports nMivorio.Empresarial.Entities
Imports nMivorio.Empresarial.BD.ConexaoBD
Imports nMivorioEmpresarial_Arquivos
Imports Mivorio.Empresarial.Bibliotecas.AcertoEstoque
Imports nMivorio.Empresarial.Bibliotecas.AcertoEstoque
Imports Mivorio.Contabilidade.ADODB2.ConexaoBD
Imports nMivorio.Empresarial.BD.Conexao_Servidor_Loja


Partial Public Class frm_Principal
    Inherits System.Windows.Forms.Form

#Region " Funcoes Acertos Estoque "

    ''' <summary>
    ''' Only the caller's Cd_Contador goes to the first movement processed; every later movement
    ''' gets 0 (see the reset at the end of the loop). X_Saldo_Diferente is passed only to
    ''' Atualiza_Custo.
    ''' </summary>
    Private Function Processar_Auditoria(ByVal Cd_Empresa As Long,
                                          ByVal Cd_Material As Long,
                                          ByVal Cd_Filial As Long,
                                          ByVal Cd_Contador As Long,
                                          ByVal X_Saldo_Diferente As Boolean)

        Try

            Dim Achou_Kardex_Item As New ADODB.Recordset
            Dim Ds_Sql_Item As String = String.Empty
            Dim Nr_Kardex_Item As Long = 0

            With Achou_Kardex_Item
                .ActiveConnection = cnBanco
                ' A client-side cursor makes ADO fill RecordCount with the real row count, which
                ' the progress bar maximum relies on. A server-side forward-only cursor would
                ' report -1 there, and the loop would then never run.
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                If .State = ADODB.ObjectStateEnum.adStateOpen Then .Close()

                ' Ds_DateFormat decides how the audit date is written into the SQL. With "dmy" it
                ' goes in as a plain 'dd-MM-yyyy' literal. Any other value gets 'yyyy-MM-dd'
                ' wrapped in CONVERT style 102, so the server does not read day and month in the
                ' wrong order.
                If Ds_DateFormat = "dmy" Then

                    ' The UNION merges movements from the cost and stock ledger tables and drops
                    ' rows that are identical in both. The filter is a strict "greater than", so
                    ' movements dated on the audit date itself are left out. Sorting by date, then
                    ' CD_ORIGEM, then CD_ID replays the movements chronologically, keeping a
                    ' stable order within each day.
                    Ds_Sql_Item = "SELECT CD_EMPRESA, CD_FILIAL, CD_MATERIAL, " &
                                  "DT_LANCAMENTO, CD_ITEM, CD_ORIGEM, " &
                                  "CD_LANCAMENTO, CD_ID " &
                                  "FROM DBO.TBL_MATERIAIS_KARDEX_CUSTO" & vbTab & " " &
                                  " WHERE CD_CONTADOR IS NULL AND CD_MATERIAL =  " & Cd_Material & " AND CD_FILIAL = " & Cd_Filial & "   AND CD_EMPRESA = " & Cd_Empresa &
                                  " AND DT_LANCAMENTO > '" & Format(Dt_Material_Estoque_Auditado, "dd-MM-yyyy") & "' " &
                                  " UNION " &
                                  " SELECT CD_EMPRESA, CD_FILIAL, CD_MATERIAL, " &
                                  "DT_LANCAMENTO, CD_ITEM, CD_ORIGEM, " &
                                  "CD_LANCAMENTO, CD_ID " &
                                  "FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE  " &
                                  " WHERE CD_CONTADOR IS NULL AND CD_MATERIAL =  " & Cd_Material & " AND CD_FILIAL = " & Cd_Filial & "   AND CD_EMPRESA = " & Cd_Empresa &
                                  " AND DT_LANCAMENTO > '" & Format(Dt_Material_Estoque_Auditado, "dd-MM-yyyy") & "' " &
                                  " ORDER BY DT_LANCAMENTO, CD_ORIGEM, CD_ID " &
                                  " "


                Else

                    Ds_Sql_Item = "SELECT CD_EMPRESA, CD_FILIAL, CD_MATERIAL, " &
                                 "DT_LANCAMENTO, CD_ITEM, CD_ORIGEM, " &
                                 "CD_LANCAMENTO, CD_ID " &
                                 "FROM DBO.TBL_MATERIAIS_KARDEX_CUSTO" & vbTab & " " &
                                 " WHERE CD_CONTADOR IS NULL AND CD_MATERIAL =  " & Cd_Material & " AND CD_FILIAL = " & Cd_Filial & "   AND CD_EMPRESA = " & Cd_Empresa &
                                 " AND DT_LANCAMENTO > CONVERT(DATETIME,'" & Format(Dt_Material_Estoque_Auditado, "yyyy-MM-dd") & "', 102)" &
                                 " UNION " &
                                 " SELECT CD_EMPRESA, CD_FILIAL, CD_MATERIAL, " &
                                 "DT_LANCAMENTO, CD_ITEM, CD_ORIGEM, " &
                                 "CD_LANCAMENTO, CD_ID " &
                                 "FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE  " &
                                 " WHERE CD_CONTADOR IS NULL AND CD_MATERIAL =  " & Cd_Material & " AND CD_FILIAL = " & Cd_Filial & "   AND CD_EMPRESA = " & Cd_Empresa &
                                 " AND DT_LANCAMENTO > CONVERT(DATETIME,'" & Format(Dt_Material_Estoque_Auditado, "yyyy-MM-dd") & "', 102) " &
                                 " ORDER BY DT_LANCAMENTO, CD_ORIGEM, CD_ID " &
                                 " "

                End If

                .Open(Ds_Sql_Item, , ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)

                Ds_Sql_Item = String.Empty
                ' For example, three matching movements give Nr_Kardex_Item = 3, so the bar
                ' maximum becomes 3 and the loop runs three times. Zero rows skips straight to
                ' closing the recordset.
                Nr_Kardex_Item = .RecordCount

                If Nr_Kardex_Item > 0 Then

                    MudarValorProgressBar(0)
                    MudarMaximoProgressBar(Nr_Kardex_Item)
                    ' Lets the form repaint the reset progress bar before the long loop starts.
                    System.Windows.Forms.Application.DoEvents()

                    .MoveFirst()

                    Do While Not .EOF

                        ' The date goes to Verifica_Lancamento as 'yyyy-MM-dd' whatever
                        ' Ds_DateFormat says. Only the inline SQL below switches its date format.
                        Verifica_Lancamento(Achou_Kardex_Item.Fields("CD_EMPRESA").Value,
                                            Achou_Kardex_Item.Fields("CD_ORIGEM").Value,
                                            Achou_Kardex_Item.Fields("CD_LANCAMENTO").Value,
                                            Achou_Kardex_Item.Fields("CD_ITEM").Value,
                                            Format(Achou_Kardex_Item.Fields("DT_LANCAMENTO").Value, "yyyy-MM-dd"),
                                            Achou_Kardex_Item.Fields("CD_FILIAL").Value,
                                            Achou_Kardex_Item.Fields("CD_MATERIAL").Value)

                        ' There are two guarded calls per movement, one per ledger table. Each
                        ' checks that table for a row with the same CD_ORIGEM, CD_LANCAMENTO and
                        ' CD_ITEM, and runs PROCEDURE_CALCULA_ESTOQUE only if none exists. The
                        ' movement always exists in the table it was read from, so that table's
                        ' check skips the call. The procedure runs only when the other table lacks
                        ' the movement. The date argument uses the same format rule as the query
                        ' above.
                        If Ds_DateFormat = "dmy" Then

                            cnBanco.Execute("IF NOT EXISTS(SELECT CD_ID FROM DBO.TBL_MATERIAIS_KARDEX_CUSTO WHERE (CD_ORIGEM =" & Achou_Kardex_Item.Fields("CD_ORIGEM").Value & ") " &
                                            vbTab & "  AND (CD_LANCAMENTO = " & Achou_Kardex_Item.Fields("CD_LANCAMENTO").Value & ") AND (CD_ITEM = " & Achou_Kardex_Item.Fields("CD_ITEM").Value & ")) " &
                                            "           BEGIN " &
                                            "                   EXEC PROCEDURE_CALCULA_ESTOQUE " & Achou_Kardex_Item.Fields("CD_EMPRESA").Value & " , " & Achou_Kardex_Item.Fields("CD_ORIGEM").Value & ", " & Achou_Kardex_Item.Fields("CD_LANCAMENTO").Value & ", " & Achou_Kardex_Item.Fields("CD_ITEM").Value & ",   '" & Format(Achou_Kardex_Item.Fields("DT_LANCAMENTO").Value, "dd-MM-yyyy") & "'," & Achou_Kardex_Item.Fields("CD_FILIAL").Value & ", " & Achou_Kardex_Item.Fields("CD_MATERIAL").Value & " END" & vbTab)

                            cnBanco.Execute("IF NOT EXISTS(SELECT CD_ID FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE WHERE (CD_ORIGEM =" & Achou_Kardex_Item.Fields("CD_ORIGEM").Value & ") " &
                                            vbTab & "  AND (CD_LANCAMENTO = " & Achou_Kardex_Item.Fields("CD_LANCAMENTO").Value & ") AND (CD_ITEM = " & Achou_Kardex_Item.Fields("CD_ITEM").Value & ")) " &
                                            "           BEGIN " &
                                            "                   EXEC PROCEDURE_CALCULA_ESTOQUE " & Achou_Kardex_Item.Fields("CD_EMPRESA").Value & " , " & Achou_Kardex_Item.Fields("CD_ORIGEM").Value & ", " & Achou_Kardex_Item.Fields("CD_LANCAMENTO").Value & ", " & Achou_Kardex_Item.Fields("CD_ITEM").Value & ",  '" & Format(Achou_Kardex_Item.Fields("DT_LANCAMENTO").Value, "dd-MM-yyyy") & "'," & Achou_Kardex_Item.Fields("CD_FILIAL").Value & ", " & Achou_Kardex_Item.Fields("CD_MATERIAL").Value & " END" & vbTab)
                        Else

                            cnBanco.Execute("IF NOT EXISTS(SELECT CD_ID FROM DBO.TBL_MATERIAIS_KARDEX_CUSTO WHERE (CD_ORIGEM =" & Achou_Kardex_Item.Fields("CD_ORIGEM").Value & ") " &
                                            vbTab & "  AND (CD_LANCAMENTO = " & Achou_Kardex_Item.Fields("CD_LANCAMENTO").Value & ") AND (CD_ITEM = " & Achou_Kardex_Item.Fields("CD_ITEM").Value & ")) " &
                                            "           BEGIN " &
                                            "                   EXEC PROCEDURE_CALCULA_ESTOQUE " & Achou_Kardex_Item.Fields("CD_EMPRESA").Value & " , " & Achou_Kardex_Item.Fields("CD_ORIGEM").Value & ", " & Achou_Kardex_Item.Fields("CD_LANCAMENTO").Value & ", " & Achou_Kardex_Item.Fields("CD_ITEM").Value & ",  '" & Format(Achou_Kardex_Item.Fields("DT_LANCAMENTO").Value, "yyyy-MM-dd") & "' , " & Achou_Kardex_Item.Fields("CD_FILIAL").Value & ", " & Achou_Kardex_Item.Fields("CD_MATERIAL").Value & " END" & vbTab)

                            cnBanco.Execute("IF NOT EXISTS(SELECT CD_ID FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE WHERE (CD_ORIGEM =" & Achou_Kardex_Item.Fields("CD_ORIGEM").Value & ") " &
                                            vbTab & "  AND (CD_LANCAMENTO = " & Achou_Kardex_Item.Fields("CD_LANCAMENTO").Value & ") AND (CD_ITEM = " & Achou_Kardex_Item.Fields("CD_ITEM").Value & ")) " &
                                            "           BEGIN " &
                                            "                   EXEC PROCEDURE_CALCULA_ESTOQUE " & Achou_Kardex_Item.Fields("CD_EMPRESA").Value & " , " & Achou_Kardex_Item.Fields("CD_ORIGEM").Value & ", " & Achou_Kardex_Item.Fields("CD_LANCAMENTO").Value & ", " & Achou_Kardex_Item.Fields("CD_ITEM").Value & ",  '" & Format(Achou_Kardex_Item.Fields("DT_LANCAMENTO").Value, "yyyy-MM-dd") & "' , " & Achou_Kardex_Item.Fields("CD_FILIAL").Value & ", " & Achou_Kardex_Item.Fields("CD_MATERIAL").Value & " END" & vbTab)

                        End If

                        ' Runs after the stock procedure calls for each movement, and before
                        ' Atualiza_Estoque_Produto, so both see the movement once any missing
                        ' ledger row has been created.
                        Atualiza_Custo(cnBanco,
                                       Achou_Kardex_Item.Fields("CD_EMPRESA").Value,
                                       Achou_Kardex_Item.Fields("CD_MATERIAL").Value,
                                       Achou_Kardex_Item.Fields("DT_LANCAMENTO").Value,
                                       Achou_Kardex_Item.Fields("CD_FILIAL").Value,
                                       Achou_Kardex_Item.Fields("CD_LANCAMENTO").Value,
                                       Achou_Kardex_Item.Fields("CD_ORIGEM").Value,
                                       Achou_Kardex_Item.Fields("CD_ITEM").Value,
                                       Cd_Contador,
                                       X_Saldo_Diferente)

                        Atualiza_Estoque_Produto(cnBanco,
                                                 Achou_Kardex_Item.Fields("CD_EMPRESA").Value,
                                                 Achou_Kardex_Item.Fields("CD_MATERIAL").Value,
                                                 Achou_Kardex_Item.Fields("DT_LANCAMENTO").Value,
                                                 Achou_Kardex_Item.Fields("CD_FILIAL").Value,
                                                 Achou_Kardex_Item.Fields("CD_LANCAMENTO").Value,
                                                 Achou_Kardex_Item.Fields("CD_ORIGEM").Value,
                                                 Achou_Kardex_Item.Fields("CD_ITEM").Value,
                                                 Cd_Contador)

                        ' A failure while updating the progress display is only logged through
                        ' GravarLog. It does not reach the outer handler, so the rest of the
                        ' movements are still processed.
                        Try
                            MudarValorProgressBar(1)
                            System.Windows.Forms.Application.DoEvents()
                        Catch ex As Exception
                            GravarLog(ex.Message)
                        End Try

                        ' Clearing the counter here means only the first movement of the run
                        ' carries the caller's Cd_Contador into Atualiza_Custo and
                        ' Atualiza_Estoque_Produto.
                        Cd_Contador = 0
                        .MoveNext()

                    Loop


                End If

                .Close()

            End With

        Catch ex As Exception
            ' Single quotes are removed from the exception message so that it cannot end the SQL
            ' string literal early. GetCurrentMethod.Name records this method's name as the event.
            ' Any exception from the query, the stored procedure calls or the update routines ends
            ' the loop at the current movement.
            cnBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Pesquisa Estoque', '" & Replace(ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodBase.GetCurrentMethod.Name & "','')")
            ' Shows the error on the form's menu label as well, so the operator sees it without
            ' opening the error table.
            MudarLabeMenu("Ocorreu Erro. Verifique o Arquivo de Log. " & ex.Message)
        End Try

    End Function

#End Region

End Class
