' Recalculates stock for recent stock-ledger rows in TBL_MATERIAIS_KARDEX_ESTOQUE whose source
' document item is absent or whose document header has a status other than 2, with one method per
' group of ledger origins. Each of the four methods follows the same sequence: show a waiting
' label and pump messages, open a client-side read-only recordset over a UNION query, then call
' PROCEDURE_CALCULA_ESTOQUE once per row with that row's seven columns. They share the caller's
' ADODB connection and the form field Ds_DateFormat, which decides how the ledger date is written
' into each procedure call. Each method opens and closes its own recordset.
Imports System.Data.SqlClient
Imports System.Management
Imports ADODB
Imports nMivorio.Tools.Utils
Imports System.Net.Mail
Imports System.Reflection.Emit
Imports Mivorio.Empresarial.Negocios.Helper
Imports Mivorio.Empresarial.Bibliotecas
Imports Mivorio.Empresarial.Negocios
Imports Mivorio.Empresarial.Bibliotecas.String
Imports ST = Mivorio.Empresarial.Bibliotecas.String
Imports DT = Mivorio.Empresarial.Bibliotecas.Data
Imports Mivorio.Empresarial.Negocios.Entidades
Imports Mivorio.Empresarial.Bibliotecas.Extensions.VBExtensions
Imports Mivorio.Empresarial.Negocios.Entidades.Filters
Imports System.Data.SqlTypes

