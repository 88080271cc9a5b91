' Keeps stock movement records in step with their source documents for the main form.
' Verifica_DateFormat reads the session's date format from SQL Server into the shared
' Ds_DateFormat. The two verification routines read that value to decide how Dt_Lancamento is
' written into SQL text, so calling it first decides which branch they take. Verifica_Lancamento
' looks for an entry's source row in a per-origin view and runs PROCEDURE_CALCULA_ESTOQUE when
' none is found. Verifica_Lancamento_Fila queues the entry when it is absent from the stock queue
' table. Both check their codes with Literal_Numerico and log failures to TBL_HISTORICO_ERROS
' instead of rethrowing.
Imports nMivorio.Negocios.SPED
Imports Mivorio.Fiscal.Negocios
Imports Mivorio.Empresarial.Negocios
Imports Mivorio.Components
Imports Mivorio.Empresarial.Repositorios
Imports Mivorio.Fiscal.Repositorios
Imports Mivorio.Financeiro.Repositorios
Imports Mivorio.Bibliotecas.Business_Rules
Imports Mivorio.Empresarial
Imports nMivorio.Negocios.SINTEGRA
Imports nMivorio.Tools.IO.SINTEGRA
Imports Mivorio.Empresarial.Entities
Imports Mivorio.Empresarial.Negocios.XML_Conector
Partial Public Class frm_Principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Checks that a code is a plain number before it is joined into SQL text. Under the invariant
    ''' culture it accepts an optional sign, surrounding blanks and a period as decimal point;
    ''' thousands separators, exponents and empty input throw ArgumentException. The trimmed
    ''' original text is returned, not a reformatted number, so " 44 " becomes "44" while "044"
    ''' stays "044".
    ''' </summary>
    Private Shared Function Literal_Numerico(ByVal Valor As String) As String
        Dim Numero As Decimal
        If Not Decimal.TryParse(Valor, System.Globalization.NumberStyles.Integer Or System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, Numero) Then
            Throw New ArgumentException("Valor numérico inválido: " & Valor)
        End If
        Return Valor.Trim()
    End Function

    ''' <summary>
    ''' Runs DBCC USEROPTIONS, which returns one row per SET option with the columns Set Option and
    ''' Value, and copies the dateformat value, such as dmy or mdy, into Ds_DateFormat. If no row
    ''' matches, Ds_DateFormat keeps its previous value. Errors go to Trata_Erros and GravarLog
    ''' rather than to the caller.
    ''' </summary>
    Private Sub Verifica_DateFormat()

        Dim Cmd As String = String.Empty
        Try

            Dim RsConsulta As ADODB.Recordset = New ADODB.Recordset
            With RsConsulta
                .ActiveConnection = ConexaoBd.CnBanco
                ' A client-side cursor makes RecordCount report the real row count, which the
                ' count checks in this file rely on; a server cursor can report -1 instead.
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient

                Cmd = "dbcc useroptions"

                Call Abrir_RecordSet(System.Reflection.MethodInfo.GetCurrentMethod.Name, Me.Name, 0, RsConsulta, Cmd)

                Cmd = String.Empty

                If .RecordCount > 0 Then

                    .MoveFirst()
                    Do While Not .EOF

                        ' Stops at the first dateformat row. The recordset is closed here because
                        ' Exit Sub skips the close after the loop.
                        If .Fields.Item("Set Option").Value = "dateformat" Then
                            Ds_DateFormat = .Fields.Item("Value").Value
                            .Close()
                            RsConsulta = Nothing
                            Exit Sub
                        End If

                        .MoveNext()

                    Loop

                End If

                .Close()
                RsConsulta = Nothing

            End With


        Catch ex As Exception
            Trata_Erros(ex.Message)
            GravarLog(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether a stock movement still has its source document. The origin code picks the
    ''' view that holds that kind of document, and an empty result triggers
    ''' PROCEDURE_CALCULA_ESTOQUE with all seven arguments. Dt_Lancamento is the only argument not
    ''' passed through Literal_Numerico.
    ''' </summary>
    Private Sub Verifica_Lancamento(ByVal Cd_Empresa As String, ByVal Cd_Origem As String, ByVal Cd_Lancamento As String, ByVal Cd_Item As String, ByVal Dt_Lancamento As String, ByVal Cd_Filial As String, ByVal Cd_Material As String)

        Try

            MudarLabeMenu("AGUARDE... VERIFICANDO LANCAMENTOS CANCELADOS.")
            ' DoEvents lets the form process pending messages so the new label text is drawn
            ' before the query runs.
            Application.DoEvents()

            ' A code that is not a plain number raises ArgumentException here, and the Catch below
            ' logs it, so no query is built from it.
            Cd_Empresa = Literal_Numerico(Cd_Empresa)
            Cd_Origem = Literal_Numerico(Cd_Origem)
            Cd_Lancamento = Literal_Numerico(Cd_Lancamento)
            Cd_Item = Literal_Numerico(Cd_Item)
            Cd_Filial = Literal_Numerico(Cd_Filial)
            Cd_Material = Literal_Numerico(Cd_Material)

            Dim RsExc As New ADODB.Recordset
            Dim Cmd As String = String.Empty

            With RsExc
                If .State = ADODB.ObjectStateEnum.adStateOpen Then
                    .Close()
                End If

                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient

                ' Matching is on the trimmed text, so " 44 " selects the PDV view but "044"
                ' matches no case. An origin not listed leaves Cmd empty when it reaches
                ' Abrir_RecordSet.
                Select Case Cd_Origem

                    Case Is = "1" 'Compras / Notas
                        Cmd = "SELECT CD_ENTRADA FROM dbo.SEL_CALCULA_ESTOQUE_COMPRAS_NOTAFISCAL_ENTRADA " & _
                              "WHERE CD_ENTRADA = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item


                    Case Is = "2" 'Faturar/Venda
                        Cmd = "SELECT CD_NOTA FROM dbo.SEL_CALCULA_ESTOQUE_NOTAS_EMITIDAS_ENTRADAS " & _
                              "WHERE CD_NOTA = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item

                    Case Is = "4" 'Produção 
                        Cmd = "SELECT CD_ENTRADA FROM dbo.SEL_CALCULA_ESTOQUE_ORDEM_PRODUCAO_PRODUTO_PRODUZIDO " & _
                              "WHERE CD_ENTRADA = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item

                    Case Is = "5" 'Produção / Fracionamento
                        Cmd = "SELECT CD_LANCAMENTO FROM dbo.SEL_CALCULA_ESTOQUE_FRACIONAMENTO_PRODUCAO_ENTRADA " & _
                              "WHERE CD_LANCAMENTO = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item

                    Case Is = "50" 'Almoxarifado
                        Cmd = "SELECT CD_LANCAMENTO FROM dbo.SEL_CALCULA_ESTOQUE_REQUISICAO_ENTRADAS " & _
                              "WHERE CD_LANCAMENTO = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item

                    Case Is = "102" 'Almoxarifado
                        Cmd = "SELECT CD_LANCAMENTO FROM dbo.SEL_CALCULA_ESTOQUE_ALMOXARIFADO_TRANSFERENCIAS " & _
                              "WHERE CD_LANCAMENTO = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item

                    Case Is = "41" 'Faturamento
                        Cmd = "SELECT CD_LANCAMENTO FROM dbo.SEL_CALCULA_ESTOQUE_NOTAS_FATURAMENTO " & _
                              "WHERE CD_LANCAMENTO = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item

                    Case Is = "42" 'Requisição
                        Cmd = "SELECT CD_LANCAMENTO FROM dbo.SEL_CALCULA_ESTOQUE_REQUISICAO " & _
                              "WHERE CD_LANCAMENTO = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item

                    Case Is = "43"
                        Cmd = "SELECT CD_NOTA FROM dbo.SEL_CALCULA_ESTOQUE_NOTAS_EMITIDAS_SAIDAS " & _
                              "WHERE CD_NOTA = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item

                    Case Is = "44" 'PDV 
                        Cmd = "SELECT CD_LANCAMENTO FROM dbo.SEL_CALCULA_ESTOQUE_PDV " & _
                              "WHERE CD_LANCAMENTO = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item

                    Case Is = "46"
                        Cmd = "SELECT CD_ENTRADA FROM dbo.SEL_CALCULA_ESTOQUE_ORDEM_PRODUCAO_CONSUMO " & _
                              "WHERE CD_ENTRADA = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item

                    Case Is = "47" 'Produção / Fracionamento
                        Cmd = "SELECT CD_LANCAMENTO FROM dbo.SEL_CALCULA_ESTOQUE_FRACIONAMENTO_PRODUCAO_SAIDA " & _
                              "WHERE CD_LANCAMENTO = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item

                    Case Is = "48" 'Ordem de Serviços
                        Cmd = "SELECT CD_LANCAMENTO FROM dbo.SEL_CALCULA_ESTOQUE_ORDEM_SERVICO_MATERIA_PRIMA " & _
                              "WHERE CD_LANCAMENTO = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item

                    Case Is = "49" 'Nota de Serviços
                        Cmd = "SELECT CD_LANCAMENTO FROM dbo.SEL_CALCULA_ESTOQUE_NOTAS_FATURAMENTO_SERVICOS " & _
                              "WHERE CD_LANCAMENTO = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item

                    ' Adjustments are looked up by CD_AJUSTE alone in the table itself, so Cd_Item
                    ' plays no part in the check for this origin.
                    Case Is = "99" 'Ajuste de Estoques
                        Cmd = "SELECT CD_AJUSTE FROM dbo.TBL_MATERIAIS_AJUSTES_ESTOQUES " & _
                              "WHERE CD_AJUSTE = " & Cd_Lancamento

                    Case Is = "100" 'Contagem de Estoques
                        Cmd = "SELECT CD_LANCAMENTO FROM dbo.SEL_CALCULA_ESTOQUE_MATERIAIS_CONTAGEM_ESTOQUE " & _
                              "WHERE CD_LANCAMENTO = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item

                    ' Origins 101 and 102 query the same transfers view with the same filter.
                    Case Is = "101" 'transferencia entre filiais 
                        Cmd = "SELECT CD_LANCAMENTO FROM dbo.SEL_CALCULA_ESTOQUE_ALMOXARIFADO_TRANSFERENCIAS " & _
                              "WHERE CD_LANCAMENTO = " & Cd_Lancamento & " AND CD_ID = " & Cd_Item

                End Select

                Call Abrir_RecordSet(System.Reflection.MethodInfo.GetCurrentMethod.Name, Me.Name, 0, RsExc, Cmd)

                Cmd = String.Empty

                ' Zero rows means no source row matches this launch and item, so stock is
                ' recalculated for the entry. When the row still exists, nothing is executed.
                If .RecordCount <= 0 Then
                    MudarLabeMenu("ENCONTRADO LANÇAMENTO: " & Cd_Lancamento & " - " & Cd_Origem & ".")
                    System.Windows.Forms.Application.DoEvents()
                    ' In a dmy session the date is re-parsed by CDate with the application's
                    ' culture and rewritten as two-digit day, two-digit month and four-digit year
                    ' joined by hyphens. Otherwise the caller's text is sent as given, with each
                    ' single quote doubled so it stays inside the string literal.
                    If Ds_DateFormat = "dmy" Then
                        CnBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " & Cd_Empresa & ", " & Cd_Origem & ", " & Cd_Lancamento & ", " & Cd_Item & ", '" & Format(CDate(Dt_Lancamento), "dd-MM-yyyy") & "', " & Cd_Filial & ", " & Cd_Material)
                    Else
                        CnBanco.Execute("EXEC PROCEDURE_CALCULA_ESTOQUE " & Cd_Empresa & ", " & Cd_Origem & ", " & Cd_Lancamento & ", " & Cd_Item & ", '" & Replace(Dt_Lancamento, "'", "''") & "', " & Cd_Filial & ", " & Cd_Material)
                    End If
                End If

                .Close()

            End With


        Catch ex As Exception
            ' Apostrophes are removed from the message so it fits inside the quoted literal.
            ' GetCurrentMethod yields this method's name, which identifies the routine in the log.
            ' If this INSERT itself fails, the exception leaves the method.
            CnBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Estoque', '" & Replace(ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodInfo.GetCurrentMethod.Name & "','')")
            MudarLabeMenu("Ocorreu Erro. Verifique o Tabela de Log. " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Makes sure a stock movement has a row in TBL_MATERIAIS_ESTOQUE_FILA and inserts one when
    ''' none is found. It uses the same code checks and error logging as Verifica_Lancamento.
    ''' </summary>
    Private Sub Verifica_Lancamento_Fila(ByVal Cd_Empresa As String, ByVal Cd_Origem As String, ByVal Cd_Lancamento As String, ByVal Cd_Item As String, ByVal Dt_Lancamento As String, ByVal Cd_Filial As String, ByVal Cd_Material As String)

        Try

            MudarLabeMenu("AGUARDE... VERIFICANDO LANCAMENTOS DA FILA.")
            Application.DoEvents()

            Cd_Empresa = Literal_Numerico(Cd_Empresa)
            Cd_Origem = Literal_Numerico(Cd_Origem)
            Cd_Lancamento = Literal_Numerico(Cd_Lancamento)
            Cd_Item = Literal_Numerico(Cd_Item)
            Cd_Filial = Literal_Numerico(Cd_Filial)
            Cd_Material = Literal_Numerico(Cd_Material)

            Dim RsExc As New ADODB.Recordset
            Dim Cmd As String = String.Empty

            With RsExc
                If .State = ADODB.ObjectStateEnum.adStateOpen Then
                    .Close()
                End If

                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient

                ' The lookup uses origin, launch, item and material only. A queued row from any
                ' company or branch with those four values counts as already present.
                Cmd = "SELECT CD_LANCAMENTO FROM DBO.TBL_MATERIAIS_ESTOQUE_FILA " & _
                      "WHERE CD_ORIGEM = " & Cd_Origem & " AND CD_LANCAMENTO = " & Cd_Lancamento & _
                      " AND CD_ID_ITEM_LANCAMENTO =  " & Cd_Item & " AND CD_MATERIAL =  " & Cd_Material

                Call Abrir_RecordSet(System.Reflection.MethodInfo.GetCurrentMethod.Name, Me.Name, 0, RsExc, Cmd)

                Cmd = String.Empty

                If .RecordCount <= 0 Then
                    MudarLabeMenu("AJUSTANDO LANÇAMENTO NA FILA LANÇAMENTO: " & Cd_Lancamento & " - " & Cd_Origem & ".")
                    System.Windows.Forms.Application.DoEvents()
                    If Ds_DateFormat = "dmy" Then
                        ' The date is normalized once here and reused for three columns of the
                        ' insert.
                        Dt_Lancamento = Format(CDate(Dt_Lancamento), "dd-MM-yyyy")
                    End If
                    ' Quotes are doubled in both branches. After the dmy formatting the text holds
                    ' none, so the step only changes caller-supplied text.
                    Dt_Lancamento = Replace(Dt_Lancamento, "'", "''")
                    ' DT_CADASTRO takes the server clock through GETDATE(). DT_MOVKARDEX,
                    ' DT_HORA_LCTO and DT_PROCESSAMENTO all receive the same launch date string,
                    ' and X_OK is set to 1.
                    CnBanco.Execute("INSERT INTO DBO.TBL_MATERIAIS_ESTOQUE_FILA (CD_EMPRESA , CD_FILIAL, CD_ORIGEM, CD_LANCAMENTO, " & _
                                    " CD_ID_ITEM_LANCAMENTO, CD_MATERIAL,DT_CADASTRO, DT_MOVKARDEX, " & _
                                    "           DT_HORA_LCTO, X_OK, DT_PROCESSAMENTO) VALUES(" & Cd_Empresa & "," & Cd_Filial & ", " & Cd_Origem & ", " & Cd_Lancamento & "," & Cd_Item & ", " & _
                                    Cd_Material & " , GETDATE(), '" & Dt_Lancamento & "'  ,'" & Dt_Lancamento & "', 1,'" & Dt_Lancamento & "'  )")
                End If

                .Close()

            End With


        Catch ex As Exception
            ' Logged the same way as in Verifica_Lancamento, tagged with this method's name.
            CnBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Estoque', '" & Replace(ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodInfo.GetCurrentMethod.Name & "','')")
            MudarLabeMenu("Ocorreu Erro. Verifique o Tabela de Log. " & ex.Message)
        End Try

    End Sub

End Class
