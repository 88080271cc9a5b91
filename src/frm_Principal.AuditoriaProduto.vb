Imports ADODB

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Imports Microsoft.Win32

Imports Mivorio.Negocios
Imports Mivorio.Empresarial
Imports Mivorio.Empresarial.Entities
Imports Mivorio.Empresarial.Repositorio
Imports System.Text.RegularExpressions

Partial Public Class frm_Principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Finds filial and material pairs whose stock and cost entries after
    ''' Dt_Material_Estoque_Auditado disagree. For each pair it clears CD_CONTADOR in both ledgers
    ''' from the lowest suspect counter onward, passes the pair to Processar_Auditoria, then
    ''' recalculates stock for the warehouse of the first mismatching entry. It has three modes: a
    ''' single numeric material with Cd_Filial_Auditar, a batch of up to 50 mismatching pairs when
    ''' X_Material_Estoque_Auditado is 0, or every pair queued in
    ''' TMP_MATERIAIS_MANUTENCAO_ESTOQUE_AUDITADO. It returns True on every path, including after a
    ''' logged error.
    ''' </summary>
    Private Function Auditoria_Produto(ByRef conexaoBanco As ADODB.Connection, Optional ByVal Cd_Material_Auditar As String = "", Optional ByVal Cd_Filial_Auditar As Int32 = 0)
        ' The inner Try holds all the work, and a per-row Try further in guards only the counter
        ' lookups and the ledger clearing. These three levels decide how much of the pass an
        ' exception abandons: one row's clearing, the rest of the pass, or only the logging.
        Try
            Try

                ' rsEstoqueAuditoria receives the detail query for each pair. That is at most one
                ' row: the earliest entry after the cut-off whose stock and cost counters differ.
                Dim rsEstoqueAuditoria As New ADODB.Recordset
                ' rsCustoMinimoVerifica holds the list of filial and material pairs chosen by the
                ' mode below, and it drives the outer loop.
                Dim rsCustoMinimoVerifica As New ADODB.Recordset

                ' sSQL is reused for every statement built in this method and emptied after each
                ' Open.
                Dim sSQL As String = String.Empty
                ' nCd_Filial and Cd_Material_Auditado hold the current pair read from the outer
                ' recordset. They are concatenated as numbers into the detail query.
                Dim nCd_Filial As Long = 0
                Dim Cd_Material_Auditado As Long = 0
                ' Nr_Contador_ORIGEM receives the higher of the two counters of the mismatching
                ' entry and is handed to Processar_Auditoria. It is set only when a detail row is
                ' read.
                Dim Nr_Contador_ORIGEM As Long = 0
                ' X_Saldo_Diferente tells Processar_Auditoria whether the stock and cost balances
                ' of that entry differ.
                Dim X_Saldo_Diferente As Boolean = False
                ' Cd_Lancamento_Origem and Cd_Origem keep the first mismatching entry's keys for
                ' the warehouse lookup, which runs after the detail loop has finished.
                Dim Cd_Lancamento_Origem As String = String.Empty
                Dim Cd_Origem As String = String.Empty
                Dim Cd_Almoxarifado As String = String.Empty
                ' Cd_Material_Verifica doubles as a switch. Non-blank means this pair had a
                ' mismatching entry and its warehouse must be recalculated.
                Dim Cd_Material_Verifica As String = String.Empty
                ' Cd_Filial_Atual is kept as text so it can be concatenated into the warehouse
                ' filter and the progress label.
                Dim Cd_Filial_Atual As String = String.Empty
                ' rsAtualEstoque is shared by the four counter lookups of each row, one query at a
                ' time.
                Dim rsAtualEstoque As New ADODB.Recordset

                ' X_Finalizou_Auditoria becomes True only in the queued mode. It enables the
                ' per-material delete from the queue and the final configuration update.
                Dim X_Finalizou_Auditoria As Boolean


                '*** Abre Tabelas ***************************************
                rsEstoqueAuditoria.ActiveConnection = conexaoBanco
                ' The working recordsets and every Execute call share the caller's connection.
                ' Each lookup therefore sees the counters already cleared for earlier pairs in the
                ' same pass.
                rsEstoqueAuditoria.CursorLocation = ADODB.CursorLocationEnum.adUseClient

                rsAtualEstoque.ActiveConnection = conexaoBanco
                rsAtualEstoque.CursorLocation = ADODB.CursorLocationEnum.adUseClient

                ' Starts False so that the single-material and batch modes never touch the queue
                ' table or the configuration flag.
                X_Finalizou_Auditoria = False
                ' This With block spans the whole outer loop. Inside the nested With
                ' rsEstoqueAuditoria further down, a leading dot refers to the detail recordset
                ' instead, so moving code between the two blocks changes which recordset it reads.
                With rsCustoMinimoVerifica
                    .ActiveConnection = conexaoBanco
                    .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    ' Opening a recordset that is already open raises an error, so each reuse
                    ' closes it first.
                    If (.State = ADODB.ObjectStateEnum.adStateOpen) Then .Close()

                    ' IsNumeric rejects the empty default, so calls without a material fall
                    ' through to the batch modes. This mode returns the pair whenever any joined
                    ' entry exists after the cut-off, with no counter-mismatch filter; mismatches
                    ' are found later by the detail query.
                    If IsNumeric(Cd_Material_Auditar) Then

                        ' The layout of the date literal follows Ds_DateFormat so the server reads
                        ' day and month in the right order. It is 'dd-MM-yyyy' in the dmy case;
                        ' otherwise it is 'yyyy-MM-dd' wrapped in CONVERT with style 102.
                        If Ds_DateFormat = "dmy" Then
                            ' Cd_Material_Auditar goes into the statement as the text that
                            ' IsNumeric accepted. Cd_Filial_Auditar defaults to 0, so a call that
                            ' omits it filters on filial 0. Example: material "1234" and filial 2
                            ' give CD_MATERIAL = 1234 AND CD_FILIAL = 2, and TOP 1 with GROUP BY
                            ' yields at most that one pair.
                            sSQL = "SELECT    TOP 1  dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL " &
                                        "FROM            dbo.TBL_MATERIAIS_KARDEX_CUSTO INNER JOIN" &
                                        "                           dbo.TBL_MATERIAIS_KARDEX_ESTOQUE ON dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_ORIGEM = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM AND" &
                                        "                       DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_LANCAMENTO = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_LANCAMENTO AND" &
                                        "                     DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_ITEM = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ITEM AND" &
                                        "                      DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_FILIAL = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL AND" &
                                        "                     DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_EMPRESA = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_EMPRESA" &
                                        "                     WHERE DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL = " & Cd_Material_Auditar &
                                        " AND DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL = " & Cd_Filial_Auditar &
                                        " AND DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.DT_LANCAMENTO > '" &
                                        Format(Dt_Material_Estoque_Auditado, "dd-MM-yyyy") &
                                        "' GROUP BY dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL " &
                                        " ORDER BY  dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL "
                        Else
                            ' Same single-pair selection as the dmy branch. Only the date literal
                            ' and its CONVERT wrapper differ.
                            sSQL = "SELECT    TOP 1  dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL " &
                                        "FROM            dbo.TBL_MATERIAIS_KARDEX_CUSTO INNER JOIN" &
                                        "                           dbo.TBL_MATERIAIS_KARDEX_ESTOQUE ON dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_ORIGEM = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM AND" &
                                        "                       DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_LANCAMENTO = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_LANCAMENTO AND" &
                                        "                     DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_ITEM = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ITEM AND" &
                                        "                      DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_FILIAL = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL AND" &
                                        "                     DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_EMPRESA = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_EMPRESA" &
                                        "                     WHERE DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL = " & Cd_Material_Auditar &
                                        " AND DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL = " & Cd_Filial_Auditar &
                                        " AND DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.DT_LANCAMENTO > CONVERT(DATETIME,'" &
                                        Format(Dt_Material_Estoque_Auditado, "yyyy-MM-dd") &
                                        "', 102)" &
                                        " GROUP BY dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL " &
                                        " ORDER BY  dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL "

                        End If

                    ElseIf X_Material_Estoque_Auditado = 0 Then

                        ' When clearing succeeds, the entry that selected a pair has its stock
                        ' counter set to NULL, so that entry cannot select the pair again on a
                        ' later call. Pairs come back ordered by filial then material, and each
                        ' call takes at most the next 50 that still have a set, differing counter.
                        If Ds_DateFormat = "dmy" Then
                            ' Returns at most 50 filial and material pairs per call, taken from
                            ' rows after the cut-off whose stock counter is set and differs from
                            ' the cost counter. Rows whose stock counter is NULL never qualify,
                            ' including rows cleared by an earlier run.
                            sSQL = "SELECT    TOP 50  dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL " &
                                        "FROM            dbo.TBL_MATERIAIS_KARDEX_CUSTO INNER JOIN" &
                                        "                           dbo.TBL_MATERIAIS_KARDEX_ESTOQUE ON dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_ORIGEM = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM AND" &
                                        "                       DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_LANCAMENTO = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_LANCAMENTO AND" &
                                        "                     DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_ITEM = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ITEM AND" &
                                        "                      DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_FILIAL = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL AND" &
                                        "                     DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_EMPRESA = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_EMPRESA" &
                                        "                     WHERE DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_CONTADOR IS NOT NULL AND DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_CONTADOR <> " &
                                                         "DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_CONTADOR AND " &
                                                        "DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.DT_LANCAMENTO > '" &
                                                        Format(Dt_Material_Estoque_Auditado, "dd-MM-yyyy") &
                                        "' GROUP BY dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL " &
                                        " ORDER BY  dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL "
                        Else
                            ' Same batch selection with the date wrapped in CONVERT. The pair
                            ' order, by filial then material, matches the dmy branch.
                            sSQL = "SELECT    TOP 50  dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL " &
                                        "FROM            dbo.TBL_MATERIAIS_KARDEX_CUSTO INNER JOIN" &
                                        "                           dbo.TBL_MATERIAIS_KARDEX_ESTOQUE ON dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_ORIGEM = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM AND" &
                                        "                       DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_LANCAMENTO = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_LANCAMENTO AND" &
                                        "                     DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_ITEM = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ITEM AND" &
                                        "                      DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_FILIAL = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL AND" &
                                        "                     DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_EMPRESA = DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_EMPRESA" &
                                        "                     WHERE DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_CONTADOR IS NOT NULL AND DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_CONTADOR <> " &
                                                         "DBO.TBL_MATERIAIS_KARDEX_CUSTO.CD_CONTADOR AND " &
                                                        "DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.DT_LANCAMENTO > CONVERT(DATETIME,'" &
                                                        Format(Dt_Material_Estoque_Auditado, "yyyy-MM-dd") &
                                        "', 102)" &
                                        " GROUP BY dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL " &
                                        " ORDER BY  dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL "

                        End If


                    Else

                        ' Queued mode has no date filter and no limit on the number of pairs. It
                        ' also marks the run as the final pass, which drives the delete and the
                        ' configuration update below.
                        sSQL = "SELECT CD_FILIAL, CD_MATERIAL FROM DBO.TMP_MATERIAIS_MANUTENCAO_ESTOQUE_AUDITADO WHERE X_EXECUTOU_AUDITORIA = 1 " &
                            "GROUP BY CD_FILIAL, CD_MATERIAL ORDER BY CD_MATERIAL"
                        X_Finalizou_Auditoria = True

                    End If

                    ' The recordset already carries the connection and client cursor set above, so
                    ' only the statement is passed.
                    .Open(sSQL)
                    ' Every later Open assigns a fresh statement to sSQL before running, so the
                    ' text is never reused by accident.
                    sSQL = String.Empty

                    ' With a client-side cursor, RecordCount holds the real row count, which this
                    ' test and the ones below rely on. An empty result goes straight to the
                    ' final-pass flag.
                    If .RecordCount > 0 Then

                        ' Each pass handles one pair in a fixed order: the detail query, then
                        ' counter clearing and processing, then the queue delete in queued mode,
                        ' then the warehouse recalculation, and finally MoveNext. Changing this
                        ' order would let the warehouse step run before the ledgers are rebuilt.
                        While Not .EOF

                            ' A NULL CD_FILIAL or CD_MATERIAL fails the conversion to Long. That
                            ' ends the whole pass in the first Catch after the loops.
                            nCd_Filial = .Fields("CD_FILIAL").Value
                            Cd_Material_Auditado = .Fields("CD_MATERIAL").Value

                            ' The initializer runs on every pass of the loop, so the threshold
                            ' restarts at 0 for each pair.
                            Dim Nr_CD_Contador_OK As Long = 0
                            With rsEstoqueAuditoria
                                ' The detail recordset is reopened once per pair, so the previous
                                ' pair's result is closed first.
                                If (.State = ADODB.ObjectStateEnum.adStateOpen) Then .Close()

                                ' The counter mismatch sits in the join condition rather than the
                                ' WHERE clause; with an inner join the rows returned are the same.
                                ' The ordering ends with the stock counter, so for two entries on
                                ' the same date and origin the lower counter is taken first.
                                If Ds_DateFormat = "dmy" Then
                                    ' Picks the earliest mismatching entry of the pair, ordered by
                                    ' date, origin and stock counter. Pairs whose counters all
                                    ' match return nothing here, so they skip clearing, processing
                                    ' and the warehouse step.
                                    sSQL = "SELECT        TOP (1)  dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_LANCAMENTO," &
                                                            "                           dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ITEM, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_EMPRESA, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL," &
                                                            "                            dbo.TBL_MATERIAIS_KARDEX_CUSTO.DT_LANCAMENTO, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_SAIDA AS NR_SAIDA_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_SAIDA AS NR_SAIDA_CUSTO," &
                                                             "                            dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_SALDO AS NR_SALDO_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_SALDO AS NR_SALDO_CUSTO," &
                                                              "                            dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_ANTERIOR AS NR_ANTERIOR_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_ANTERIOR AS NR_ANTERIOR_CUSTO," &
                                                               "                            dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_ENTRADA AS NR_ENTRADA_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_ENTRADA AS NR_ENTRADA_CUSTO," &
                                                               "                            dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_CONTADOR AS CD_CONTADOR_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_CONTADOR AS CD_CONTADOR_CUSTO " &
                                                              " FROM            dbo.TBL_MATERIAIS_KARDEX_CUSTO INNER JOIN" &
                                                              "                           dbo.TBL_MATERIAIS_KARDEX_ESTOQUE ON dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_ORIGEM = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM AND" &
                                                                "                            dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_LANCAMENTO = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_LANCAMENTO AND" &
                                             "                            dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_ITEM = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ITEM AND" &
                                             "                            dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_FILIAL = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL AND" &
                                             "                            dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_EMPRESA = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_EMPRESA AND" &
                                              "                            dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_CONTADOR <> dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_CONTADOR " &
                                            "WHERE      DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.DT_LANCAMENTO > '" &
                                              Format(Dt_Material_Estoque_Auditado, "dd-MM-yyyy") &
                                              "' AND " &
                                              " (dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_CONTADOR IS NOT NULL) AND " &
                                            "dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL = " &
                                             nCd_Filial &
                                             " AND  dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL = " &
                                             Cd_Material_Auditado &
                                             " ORDER BY dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.DT_LANCAMENTO, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM, CD_CONTADOR_ESTOQUE "
                                Else
                                    ' Same detail query with the date wrapped in CONVERT. The
                                    ' selected columns and the order are identical.
                                    sSQL = "SELECT        TOP (1)  dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_LANCAMENTO," &
                                                            "                           dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ITEM, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_EMPRESA, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL," &
                                                            "                            dbo.TBL_MATERIAIS_KARDEX_CUSTO.DT_LANCAMENTO, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_SAIDA AS NR_SAIDA_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_SAIDA AS NR_SAIDA_CUSTO," &
                                                             "                            dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_SALDO AS NR_SALDO_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_SALDO AS NR_SALDO_CUSTO," &
                                                              "                            dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_ANTERIOR AS NR_ANTERIOR_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_ANTERIOR AS NR_ANTERIOR_CUSTO," &
                                                               "                            dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.NR_ENTRADA AS NR_ENTRADA_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.NR_ENTRADA AS NR_ENTRADA_CUSTO," &
                                                               "                            dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_CONTADOR AS CD_CONTADOR_ESTOQUE, dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_CONTADOR AS CD_CONTADOR_CUSTO " &
                                                              " FROM            dbo.TBL_MATERIAIS_KARDEX_CUSTO INNER JOIN" &
                                                              "                           dbo.TBL_MATERIAIS_KARDEX_ESTOQUE ON dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_ORIGEM = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM AND" &
                                                                "                            dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_LANCAMENTO = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_LANCAMENTO AND" &
                                             "                            dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_ITEM = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ITEM AND" &
                                             "                            dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_FILIAL = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL AND" &
                                             "                            dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_EMPRESA = dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_EMPRESA AND" &
                                              "                            dbo.TBL_MATERIAIS_KARDEX_CUSTO.CD_CONTADOR <> dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_CONTADOR " &
                                            "WHERE      DBO.TBL_MATERIAIS_KARDEX_ESTOQUE.DT_LANCAMENTO > CONVERT(DATETIME,'" &
                                              Format(Dt_Material_Estoque_Auditado, "yyyy-MM-dd") &
                                              "', 102) AND " &
                                              " (dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_CONTADOR IS NOT NULL) AND " &
                                            "dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL = " &
                                             nCd_Filial &
                                             " AND  dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL = " &
                                             Cd_Material_Auditado &
                                             " ORDER BY dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_FILIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_MATERIAL, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.DT_LANCAMENTO, dbo.TBL_MATERIAIS_KARDEX_ESTOQUE.CD_ORIGEM, CD_CONTADOR_ESTOQUE "
                                End If

                                .Open(sSQL)
                                sSQL = String.Empty

                                ' Zero rows means every joined entry of the pair after the cut-off
                                ' has matching counters. The variables below then keep their
                                ' previous values, and the warehouse step sees a blank material
                                ' and is skipped.
                                If .RecordCount > 0 Then
                                    ' These values are taken once from the first mismatching
                                    ' entry. The warehouse lookup after the loop uses them, not
                                    ' values from later rows.
                                    Cd_Lancamento_Origem = .Fields("CD_LANCAMENTO").Value
                                    Cd_Origem = .Fields("CD_ORIGEM").Value
                                    Cd_Material_Verifica = Cd_Material_Auditado
                                    ' Assigning the Long to this String converts it to its decimal
                                    ' text. Example: filial 3 becomes "3".
                                    Cd_Filial_Atual = nCd_Filial
                                    While Not .EOF

                                        ' Reset for each row so that one row's balance difference
                                        ' does not carry over to the next.
                                        X_Saldo_Diferente = False

                                        ' A NULL balance in either ledger makes CDbl throw here,
                                        ' outside the per-row Try. The whole pass then ends in the
                                        ' first Catch after the loops.
                                        If CDbl(.Fields("NR_SALDO_ESTOQUE").Value) <> CDbl(.Fields("NR_SALDO_CUSTO").Value) Then X_Saldo_Diferente = True

                                        ' The detail join requires the two CD_CONTADOR values to
                                        ' differ, and a NULL on either side fails that test, so
                                        ' both counters are set here. Nr_CD_Contador_OK takes the
                                        ' lower value and Nr_Contador_ORIGEM the higher. For
                                        ' example, stock 120 and cost 95 give 95 and 120.
                                        If .Fields("CD_CONTADOR_ESTOQUE").Value > .Fields("CD_CONTADOR_CUSTO").Value Then
                                            ' The comparisons run on the raw field values, so the
                                            ' swap works whichever ledger holds the higher
                                            ' counter.
                                            Nr_CD_Contador_OK = .Fields("CD_CONTADOR_CUSTO").Value
                                            Nr_Contador_ORIGEM = .Fields("CD_CONTADOR_ESTOQUE").Value
                                        ElseIf .Fields("CD_CONTADOR_CUSTO").Value > .Fields("CD_CONTADOR_ESTOQUE").Value Then
                                            Nr_CD_Contador_OK = .Fields("CD_CONTADOR_ESTOQUE").Value
                                            Nr_Contador_ORIGEM = .Fields("CD_CONTADOR_CUSTO").Value
                                        Else
                                            Nr_CD_Contador_OK = .Fields("CD_CONTADOR_ESTOQUE").Value
                                            Nr_Contador_ORIGEM = .Fields("CD_CONTADOR_ESTOQUE").Value
                                        End If

                                        ' If the lower counter is zero or less, clearing,
                                        ' processing and the audited record are all skipped for
                                        ' this row.
                                        If Nr_CD_Contador_OK > 0 Then

                                            ' Only the four lookups and the two clearing updates
                                            ' are guarded here. Processar_Auditoria and
                                            ' Salva_Material_Estoque_Auditado run after this
                                            ' block, so a failure in either of them escapes to the
                                            ' Catch that ends the pass.
                                            Try

                                                ' Closes whatever the previous row left open after
                                                ' its last lookup.
                                                If (rsAtualEstoque.State = ADODB.ObjectStateEnum.adStateOpen) Then rsAtualEstoque.Close()

                                                ' A progress label is shown before each of the four
                                                ' lookups, so a slow query can be identified on
                                                ' screen by its step name.
                                                MudarLabeMenu("AUDITANDO MATERIAL: " &
                                                          rsEstoqueAuditoria.Fields("CD_MATERIAL").Value &
                                                          " - FILIAL: " &
                                                          rsEstoqueAuditoria.Fields("CD_FILIAL").Value &
                                                          " - VALIDANDO CONTADORES CUSTO")
                                                ' Lets the form process pending messages so the new
                                                ' label text is drawn before the next blocking
                                                ' query.
                                                Application.DoEvents()

                                                ' These lookups add a CD_EMPRESA filter taken from
                                                ' the detail row, a filter the pair selections did
                                                ' not use.
                                                If Ds_DateFormat = "dmy" Then
                                                    ' Lists the counters used by more than one cost
                                                    ' entry of this material, filial and company after
                                                    ' the cut-off, lowest first.
                                                    sSQL = "SELECT CD_CONTADOR, COUNT(*) FROM TBL_MATERIAIS_KARDEX_CUSTO  " &
                                                            "WHERE CD_MATERIAL = " & rsEstoqueAuditoria.Fields("CD_MATERIAL").Value &
                                                            "  AND CD_FILIAL = " & rsEstoqueAuditoria.Fields("CD_FILIAL").Value &
                                                            " AND CD_EMPRESA = " & rsEstoqueAuditoria.Fields("CD_EMPRESA").Value &
                                                            " AND DT_LANCAMENTO > '" & Format(Dt_Material_Estoque_Auditado, "dd-MM-yyyy") &
                                                            "' GROUP BY CD_CONTADOR HAVING COUNT(*) > 1" &
                                                            " ORDER BY CD_CONTADOR"
                                                Else
                                                    ' In this branch the date goes in as a plain quoted
                                                    ' yyyy-MM-dd literal without CONVERT, and a tab
                                                    ' character separates it from GROUP BY.
                                                    sSQL = "SELECT CD_CONTADOR, COUNT(*) FROM TBL_MATERIAIS_KARDEX_CUSTO  " &
                                                            "WHERE CD_MATERIAL = " & rsEstoqueAuditoria.Fields("CD_MATERIAL").Value &
                                                            "  AND CD_FILIAL = " & rsEstoqueAuditoria.Fields("CD_FILIAL").Value &
                                                            " AND CD_EMPRESA = " & rsEstoqueAuditoria.Fields("CD_EMPRESA").Value &
                                                            " AND DT_LANCAMENTO > '" & Format(Dt_Material_Estoque_Auditado, "yyyy-MM-dd") &
                                                            "'" & vbTab & "GROUP BY CD_CONTADOR HAVING COUNT(*) > 1" &
                                                            " ORDER BY CD_CONTADOR"
                                                End If

                                                ' Each lookup follows the same cycle on
                                                ' rsAtualEstoque: open, read the first row if there
                                                ' is one, compare, close.
                                                rsAtualEstoque.Open(sSQL)
                                                sSQL = String.Empty
                                                ' An empty result means no counter is repeated, and
                                                ' the threshold stays as it was.
                                                If rsAtualEstoque.RecordCount > 0 Then
                                                    rsAtualEstoque.MoveFirst()
                                                    ' When several entries already hold a NULL counter,
                                                    ' SQL Server puts that NULL group first in ascending
                                                    ' order. This test then sees NULL, and the lookup
                                                    ' leaves the threshold unchanged without reading the
                                                    ' next row.
                                                    If Not IsDBNull(rsAtualEstoque.Fields("CD_CONTADOR").Value) Then
                                                        ' Each lookup below can only lower
                                                        ' Nr_CD_Contador_OK, never raise it. The duplicate
                                                        ' query orders by CD_CONTADOR, so its first row
                                                        ' holds the lowest repeated counter. Example:
                                                        ' starting at 95 with cost counters 40 and 70 each
                                                        ' used twice, the value drops to 40.
                                                        If Nr_CD_Contador_OK > rsAtualEstoque.Fields("CD_CONTADOR").Value Then
                                                            ' The stored field value converts to Long on
                                                            ' assignment, so the threshold stays a whole number
                                                            ' for the UPDATE text below.
                                                            Nr_CD_Contador_OK = rsAtualEstoque.Fields("CD_CONTADOR").Value
                                                        End If
                                                    End If
                                                End If
                                                ' Closing here lets the next lookup reopen the same
                                                ' recordset.
                                                If rsAtualEstoque.State = ADODB.ObjectStateEnum.adStateOpen Then rsAtualEstoque.Close()

                                                MudarLabeMenu("AUDITANDO MATERIAL: " &
                                                          rsEstoqueAuditoria.Fields("CD_MATERIAL").Value &
                                                          " - FILIAL: " &
                                                          rsEstoqueAuditoria.Fields("CD_FILIAL").Value &
                                                          " - VALIDANDO CONTADORES ESTOQUE")
                                                Application.DoEvents()

                                                If Ds_DateFormat = "dmy" Then
                                                    ' Same duplicate check against the stock ledger; a
                                                    ' lower repeated counter here also lowers the
                                                    ' threshold.
                                                    sSQL = "SELECT CD_CONTADOR, COUNT(*) FROM TBL_MATERIAIS_KARDEX_ESTOQUE  " &
                                                            "WHERE CD_MATERIAL = " & rsEstoqueAuditoria.Fields("CD_MATERIAL").Value &
                                                            "  AND CD_FILIAL = " & rsEstoqueAuditoria.Fields("CD_FILIAL").Value &
                                                            " AND CD_EMPRESA = " & rsEstoqueAuditoria.Fields("CD_EMPRESA").Value &
                                                            " AND DT_LANCAMENTO > '" & Format(Dt_Material_Estoque_Auditado, "dd-MM-yyyy") &
                                                            "' GROUP BY CD_CONTADOR HAVING COUNT(*) > 1" &
                                                            " ORDER BY CD_CONTADOR"
                                                Else
                                                    ' As in the cost branch, the literal here is a plain
                                                    ' quoted yyyy-MM-dd string without CONVERT.
                                                    sSQL = "SELECT CD_CONTADOR, COUNT(*) FROM TBL_MATERIAIS_KARDEX_ESTOQUE  " &
                                                            "WHERE CD_MATERIAL = " & rsEstoqueAuditoria.Fields("CD_MATERIAL").Value &
                                                            "  AND CD_FILIAL = " & rsEstoqueAuditoria.Fields("CD_FILIAL").Value &
                                                            " AND CD_EMPRESA = " & rsEstoqueAuditoria.Fields("CD_EMPRESA").Value &
                                                            " AND DT_LANCAMENTO > '" & Format(Dt_Material_Estoque_Auditado, "yyyy-MM-dd") &
                                                            "'" & vbTab & "GROUP BY CD_CONTADOR HAVING COUNT(*) > 1" &
                                                            " ORDER BY CD_CONTADOR"
                                                End If


                                                ' Same open, read and compare cycle as the cost
                                                ' lookup, applied to the stock ledger's repeated
                                                ' counters.
                                                rsAtualEstoque.Open(sSQL)
                                                sSQL = String.Empty

                                                If rsAtualEstoque.RecordCount > 0 Then
                                                    rsAtualEstoque.MoveFirst()
                                                    ' The NULL group ordering noted for the cost ledger
                                                    ' applies here as well.
                                                    If Not IsDBNull(rsAtualEstoque.Fields("CD_CONTADOR").Value) Then
                                                        If Nr_CD_Contador_OK > rsAtualEstoque.Fields("CD_CONTADOR").Value Then
                                                            Nr_CD_Contador_OK = rsAtualEstoque.Fields("CD_CONTADOR").Value
                                                        End If
                                                    End If
                                                End If
                                                If rsAtualEstoque.State = ADODB.ObjectStateEnum.adStateOpen Then rsAtualEstoque.Close()

                                                ' DT_LANCAMENTO in the detail row comes from the
                                                ' cost ledger, as the detail query selects it, while
                                                ' that query filtered on the stock ledger's date.
                                                ' Both day lookups below use the cost date.
                                                MudarLabeMenu("AUDITANDO MATERIAL: " &
                                                          rsEstoqueAuditoria.Fields("CD_MATERIAL").Value &
                                                          " - FILIAL: " &
                                                          rsEstoqueAuditoria.Fields("CD_FILIAL").Value &
                                                          " - CUSTO VALIDANDO CONTADORES DO DIA " & Format(rsEstoqueAuditoria.Fields("DT_LANCAMENTO").Value, "yyyy-MM-dd"))
                                                Application.DoEvents()

                                                If Ds_DateFormat = "dmy" Then
                                                    ' Finds the lowest cost counter on the date of the
                                                    ' row being audited, so clearing starts at the first
                                                    ' entry of that day rather than mid-day. Example: a
                                                    ' row counter of 95 on a day whose counters start at
                                                    ' 88 lowers the value to 88.
                                                    sSQL = "SELECT TOP 1  CD_CONTADOR  FROM TBL_MATERIAIS_KARDEX_CUSTO  " &
                                                            "WHERE CD_MATERIAL = " & rsEstoqueAuditoria.Fields("CD_MATERIAL").Value &
                                                            "  AND CD_FILIAL = " & rsEstoqueAuditoria.Fields("CD_FILIAL").Value &
                                                            " AND CD_EMPRESA = " & rsEstoqueAuditoria.Fields("CD_EMPRESA").Value &
                                                            " AND DT_LANCAMENTO = '" & Format(rsEstoqueAuditoria.Fields("DT_LANCAMENTO").Value, "dd-MM-yyyy") &
                                                            "' ORDER BY CD_CONTADOR"
                                                Else
                                                    ' Plain quoted yyyy-MM-dd literal here as well, with
                                                    ' no CONVERT.
                                                    sSQL = "SELECT TOP 1  CD_CONTADOR  FROM TBL_MATERIAIS_KARDEX_CUSTO  " &
                                                            "WHERE CD_MATERIAL = " & rsEstoqueAuditoria.Fields("CD_MATERIAL").Value &
                                                            "  AND CD_FILIAL = " & rsEstoqueAuditoria.Fields("CD_FILIAL").Value &
                                                            " AND CD_EMPRESA = " & rsEstoqueAuditoria.Fields("CD_EMPRESA").Value &
                                                            " AND DT_LANCAMENTO = '" & Format(rsEstoqueAuditoria.Fields("DT_LANCAMENTO").Value, "yyyy-MM-dd") &
                                                            "'  ORDER BY CD_CONTADOR"
                                                End If

                                                ' TOP 1 with ORDER BY CD_CONTADOR returns the day's
                                                ' lowest counter. A NULL counter on that day sorts
                                                ' first and blocks the comparison below.
                                                rsAtualEstoque.Open(sSQL)
                                                sSQL = String.Empty

                                                If rsAtualEstoque.RecordCount > 0 Then
                                                    rsAtualEstoque.MoveFirst()
                                                    If Not IsDBNull(rsAtualEstoque.Fields("CD_CONTADOR").Value) Then
                                                        If Nr_CD_Contador_OK > rsAtualEstoque.Fields("CD_CONTADOR").Value Then
                                                            Nr_CD_Contador_OK = rsAtualEstoque.Fields("CD_CONTADOR").Value
                                                        End If
                                                    End If
                                                End If
                                                If rsAtualEstoque.State = ADODB.ObjectStateEnum.adStateOpen Then rsAtualEstoque.Close()

                                                '*** Procura Contador do Dia Minimo **************
                                                MudarLabeMenu("AUDITANDO MATERIAL: " &
                                                          rsEstoqueAuditoria.Fields("CD_MATERIAL").Value &
                                                          " - FILIAL: " &
                                                          rsEstoqueAuditoria.Fields("CD_FILIAL").Value &
                                                          " - ESTOQUE VALIDANDO CONTADORES DO DIA " & Format(rsEstoqueAuditoria.Fields("DT_LANCAMENTO").Value, "yyyy-MM-dd"))
                                                Application.DoEvents()

                                                If Ds_DateFormat = "dmy" Then
                                                    ' The same lookup on the stock ledger, for the
                                                    ' date of the row being audited. A lower counter
                                                    ' found there also lowers Nr_CD_Contador_OK.
                                                    sSQL = "SELECT TOP 1  CD_CONTADOR  FROM TBL_MATERIAIS_KARDEX_ESTOQUE  " &
                                                            "WHERE CD_MATERIAL = " & rsEstoqueAuditoria.Fields("CD_MATERIAL").Value &
                                                            "  AND CD_FILIAL = " & rsEstoqueAuditoria.Fields("CD_FILIAL").Value &
                                                            " AND CD_EMPRESA = " & rsEstoqueAuditoria.Fields("CD_EMPRESA").Value &
                                                            " AND DT_LANCAMENTO = '" & Format(rsEstoqueAuditoria.Fields("DT_LANCAMENTO").Value, "dd-MM-yyyy") &
                                                            "'  ORDER BY CD_CONTADOR"
                                                Else
                                                    ' Unlike the cost day lookup in this branch, the
                                                    ' stock day lookup wraps the date in CONVERT with
                                                    ' style 102.
                                                    sSQL = "SELECT TOP 1  CD_CONTADOR  FROM TBL_MATERIAIS_KARDEX_ESTOQUE  " &
                                                            "WHERE CD_MATERIAL = " & rsEstoqueAuditoria.Fields("CD_MATERIAL").Value &
                                                            "  AND CD_FILIAL = " & rsEstoqueAuditoria.Fields("CD_FILIAL").Value &
                                                            " AND CD_EMPRESA = " & rsEstoqueAuditoria.Fields("CD_EMPRESA").Value &
                                                            " AND DT_LANCAMENTO = CONVERT(DATETIME,'" &
                                                            Format(rsEstoqueAuditoria.Fields("DT_LANCAMENTO").Value, "yyyy-MM-dd") &
                                                            "', 102) " &
                                                            " ORDER BY CD_CONTADOR"
                                                End If

                                                ' The four lookups together work like this example.
                                                ' Starting at 95, a repeated cost counter of 70, no
                                                ' repeated stock counter, a cost day start of 88 and
                                                ' a stock day start of 60 leave the threshold at 60,
                                                ' because each step keeps the smaller value.
                                                rsAtualEstoque.Open(sSQL)
                                                sSQL = String.Empty
                                                If rsAtualEstoque.RecordCount > 0 Then
                                                    rsAtualEstoque.MoveFirst()
                                                    If Not IsDBNull(rsAtualEstoque.Fields("CD_CONTADOR").Value) Then
                                                        If Nr_CD_Contador_OK > rsAtualEstoque.Fields("CD_CONTADOR").Value Then
                                                            Nr_CD_Contador_OK = rsAtualEstoque.Fields("CD_CONTADOR").Value
                                                        End If
                                                    End If
                                                End If
                                                ' The label returns to the plain material and filial
                                                ' form before the clearing updates start. Here it is
                                                ' read through the nested With from the detail row.
                                                MudarLabeMenu("AUDITANDO MATERIAL: " &
                                                              .Fields("CD_MATERIAL").Value &
                                                              " - FILIAL: " &
                                                              .Fields("CD_FILIAL").Value)
                                                Application.DoEvents()


                                                '*** Desativa Circuito Kardex - Custo ****************************
                                                If Ds_DateFormat = "dmy" Then
                                                    ' Both ledgers are cleared with the same threshold,
                                                    ' so afterwards neither keeps a counter at or above
                                                    ' Nr_CD_Contador_OK past the cut-off date. Rows
                                                    ' whose counter is already NULL match too, and rows
                                                    ' dated on or before the cut-off keep their
                                                    ' counters. Example: with Nr_CD_Contador_OK = 40,
                                                    ' counters 40, 41 and 95 after the cut-off become
                                                    ' NULL while 39 stays.
                                                    conexaoBanco.Execute("UPDATE DBO.TBL_MATERIAIS_KARDEX_CUSTO  " &
                                                                         vbTab & vbTab & vbTab & vbTab & vbTab & "SET CD_CONTADOR = NULL " &
                                                                         " WHERE CD_MATERIAL = " _
                                                                         & rsEstoqueAuditoria.Fields("CD_MATERIAL").Value _
                                                                         & " AND (CD_CONTADOR >= " _
                                                                         & Nr_CD_Contador_OK _
                                                                         & " OR CD_CONTADOR IS NULL) AND " _
                                                                         & "CD_FILIAL = " _
                                                                         & rsEstoqueAuditoria.Fields("CD_FILIAL").Value _
                                                                         & " AND CD_EMPRESA = " _
                                                                         & rsEstoqueAuditoria.Fields("CD_EMPRESA").Value _
                                                                         & " AND DT_LANCAMENTO > '" _
                                                                         & Format(Dt_Material_Estoque_Auditado, "dd-MM-yyyy") _
                                                                         & "' ")

                                                    ' The cost ledger is cleared first. If this second
                                                    ' update fails, the cost counters stay cleared, the
                                                    ' Catch logs the error, and processing still runs
                                                    ' for the row.
                                                    conexaoBanco.Execute("UPDATE DBO.TBL_MATERIAIS_KARDEX_ESTOQUE  " &
                                                                         vbTab & vbTab & vbTab & vbTab & vbTab & "SET CD_CONTADOR = NULL " &
                                                                         " WHERE CD_MATERIAL = " _
                                                                         & rsEstoqueAuditoria.Fields("CD_MATERIAL").Value _
                                                                         & " AND (CD_CONTADOR >= " _
                                                                         & Nr_CD_Contador_OK _
                                                                         & " OR CD_CONTADOR IS NULL) AND " _
                                                                         & "CD_FILIAL = " _
                                                                         & rsEstoqueAuditoria.Fields("CD_FILIAL").Value _
                                                                         & " AND CD_EMPRESA = " _
                                                                         & rsEstoqueAuditoria.Fields("CD_EMPRESA").Value _
                                                                         & " AND DT_LANCAMENTO > '" _
                                                                         & Format(Dt_Material_Estoque_Auditado, "dd-MM-yyyy") _
                                                                         & "' ")

                                                Else
                                                    ' Same cost clearing as the dmy branch, with the
                                                    ' cut-off wrapped in CONVERT with style 102.
                                                    conexaoBanco.Execute("UPDATE DBO.TBL_MATERIAIS_KARDEX_CUSTO  " &
                                                                         vbTab & vbTab & vbTab & vbTab & vbTab & "SET CD_CONTADOR = NULL " &
                                                                         " WHERE CD_MATERIAL = " _
                                                                         & rsEstoqueAuditoria.Fields("CD_MATERIAL").Value _
                                                                         & " AND (CD_CONTADOR >= " _
                                                                         & Nr_CD_Contador_OK _
                                                                         & " OR CD_CONTADOR IS NULL) AND " _
                                                                         & "CD_FILIAL = " _
                                                                         & rsEstoqueAuditoria.Fields("CD_FILIAL").Value _
                                                                         & " AND CD_EMPRESA = " _
                                                                         & rsEstoqueAuditoria.Fields("CD_EMPRESA").Value _
                                                                         & " AND DT_LANCAMENTO > " _
                                                                         & "CONVERT(DATETIME,'" &
                                                                         Format(Dt_Material_Estoque_Auditado, "yyyy-MM-dd") _
                                                                         & "', 102) ")

                                                    ' Stock clearing with the same threshold and the
                                                    ' same CONVERT form as the cost update above.
                                                    conexaoBanco.Execute("UPDATE DBO.TBL_MATERIAIS_KARDEX_ESTOQUE  " &
                                                                         vbTab & vbTab & vbTab & vbTab & vbTab & "SET CD_CONTADOR = NULL " &
                                                                         " WHERE CD_MATERIAL = " _
                                                                         & rsEstoqueAuditoria.Fields("CD_MATERIAL").Value _
                                                                         & " AND (CD_CONTADOR >= " _
                                                                         & Nr_CD_Contador_OK _
                                                                         & " OR CD_CONTADOR IS NULL) AND " _
                                                                         & "CD_FILIAL = " _
                                                                         & rsEstoqueAuditoria.Fields("CD_FILIAL").Value _
                                                                         & " AND CD_EMPRESA = " _
                                                                         & rsEstoqueAuditoria.Fields("CD_EMPRESA").Value _
                                                                         & " AND DT_LANCAMENTO > " _
                                                                         & "CONVERT(DATETIME,'" &
                                                                         Format(Dt_Material_Estoque_Auditado, "yyyy-MM-dd") _
                                                                         & "', 102) ")
                                                End If

                                            Catch ex As Exception
                                                ' Single quotes are stripped from the message
                                                ' because it is placed inside a quoted SQL literal.
                                                ' After logging, execution continues with processing
                                                ' below.
                                                conexaoBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Estoque', '" & Replace(ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodBase.GetCurrentMethod.Name & "','')")
                                                ' The label shows the message unchanged, while the
                                                ' copy written to TBL_HISTORICO_ERROS has its quotes
                                                ' removed.
                                                MudarLabeMenu("Ocorreu Erro. Verifique o Tabela de Log. " & ex.Message)
                                            End Try

                                            '*** Processa Auditoria **************
                                            Processar_Auditoria(.Fields("CD_EMPRESA").Value, .Fields("CD_MATERIAL").Value, .Fields("CD_FILIAL").Value, Nr_Contador_ORIGEM, X_Saldo_Diferente)
                                            ' Processar_Auditoria received the higher counter. For
                                            ' stock 120 and cost 95 it gets 120, while clearing
                                            ' used 95 or lower. Salva_Material_Estoque_Auditado
                                            ' then runs for the same company, material and filial
                                            ' from the detail row. Both calls are skipped when the
                                            ' lower counter is not positive.
                                            Salva_Material_Estoque_Auditado(.Fields("CD_EMPRESA").Value, .Fields("CD_MATERIAL").Value, .Fields("CD_FILIAL").Value)

                                        End If

                                        ' The detail query is TOP (1), so this loop runs at most
                                        ' once per filial and material pair.
                                        .MoveNext()

                                    End While

                                End If

                            End With

                            ' The delete runs for every queued pair, whether or not its detail
                            ' query found a mismatch.
                            If X_Finalizou_Auditoria = True Then
                                ' The delete filters by material only, so queued rows for this
                                ' material in every filial are removed at once. The outer
                                ' recordset was already fetched into a client cursor, so later
                                ' pairs of the same material still come round in this loop.
                                conexaoBanco.Execute("DELETE dbo.TMP_MATERIAIS_MANUTENCAO_ESTOQUE_AUDITADO WHERE X_EXECUTOU_AUDITORIA = 1 AND CD_MATERIAL = " & Cd_Material_Auditado)
                            End If


                            '***** Atualiza Almoxarifado Material
                            If Trim(Cd_Material_Verifica) <> "" Then
                                ' The label lists the material, origin, entry and filial that feed
                                ' the warehouse lookup.
                                MudarLabeMenu("VALIDANDO ALMOXARIFADO MATERIAL: " & Cd_Material_Verifica & " - " & Cd_Origem & " - " & Cd_Lancamento_Origem & " - " & Cd_Filial_Atual)
                                Application.DoEvents()
                                ' The filter matches the warehouse row by the origin, entry,
                                ' filial and material of the first mismatching entry. No company
                                ' filter is applied.
                                Cd_Almoxarifado = Busca_Campo_Tabela("CD_ALMOXARIFADO", "TBL_MATERIAIS_KARDEX_ESTOQUE_ALMOXARIFADO", "CD_ORIGEM = " & Cd_Origem & " AND CD_LANCAMENTO = " & Cd_Lancamento_Origem & " AND CD_FILIAL = " & Cd_Filial_Atual & " AND CD_MATERIAL = " & Cd_Material_Verifica)
                                ' When no warehouse row matches, or the lookup returns something
                                ' non-numeric, the stored procedure is not called.
                                If IsNumeric(Cd_Almoxarifado) Then
                                    ' The warehouse and the material are passed to the stored
                                    ' procedure as positional numeric arguments, in that order.
                                    conexaoBanco.Execute("SP_CALCULA_ESTOQUE_ALMOXARIFADO " & Cd_Almoxarifado & ", " & Cd_Material_Verifica)
                                End If
                                ' Cleared so that a later pair whose detail query returns nothing
                                ' does not recalculate this pair's warehouse.
                                Cd_Material_Verifica = String.Empty
                            End If

                            ' Advances the outer recordset. At this point the With in scope is
                            ' rsCustoMinimoVerifica again.
                            .MoveNext()

                        End While

                    End If

                End With

                If X_Finalizou_Auditoria = True Then
                    ' Only the queued-table mode sets X_Finalizou_Auditoria. Errors caught per row
                    ' inside the loop do not block this flag, but an exception that escapes the
                    ' loops jumps to the Catch below and skips it.
                    conexaoBanco.Execute("UPDATE dbo.TBL_CONFIGURACOES_SERVER_APP SET X_FINALIZOU_AUDITORIA = 1")
                End If

                ' Cleanup closes only what is open. rsEstoqueAuditoria is never opened when the
                ' outer query returned no rows.
                If rsEstoqueAuditoria.State = ADODB.ObjectStateEnum.adStateOpen Then rsEstoqueAuditoria.Close()
                If rsAtualEstoque.State = ADODB.ObjectStateEnum.adStateOpen Then rsAtualEstoque.Close()
                ' No state check is needed here, because reaching this line means the Open of the
                ' pair query succeeded.
                rsCustoMinimoVerifica.Close()

            Catch ex As Exception
                ' Reached for any failure outside the per-row Try, which ends the whole pass.
                ' Quotes are stripped as in the other handlers.
                conexaoBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Pesquisa Estoque', '" & Replace(ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodBase.GetCurrentMethod.Name & "','')")
                ' This handler logs under the form label 'Server App - Pesquisa Estoque', which
                ' tells its rows apart from those of the per-row and outermost handlers.
                MudarLabeMenu("Ocorreu Erro. Verifique o Arquivo de Log. " & ex.Message)
            End Try
        Catch ex As Exception
            ' Reached only when the handler above fails itself, for example when its log insert
            ' cannot run.
            conexaoBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Estoque', '" & Replace(ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodBase.GetCurrentMethod.Name & "','')")
            ' This log row uses the same form label as the per-row handler, 'Server App -
            ' Estoque'.
            MudarLabeMenu("Ocorreu Erro. Verifique o Tabela de Log. " & ex.Message)
        End Try
        ' Because the result never varies, the effect of a pass shows only in the data: the
        ' cleared counters, the queue table and the X_FINALIZOU_AUDITORIA setting.
        Return True

    End Function


End Class