Partial Public Class frm_Principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handles ledger rows with origin 1, checked against TBL_COMPRAS_NOTAFISCAL_ENTRADA_ITENS and
    ''' their TBL_COMPRAS_NOTAFISCAL_ENTRADA headers joined on CD_ENTRADA. The connection must
    ''' already be open, because it is both the recordset's ActiveConnection and the target of every
    ''' procedure call.
    ''' </summary>
    Private Sub Validar_Notas_Compra_Kardex(ByRef conexaoBanco As ADODB.Connection)

        ' Changing the label and then calling DoEvents lets the form repaint before the blocking
        ' query. DoEvents also lets any other queued UI events run at this point.
        MudarLabeMenu("AGUARDE... PESQUISANDO LANÇAMENTO DE COMPRA EXCLUÍDO/CANCELADO.")
        Application.DoEvents()

        Dim rsVerificacao As New ADODB.Recordset
        Dim Ds_Sql As String = ""
        ' Only the date part of the current time is kept, so the filter starts at midnight today.
        ' Ledger rows from earlier days are never revisited by these methods.
        Dim Dt_Lancamento As Date = Date.Now.Date

        With rsVerificacao
            If .State = ObjectStateEnum.adStateOpen Then .Close()
            .ActiveConnection = conexaoBanco
            ' A client-side cursor makes ADO fetch the whole result and treat it as static. That
            ' is why RecordCount below returns a real count, even though Open asks for a
            ' forward-only cursor.
            .CursorLocation = CursorLocationEnum.adUseClient

            ' The first SELECT catches ledger rows whose CD_ITEM matches no purchase item id. The
            ' second catches rows whose item exists but whose entry header has CD_STATUS other
            ' than 2. UNION drops rows found by both parts, and ORDER BY applies to the combined
            ' result, so procedure calls run by branch, then date, then material. The text from
            ' FormatStandardDateTime is pasted in with no quotes added here, so it must be a
            ' complete SQL literal on its own.
            Ds_Sql = " SELECT CD_EMPRESA, CD_ORIGEM, CD_LANCAMENTO, CD_ITEM, DT_LANCAMENTO, CD_FILIAL, CD_MATERIAL " &
                     "FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE " &
                     "WHERE CD_ORIGEM = 1 " &
                     "AND DT_LANCAMENTO >= " & Funcoes.FormatStandardDateTime(Dt_Lancamento) &
                     " And CD_ITEM Not In (Select CD_ID " &
                     "FROM DBO.TBL_COMPRAS_NOTAFISCAL_ENTRADA_ITENS) " &
                     "UNION " &
                     " Select CD_EMPRESA, CD_ORIGEM, CD_LANCAMENTO, CD_ITEM, DT_LANCAMENTO, CD_FILIAL, CD_MATERIAL " &
                     "FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE " &
                     "WHERE CD_ORIGEM = 1 " &
                     "And DT_LANCAMENTO >= " & Funcoes.FormatStandardDateTime(Dt_Lancamento) &
                     " AND CD_ITEM IN (SELECT CD_ID " &
                     "FROM DBO.TBL_COMPRAS_NOTAFISCAL_ENTRADA_ITENS A " &
                     "INNER JOIN DBO.TBL_COMPRAS_NOTAFISCAL_ENTRADA B " &
                     "ON A.CD_ENTRADA = B.CD_ENTRADA " &
                     "WHERE B.CD_STATUS <> 2) " &
                     " ORDER BY CD_FILIAL, DT_LANCAMENTO, CD_MATERIAL "

            ' The connection argument is left empty, so the ActiveConnection set above is used.
            .Open(Ds_Sql, , CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
            Ds_Sql = String.Empty
            ' When nothing matches, the loop is skipped and no stock is recalculated, but the
            ' recordset is still closed below.
            If .RecordCount > 0 Then
                .MoveFirst()
                Do While Not .EOF
                    MudarLabeMenu("ATUALIZANDO LANÇAMENTO DE COMPRA EXCLUÍDO/CANCELADO.")
                    Application.DoEvents()

                    ' Ds_DateFormat is a form field that is read here but never set in this file.
                    ' The value "dmy" sends day-month-year text and any other value sends
                    ' year-month-day. For example, day 7 of month 2 goes out as '07-02-' followed
                    ' by the year in the first case, and as the year followed by '-02-07' in the
                    ' second.
                    If Ds_DateFormat = "dmy" Then
                        conexaoBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " _
                                             & rsVerificacao.Fields("CD_EMPRESA").Value & " , " _
                                             & rsVerificacao.Fields("CD_ORIGEM").Value & ", " _
                                             & rsVerificacao.Fields("CD_LANCAMENTO").Value & ", " _
                                             & rsVerificacao.Fields("CD_ITEM").Value & ",  '" _
                                             & Format(rsVerificacao.Fields("DT_LANCAMENTO").Value, "dd-MM-yyyy") & "' , " _
                                             & rsVerificacao.Fields("CD_FILIAL").Value & ", " _
                                             & rsVerificacao.Fields("CD_MATERIAL").Value)
                    Else
                        ' The arguments are the same seven in the same order: company, origin,
                        ' entry, item, quoted date, branch and material. Only the date is quoted;
                        ' the other field values are concatenated as they come from the recordset,
                        ' so they must already be valid numeric SQL text. Each row is a separate
                        ' Execute call, and no transaction is opened here.
                        conexaoBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " _
                                             & rsVerificacao.Fields("CD_EMPRESA").Value & " , " _
                                             & rsVerificacao.Fields("CD_ORIGEM").Value & ", " _
                                             & rsVerificacao.Fields("CD_LANCAMENTO").Value & ", " _
                                             & rsVerificacao.Fields("CD_ITEM").Value & ",  '" _
                                             & Format(rsVerificacao.Fields("DT_LANCAMENTO").Value, "yyyy-MM-dd") & "' , " _
                                             & rsVerificacao.Fields("CD_FILIAL").Value & ", " _
                                             & rsVerificacao.Fields("CD_MATERIAL").Value)
                    End If
                    ' Advancing after the Execute is what ends the loop. Without it, the procedure
                    ' would run again and again for the same row.
                    .MoveNext()
                Loop
            End If

            ' Closing frees the fetched rows, and clearing the variable drops this method's
            ' reference to the recordset.
            .Close()
            rsVerificacao = Nothing
        End With
    End Sub

    ''' <summary>
    ''' Same flow as the purchase check, but for ledger rows with origin 41. These are matched
    ''' against TBL_NOTAS_FATURAMENTO_ITENS and their TBL_NOTAS_FATURAMENTO headers.
    ''' </summary>
    Private Sub Validar_Notas_Nota_Faturamento(ByRef conexaoBanco As ADODB.Connection)

        MudarLabeMenu("AGUARDE... PESQUISANDO LANÇAMENTO DE FATURAMENTO EXCLUÍDO/CANCELADO.")
        Application.DoEvents()

        Dim rsVerificacao As New ADODB.Recordset
        Dim Ds_Sql As String = ""
        Dim Dt_Lancamento As Date = Date.Now.Date

        With rsVerificacao
            If .State = ObjectStateEnum.adStateOpen Then .Close()
            .ActiveConnection = conexaoBanco
            .CursorLocation = CursorLocationEnum.adUseClient

            ' Here items are joined to headers on CD_LANCAMENTO rather than an entry id. The
            ' status filter, the UNION and the ordering work as in the purchase query.
            Ds_Sql = " SELECT CD_EMPRESA, CD_ORIGEM, CD_LANCAMENTO, CD_ITEM, DT_LANCAMENTO, CD_FILIAL, CD_MATERIAL " &
                     "FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE " &
                     "WHERE CD_ORIGEM = 41 " &
                     "AND DT_LANCAMENTO >= " & Funcoes.FormatStandardDateTime(Dt_Lancamento) &
                     " AND CD_ITEM NOT IN (SELECT CD_ID " &
                     "FROM DBO.TBL_NOTAS_FATURAMENTO_ITENS) " &
                     "UNION " &
                     " SELECT CD_EMPRESA, CD_ORIGEM, CD_LANCAMENTO, CD_ITEM, DT_LANCAMENTO, CD_FILIAL, CD_MATERIAL " &
                     "FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE " &
                     "WHERE CD_ORIGEM = 41 " &
                     "AND DT_LANCAMENTO >= " & Funcoes.FormatStandardDateTime(Dt_Lancamento) &
                     " AND CD_ITEM IN (SELECT CD_ID " &
                     "FROM DBO.TBL_NOTAS_FATURAMENTO_ITENS A " &
                     "INNER JOIN DBO.TBL_NOTAS_FATURAMENTO B " &
                     "ON A.CD_LANCAMENTO = B.CD_LANCAMENTO " &
                     "WHERE B.CD_STATUS <> 2) " &
                     " ORDER BY CD_FILIAL, DT_LANCAMENTO, CD_MATERIAL "

            ' The whole result is read before the first procedure call. Ledger changes made by the
            ' procedure during the loop therefore do not change the set of rows being walked.
            .Open(Ds_Sql, , CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
            Ds_Sql = String.Empty
            If .RecordCount > 0 Then
                .MoveFirst()
                Do While Not .EOF
                    MudarLabeMenu("ATUALIZANDO LANÇAMENTO DE COMPRA EXCLUÍDO/CANCELADO.")
                    Application.DoEvents()

                    ' The date switch works as in the purchase method: "dmy" gives dd-MM-yyyy and
                    ' anything else gives yyyy-MM-dd. In both cases the procedure receives the
                    ' date as a quoted string.
                    If Ds_DateFormat = "dmy" Then
                        conexaoBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " _
                                             & rsVerificacao.Fields("CD_EMPRESA").Value & " , " _
                                             & rsVerificacao.Fields("CD_ORIGEM").Value & ", " _
                                             & rsVerificacao.Fields("CD_LANCAMENTO").Value & ", " _
                                             & rsVerificacao.Fields("CD_ITEM").Value & ",  '" _
                                             & Format(rsVerificacao.Fields("DT_LANCAMENTO").Value, "dd-MM-yyyy") & "' , " _
                                             & rsVerificacao.Fields("CD_FILIAL").Value & ", " _
                                             & rsVerificacao.Fields("CD_MATERIAL").Value)
                    Else
                        conexaoBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " _
                                             & rsVerificacao.Fields("CD_EMPRESA").Value & " , " _
                                             & rsVerificacao.Fields("CD_ORIGEM").Value & ", " _
                                             & rsVerificacao.Fields("CD_LANCAMENTO").Value & ", " _
                                             & rsVerificacao.Fields("CD_ITEM").Value & ",  '" _
                                             & Format(rsVerificacao.Fields("DT_LANCAMENTO").Value, "yyyy-MM-dd") & "' , " _
                                             & rsVerificacao.Fields("CD_FILIAL").Value & ", " _
                                             & rsVerificacao.Fields("CD_MATERIAL").Value)
                    End If

                    ' Each faturamento ledger row gets exactly one recalculation call before the
                    ' cursor moves on.
                    .MoveNext()
                Loop
            End If

            .Close()
            rsVerificacao = Nothing
        End With
    End Sub

    ''' <summary>
    ''' Covers two origins at once, 2 and 43. Both are checked against TBL_NOTAS_EMITIDAS_ITENS and
    ''' their TBL_NOTAS_EMITIDAS headers joined on CD_NOTA.
    ''' </summary>
    Private Sub Validar_Notas_Outras_Notas(ByRef conexaoBanco As ADODB.Connection)

        MudarLabeMenu("AGUARDE... PESQUISANDO LANÇAMENTO DE OUTRAS NOTAS EXCLUÍDO/CANCELADO.")
        Application.DoEvents()

        Dim rsVerificacao As New ADODB.Recordset
        Dim Ds_Sql As String = ""
        Dim Dt_Lancamento As Date = Date.Now.Date

        With rsVerificacao
            If .State = ObjectStateEnum.adStateOpen Then .Close()
            .ActiveConnection = conexaoBanco
            .CursorLocation = CursorLocationEnum.adUseClient

            ' The OR is wrapped in parentheses so the date and item conditions apply to both
            ' origins. Without them, AND binds first, and every origin-2 row would match
            ' regardless of its date or item.
            Ds_Sql = " SELECT CD_EMPRESA, CD_ORIGEM, CD_LANCAMENTO, CD_ITEM, DT_LANCAMENTO, CD_FILIAL, CD_MATERIAL " &
                     "FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE " &
                     "WHERE (CD_ORIGEM = 2 OR CD_ORIGEM = 43) " &
                     "AND DT_LANCAMENTO >= " & Funcoes.FormatStandardDateTime(Dt_Lancamento) &
                     " AND CD_ITEM NOT IN (SELECT CD_ID " &
                     "FROM DBO.TBL_NOTAS_EMITIDAS_ITENS) " &
                     "UNION " &
                     " SELECT CD_EMPRESA, CD_ORIGEM, CD_LANCAMENTO, CD_ITEM, DT_LANCAMENTO, CD_FILIAL, CD_MATERIAL " &
                     "FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE " &
                     "WHERE (CD_ORIGEM = 2 OR CD_ORIGEM = 43) " &
                     "AND DT_LANCAMENTO >= " & Funcoes.FormatStandardDateTime(Dt_Lancamento) &
                     " AND CD_ITEM IN (SELECT CD_ID " &
                     "FROM DBO.TBL_NOTAS_EMITIDAS_ITENS A " &
                     "INNER JOIN DBO.TBL_NOTAS_EMITIDAS B " &
                     "ON A.CD_NOTA = B.CD_NOTA " &
                     "WHERE B.CD_STATUS <> 2) " &
                     " ORDER BY CD_FILIAL, DT_LANCAMENTO, CD_MATERIAL "

            ' Rows of both origins come back in one ordered list, so calls for origins 2 and 43
            ' are interleaved by branch, date and material rather than grouped by origin.
            .Open(Ds_Sql, , CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
            Ds_Sql = String.Empty
            If .RecordCount > 0 Then
                .MoveFirst()
                Do While Not .EOF
                    MudarLabeMenu("ATUALIZANDO LANÇAMENTO DE COMPRA EXCLUÍDO/CANCELADO.")
                    Application.DoEvents()

                    ' The origin passed to the procedure is read from each row. A row with origin
                    ' 43 is therefore recalculated as 43, even though it shares a query with
                    ' origin 2.
                    If Ds_DateFormat = "dmy" Then
                        conexaoBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " _
                                             & rsVerificacao.Fields("CD_EMPRESA").Value & " , " _
                                             & rsVerificacao.Fields("CD_ORIGEM").Value & ", " _
                                             & rsVerificacao.Fields("CD_LANCAMENTO").Value & ", " _
                                             & rsVerificacao.Fields("CD_ITEM").Value & ",  '" _
                                             & Format(rsVerificacao.Fields("DT_LANCAMENTO").Value, "dd-MM-yyyy") & "' , " _
                                             & rsVerificacao.Fields("CD_FILIAL").Value & ", " _
                                             & rsVerificacao.Fields("CD_MATERIAL").Value)
                    Else
                        conexaoBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " _
                                             & rsVerificacao.Fields("CD_EMPRESA").Value & " , " _
                                             & rsVerificacao.Fields("CD_ORIGEM").Value & ", " _
                                             & rsVerificacao.Fields("CD_LANCAMENTO").Value & ", " _
                                             & rsVerificacao.Fields("CD_ITEM").Value & ",  '" _
                                             & Format(rsVerificacao.Fields("DT_LANCAMENTO").Value, "yyyy-MM-dd") & "' , " _
                                             & rsVerificacao.Fields("CD_FILIAL").Value & ", " _
                                             & rsVerificacao.Fields("CD_MATERIAL").Value)
                    End If

                    .MoveNext()
                Loop
            End If

            .Close()
            rsVerificacao = Nothing
        End With
    End Sub

    ''' <summary>
    ''' Same flow for ledger rows with origin 44, matched against TBL_PDV_ITENS and their TBL_PDV
    ''' headers joined on CD_PDV.
    ''' </summary>
    Private Sub Validar_PDV(ByRef conexaoBanco As ADODB.Connection)

        MudarLabeMenu("AGUARDE... PESQUISANDO LANÇAMENTO DE OUTRAS NOTAS EXCLUÍDO/CANCELADO.")
        Application.DoEvents()

        Dim rsVerificacao As New ADODB.Recordset
        Dim Ds_Sql As String = ""
        Dim Dt_Lancamento As Date = Date.Now.Date

        With rsVerificacao
            If .State = ObjectStateEnum.adStateOpen Then .Close()
            .ActiveConnection = conexaoBanco
            .CursorLocation = CursorLocationEnum.adUseClient

            ' A PDV item id that is missing from TBL_PDV_ITENS puts its ledger row in the first
            ' half. An id whose only headers have CD_STATUS 2 fails both halves, so those rows are
            ' the only recent origin-44 rows left untouched.
            Ds_Sql = " SELECT CD_EMPRESA, CD_ORIGEM, CD_LANCAMENTO, CD_ITEM, DT_LANCAMENTO, CD_FILIAL, CD_MATERIAL " &
                     "FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE " &
                     "WHERE (CD_ORIGEM = 44) " &
                     "AND DT_LANCAMENTO >= " & Funcoes.FormatStandardDateTime(Dt_Lancamento) &
                     " AND CD_ITEM NOT IN (SELECT CD_ID " &
                     "FROM DBO.TBL_PDV_ITENS) " &
                     "UNION " &
                     " SELECT CD_EMPRESA, CD_ORIGEM, CD_LANCAMENTO, CD_ITEM, DT_LANCAMENTO, CD_FILIAL, CD_MATERIAL " &
                     "FROM DBO.TBL_MATERIAIS_KARDEX_ESTOQUE " &
                     "WHERE (CD_ORIGEM = 44) " &
                     "AND DT_LANCAMENTO >= " & Funcoes.FormatStandardDateTime(Dt_Lancamento) &
                     " AND CD_ITEM IN (SELECT CD_ID " &
                     "FROM DBO.TBL_PDV_ITENS A " &
                     "INNER JOIN DBO.TBL_PDV B " &
                     "ON A.CD_PDV = B.CD_PDV " &
                     "WHERE B.CD_STATUS <> 2) " &
                     " ORDER BY CD_FILIAL, DT_LANCAMENTO, CD_MATERIAL "

            ' IN over the joined subquery only tests membership. An item matched by several header
            ' rows still yields each of its ledger rows once.
            .Open(Ds_Sql, , CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
            Ds_Sql = String.Empty
            If .RecordCount > 0 Then
                .MoveFirst()
                Do While Not .EOF
                    MudarLabeMenu("ATUALIZANDO LANÇAMENTO DE COMPRA EXCLUÍDO/CANCELADO.")
                    Application.DoEvents()

                    ' The branch and material go last in the call, in the same order the query
                    ' uses for sorting.
                    If Ds_DateFormat = "dmy" Then
                        conexaoBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " _
                                             & rsVerificacao.Fields("CD_EMPRESA").Value & " , " _
                                             & rsVerificacao.Fields("CD_ORIGEM").Value & ", " _
                                             & rsVerificacao.Fields("CD_LANCAMENTO").Value & ", " _
                                             & rsVerificacao.Fields("CD_ITEM").Value & ",  '" _
                                             & Format(rsVerificacao.Fields("DT_LANCAMENTO").Value, "dd-MM-yyyy") & "' , " _
                                             & rsVerificacao.Fields("CD_FILIAL").Value & ", " _
                                             & rsVerificacao.Fields("CD_MATERIAL").Value)
                    Else
                        conexaoBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " _
                                             & rsVerificacao.Fields("CD_EMPRESA").Value & " , " _
                                             & rsVerificacao.Fields("CD_ORIGEM").Value & ", " _
                                             & rsVerificacao.Fields("CD_LANCAMENTO").Value & ", " _
                                             & rsVerificacao.Fields("CD_ITEM").Value & ",  '" _
                                             & Format(rsVerificacao.Fields("DT_LANCAMENTO").Value, "yyyy-MM-dd") & "' , " _
                                             & rsVerificacao.Fields("CD_FILIAL").Value & ", " _
                                             & rsVerificacao.Fields("CD_MATERIAL").Value)
                    End If

                    .MoveNext()
                Loop
            End If

            ' If Open or any Execute throws, the exception goes to the caller and this Close is
            ' not reached.
            .Close()
            rsVerificacao = Nothing
        End With
    End Sub

End Class
