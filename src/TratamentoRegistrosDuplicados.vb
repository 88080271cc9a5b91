' Runs a cleanup of TBL_MATERIAIS_KARDEX_ESTOQUE on a background task. Tratar starts a new task
' only when none exists or the previous one has finished, so calls made while one is running are
' ignored; the task executes a single DELETE through ConexaoBd.CnBanco and logs any error instead
' of throwing.
Imports System.Text
Imports ADODB
Imports Mivorio.Empresarial.IntegracaoTributario

Public Class TratamentoRegistrosDuplicados
    Private _processo As Task
    Private _labelStatus As TextBox

    Private Sub RemoverRegistrosDuplicados()
        Try
            Dim SQL As New StringBuilder
            SQL.AppendLine("DELETE FROM TBL_MATERIAIS_KARDEX_ESTOQUE")
            ' Only rows that share CD_ORIGEM, CD_LANCAMENTO, CD_ITEM, CD_FILIAL and CD_EMPRESA
            ' with another row qualify; grouping by CD_LANCAMENTO keeps one highest CD_ID per
            ' value, so one pass deletes one row per CD_LANCAMENTO, e.g. three copies leave two.
            SQL.AppendLine("WHERE CD_ID IN( SELECT MAX(KARDEX.CD_ID) ")
            SQL.AppendLine("                FROM TBL_MATERIAIS_KARDEX_ESTOQUE KARDEX ")
            SQL.AppendLine("                WHERE(SELECT COUNT(CD_LANCAMENTO) ")
            SQL.AppendLine("                      FROM TBL_MATERIAIS_KARDEX_ESTOQUE ESTOQUE ")
            SQL.AppendLine("                      WHERE ESTOQUE.CD_ORIGEM = KARDEX.CD_ORIGEM AND ESTOQUE.CD_LANCAMENTO = KARDEX.CD_LANCAMENTO AND ")
            SQL.AppendLine("                            ESTOQUE.CD_ITEM = KARDEX.CD_ITEM AND ESTOQUE.CD_FILIAL = KARDEX.CD_FILIAL AND ESTOQUE.CD_EMPRESA = KARDEX.CD_EMPRESA) > 1 ")
            SQL.AppendLine("                GROUP BY CD_LANCAMENTO)")

            ConexaoBd.CnBanco.Execute(SQL.ToString)
        Catch ex As Exception
            Log.GravarLog(String.Format("[SERVER APP(REMOCAO DE REGISTROS DUPLIVADO)] Erro: {0}", ex.Message))
        End Try
    End Sub

    Public Sub Tratar(ByRef labelStatus As TextBox)
        If _processo Is Nothing OrElse _processo.IsCompleted = True Then
            _labelStatus = labelStatus

            _processo = New Task(Sub()
                                     RemoverRegistrosDuplicados()
                                 End Sub)

            _processo.Start()
        End If
    End Sub
End Class
