' Holds two maintenance routines of the main form. One repairs kardex cost rows that have no
' counter and no pending queue entry. It picks one such row, reruns the stock calculation
' procedure for it, audits the product's earlier entries, and closes any matching unprocessed
' queue rows. The other ends the whole application when the stored system settings ask for it.
Imports System.Runtime.InteropServices
Imports System.Text
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports nMivorio.ServicosBancarios.Negocios.Enums
Imports nMivorio.Tools.Util
Imports Mivorio.Empresarial
Imports Mivorio.Empresarial.DBO
Imports Mivorio.Empresarial.IntegracaoTributario.Integragao
Imports Mivorio.Empresarial.Negocios.Exports
Imports Mivorio.Empresarial.Negocios.Features.Apontamentos
Imports Mivorio.Empresarial.Negocios.Features.Cadastros
Imports Mivorio.Empresarial.Negocios.Features.Envio.CnabUnicre.NetFeature
Imports Mivorio.Empresarial.Negocios.Features.Financeiro
Imports Mivorio.Empresarial.Negocios.Features.Tributario
Imports Mivorio.Empresarial.Negocios.Features.Tributario.nMivorio
Imports Mivorio.Empresarial.Negocios.Utilities
Imports Mivorio.Empresarial.Repositorio.Padroes
Imports Mivorio.Empresarial.Utilitarios
Imports Mivorio.MercosMobile
Imports Mivorio.MercosMobile.Enum

Partial Public Class frm_Principal
    Inherits Form

    ''' <summary>
    ''' Takes the connection ByRef but only reads it, and every query and command runs on it.
    ''' Progress shows on the menu and process labels, with DoEvents after each update so the form
    ''' repaints during the blocking database calls. Any exception is passed to Trata_Erros and
    ''' written to the log, then swallowed, so the caller carries on.
    ''' </summary>
    Private Sub VerificarNulosKardex(ByRef conexaoBanco As Connection)
        Try
            Dim sql As StringBuilder = New StringBuilder()
            Dim itens As Recordset = New Recordset()
            Dim filas As Recordset = New Recordset()
            Me.MudarLabeMenu("AGUARDE... AUDITORIA.")
            Application.DoEvents()
            ' The recordset is closed first because ADO rejects setting ActiveConnection on an
            ' open recordset.
            If itens.State = ObjectStateEnum.adStateOpen Then
                itens.Close()
            End If

            itens.ActiveConnection = conexaoBanco
            ' A client-side cursor makes RecordCount report the real row count. A server-side
            ' forward-only cursor returns -1, and the check below would then skip the row.
            itens.CursorLocation = CursorLocationEnum.adUseClient
            ' TOP 1 means at most one row is repaired per call: the earliest by material, launch
            ' date and time. The NOT IN subquery drops rows whose material has a pending queue
            ' entry (X_OK = 0, no processing date) for the same launch, item and origin.
            sql.Append("SELECT TOP 1  * FROM DBO.TBL_MATERIAIS_KARDEX_CUSTO with (nolock) WHERE TBL_MATERIAIS_KARDEX_CUSTO.CD_CONTADOR IS NULL AND TBL_MATERIAIS_KARDEX_CUSTO.CD_MATERIAL NOT IN( ")
            sql.Append("SELECT TBL_MATERIAIS_ESTOQUE_FILA.CD_MATERIAL FROM TBL_MATERIAIS_ESTOQUE_FILA with (nolock) WHERE ")
            sql.Append("TBL_MATERIAIS_KARDEX_CUSTO.CD_MATERIAL = TBL_MATERIAIS_ESTOQUE_FILA.CD_MATERIAL ")
            sql.Append("AND TBL_MATERIAIS_KARDEX_CUSTO.CD_LANCAMENTO = TBL_MATERIAIS_ESTOQUE_FILA.CD_LANCAMENTO  ")
            sql.Append("AND TBL_MATERIAIS_KARDEX_CUSTO.CD_ITEM = TBL_MATERIAIS_ESTOQUE_FILA.CD_ID_ITEM_LANCAMENTO ")
            sql.Append("AND TBL_MATERIAIS_KARDEX_CUSTO.CD_ORIGEM = TBL_MATERIAIS_ESTOQUE_FILA.CD_ORIGEM ")
            sql.Append("AND TBL_MATERIAIS_ESTOQUE_FILA.X_OK = 0 AND TBL_MATERIAIS_ESTOQUE_FILA.DT_PROCESSAMENTO IS NULL) ORDER BY CD_MATERIAL, DT_LANCAMENTO, DT_HORA_LCTO")
            itens.Open(sql.ToString())
            ' Emptied so the same builder can hold the queue query later.
            sql.Clear()
            If itens.RecordCount > 0 Then
                itens.MoveFirst()
                ' Because of TOP 1, this loop body runs at most once.
                While Not itens.EOF
                    Me.MudarLabeMenu("ATUALIZANDO NULOS FORA DA FILA (<2015).")
                    Application.DoEvents()
                    ' The date literal follows the server's date order. With "dmy", a launch on 5
                    ' March 2014 is sent as '05-03-2014'; otherwise it is sent as '2014-03-05'.
                    ' Both calls pass the same seven arguments in the same order.
                    If Me.Ds_DateFormat = "dmy" Then
                        conexaoBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " & itens("CD_EMPRESA").Value & " , " & itens("CD_ORIGEM").Value & ", " & itens("CD_LANCAMENTO").Value & ", " & itens("CD_ITEM").Value & ",  '" & Format(itens("DT_LANCAMENTO").Value, "dd-MM-yyyy") & "' , " & itens("CD_FILIAL").Value & ", " & itens("CD_MATERIAL").Value)
                    Else
                        conexaoBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " & itens("CD_EMPRESA").Value & " , " & itens("CD_ORIGEM").Value & ", " & itens("CD_LANCAMENTO").Value & ", " & itens("CD_ITEM").Value & ",  '" & Format(itens("DT_LANCAMENTO").Value, "yyyy-MM-dd") & "' , " & itens("CD_FILIAL").Value & ", " & itens("CD_MATERIAL").Value)
                    End If

                    Me.MudarLabelProcesso("99 - AUDITORIA")
                    Application.DoEvents()
                    Me.Auditoria_Produto_Anteriores(conexaoBanco, CType(itens("CD_MATERIAL").Value, String), CType(itens("CD_FILIAL").Value, Integer))
                    If filas.State = ObjectStateEnum.adStateOpen Then
                        filas.Close()
                    End If

                    filas.ActiveConnection = conexaoBanco
                    filas.CursorLocation = CursorLocationEnum.adUseClient
                    ' Looks for queue rows of this exact entry that still lack a processing date,
                    ' whatever their X_OK value. The subquery above only excluded the ones with
                    ' X_OK = 0.
                    sql.Append(String.Format("SELECT * FROM TBL_MATERIAIS_ESTOQUE_FILA WHERE CD_EMPRESA = {0} AND CD_FILIAL = {1} ", itens("CD_EMPRESA").Value, itens("CD_FILIAL").Value))
                    sql.Append(String.Format("AND CD_MATERIAL = {0} AND CD_ORIGEM = {1} ", itens("CD_MATERIAL").Value, itens("CD_ORIGEM").Value))
                    sql.Append(String.Format("AND CD_LANCAMENTO = {0} AND CD_ID_ITEM_LANCAMENTO = {1} AND DT_PROCESSAMENTO IS NULL", itens("CD_LANCAMENTO").Value, itens("CD_ITEM").Value))
                    filas.Open(sql.ToString())
                    sql.Clear()
                    If filas.RecordCount > 0 Then
                        ' Sets X_OK = 1 and the server's current time on the matching queue rows.
                        ' It uses the same keys and null filter as the lookup, and runs only when
                        ' the lookup found rows.
                        conexaoBanco.Execute(" UPDATE dbo.TBL_MATERIAIS_ESTOQUE_FILA SET X_OK = 1, DT_PROCESSAMENTO = GETDATE() WHERE  CD_EMPRESA = " & itens("CD_EMPRESA").Value & " AND CD_FILIAL = " & itens("CD_FILIAL").Value & " AND CD_MATERIAL = " & itens("CD_MATERIAL").Value & " AND CD_ORIGEM = " & itens("CD_ORIGEM").Value & " AND CD_LANCAMENTO = " & itens("CD_LANCAMENTO").Value & " AND CD_ID_ITEM_LANCAMENTO = " & itens("CD_ITEM").Value & " AND DT_PROCESSAMENTO IS NULL")
                    End If

                    filas.Close()
                    Me.MudarLabeMenu("ATUALIZANDO NULOS FORA DA FILA. (<2015) ")
                    Application.DoEvents()
                    itens.MoveNext()
                End While
            End If

            itens.Close()
            itens = Nothing
        Catch ex As Exception
            Procedures.Trata_Erros(ex.Message)
            GravarLog(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the FecharApp flag from the stored system defaults on each call, and does nothing when
    ''' it is False.
    ''' </summary>
    Private Sub VerificarSolicitacaoFechamento()
        If Not (New PadroesRepositorio(RepositorioBaseEmpresarial.ObterInstancia).ObterConfiguracoesPadraoSistema().FecharApp) Then
            Return
        End If

        ' Application.Exit asks the message loops to stop and Close shuts this form. End then
        ' terminates the process at once, so no code after this call in the caller runs.
        Application.[Exit]()
        Me.Close()
        End
    End Sub

End Class
