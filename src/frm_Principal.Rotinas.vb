' Reads a company's stored module settings into the form, counts connected client programs, and
' writes log and stock-audit rows. Get_Personalizacao resets every module combo box to index 0,
' then, if a matching row exists, turns each stored flag into index 1 where it reads "True" and
' fills the cash-register count and the licence id fields. Get_Usuarios_Logados fills per-program
' counters from the server's process list. Both report progress through MudarLabeMenu and, on
' failure, show the message and hand it to GravarLog. Salva_Material_Estoque_Auditado copies the
' latest matching cost and stock balances into an audit table and records its own errors in
' TBL_HISTORICO_ERROS.
Imports System.Text
Imports Mivorio.Empresarial.DBO

Partial Public Class frm_Principal
    Inherits System.Windows.Forms.Form


#Region "Rotinas"
    ''' <summary>
    ''' Nr_CNPJ_Empresa must arrive in plain form; it is run through clsCrypto here and compared
    ''' against the stored column.
    ''' </summary>
    Private Sub Get_Personalizacao(ByVal Nr_CNPJ_Empresa As String)
        Try
            ' DoEvents lets the label repaint before the blocking query runs on the UI thread.
            MudarLabeMenu("Aguarde... Verificando Personalização.")
            Application.DoEvents()

            ' Every combo is reset first, so a company with no matching row, or one whose flags
            ' are null, shows index 0 for all modules.
            Me.cmb_Agricola.SelectedIndex = 0
            Me.cmb_Armazena_XML.SelectedIndex = 0
            Me.cmb_Compras.SelectedIndex = 0
            Me.cmb_Cte.SelectedIndex = 0
            Me.cmb_Estoque.SelectedIndex = 0
            Me.cmb_Exportar.SelectedIndex = 0
            Me.cmb_Faturamento.SelectedIndex = 0
            Me.cmb_Financeiro.SelectedIndex = 0
            Me.cmb_Nfe.SelectedIndex = 0
            Me.cmb_NFSE.SelectedIndex = 0
            Me.cmb_Pdv.SelectedIndex = 0
            Me.cmb_Sped.SelectedIndex = 0
            Me.cmb_Pedidos_WEB.SelectedIndex = 0
            Me.cmb_DDA.SelectedIndex = 0
            Me.cmb_PDVStandalone.SelectedIndex = 0

            Me.txt_QtdCaixas.Text = 0

            Dim Cl_Crypto As New Cryptografia

            ' The parameter is overwritten with the clsCrypto(…, True) form because NR_CNPJCPF is
            ' matched in that form in the query below.
            Nr_CNPJ_Empresa = Cl_Crypto.clsCrypto(Nr_CNPJ_Empresa, True)

            Dim Tb_Personalizacao As New ADODB.RecordsetClass
            Dim Ds_Sql As String = ""

            With Tb_Personalizacao
                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' The inner join means a settings row counts only when TBL_EMPRESAS has the same
                ' NR_CNPJCPF. Quotes are doubled so the value stays inside its string literal.
                Ds_Sql = "SELECT DBO.TBL_CONFIGURACOES_PERSONALIZACAO.*," & _
                         "DBO.TBL_EMPRESAS.NR_CNPJCPF AS NR_CNPJCPF_EMPRESA " & _
                         "FROM DBO.TBL_CONFIGURACOES_PERSONALIZACAO INNER JOIN DBO.TBL_EMPRESAS " & _
                         "ON DBO.TBL_CONFIGURACOES_PERSONALIZACAO.NR_CNPJCPF = DBO.TBL_EMPRESAS.NR_CNPJCPF " & _
                         "WHERE (dbo.TBL_CONFIGURACOES_PERSONALIZACAO.NR_CNPJCPF = '" & Replace(Nr_CNPJ_Empresa, "'", "''") & "')"
                ' A client-side cursor is set above, so RecordCount below gives a real count
                ' rather than -1.
                .Open(Ds_Sql, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)

                Ds_Sql = String.Empty

                ' Only the current (first) row is read. If several rows match, the others are
                ' ignored.
                If .RecordCount > 0 Then
                    Dim Tp_Pdv As String = ""
                    Dim Tp_Faturamento As String = ""
                    Dim Tp_Financeiro As String = ""
                    Dim Tp_CRM As String = ""
                    Dim Tp_Estoque As String = ""
                    Dim Tp_Compras As String = ""
                    Dim Tp_Nfe As String = ""
                    Dim Tp_Agricola As String = ""
                    Dim Tp_Exportar As String = ""
                    Dim Tp_Nfse As String = ""
                    Dim Tp_Sped As String = ""
                    Dim Tp_Pedido_WEB As String = ""
                    Dim Tp_CTE As String = ""
                    Dim Tp_ARMAZENA_XML As String = ""
                    Dim Tp_EMPRESA As String = ""
                    Dim Tp_DDA As String = ""
                    Dim Tp_PDV_STANDALONE As String = ""
                    Dim QtdCaixas As String = ""

                    ' The licence row's id and the installation's id, kept as stored, for the BI
                    ' connector's tick.
                    CodigoIdLicenca = .Fields("CD_ID").Value
                    ' Appending "" turns a null column into an empty string instead of a DBNull
                    ' value.
                    Nr_Id_Mivorio = .Fields("CD_ID_MIVORIO").Value & ""

                    If Not IsDBNull(.Fields("X_PDV").Value) Then
                        ' Each flag is passed back through clsCrypto with False, and only its last
                        ' four characters are kept. The tests below compare against "True", so a
                        ' value ending in "True" switches the module on, and any other ending
                        ' leaves it at index 0. A null column is set to "False", which also leaves
                        ' it off.
                        Tp_Pdv = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_PDV").Value, False), 4)
                    Else
                        Tp_Pdv = "False"
                    End If

                    If Not IsDBNull(.Fields("X_FATURAMENTO").Value) Then
                        Tp_Faturamento = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_FATURAMENTO").Value, False), 4)
                    Else
                        Tp_Faturamento = "False"
                    End If

                    If Not IsDBNull(.Fields("X_DDA").Value) Then
                        Tp_DDA = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_DDA").Value, False), 4)
                    Else
                        Tp_DDA = "False"
                    End If

                    If Not IsDBNull(.Fields("X_FINANCEIRO").Value) Then
                        Tp_Financeiro = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_FINANCEIRO").Value, False), 4)
                    Else
                        Tp_Financeiro = "False"
                    End If

                    ' No Else here: a null X_CRM leaves Tp_CRM as an empty string.
                    If Not IsDBNull(.Fields("X_CRM").Value) Then
                        Tp_CRM = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_CRM").Value, False), 4)
                    End If

                    If Not IsDBNull(.Fields("X_ESTOQUE").Value) Then
                        Tp_Estoque = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_ESTOQUE").Value, False), 4)
                    Else
                        Tp_Estoque = "False"
                    End If

                    If Not IsDBNull(.Fields("X_COMPRAS").Value) Then
                        Tp_Compras = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_COMPRAS").Value, False), 4)
                    Else
                        Tp_Compras = "False"
                    End If

                    If Not IsDBNull(.Fields("X_NFE").Value) Then
                        Tp_Nfe = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_NFE").Value, False), 4)
                    Else
                        Tp_Nfe = "False"
                    End If

                    If Not IsDBNull(.Fields("X_AGRICOLA").Value) Then
                        Tp_Agricola = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_AGRICOLA").Value, False), 4)
                    Else
                        Tp_Agricola = "False"
                    End If

                    If Not IsDBNull(.Fields("X_EXPORTAR").Value) Then
                        Tp_Exportar = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_EXPORTAR").Value, False), 4)
                    Else
                        Tp_Exportar = "False"
                    End If

                    If Not IsDBNull(.Fields("X_NFSE").Value) Then
                        Tp_Nfse = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_NFSE").Value, False), 4)
                    Else
                        Tp_Nfse = "False"
                    End If

                    If Not IsDBNull(.Fields("X_SPED").Value) Then
                        Tp_Sped = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_SPED").Value, False), 4)
                    Else
                        Tp_Sped = "False"
                    End If

                    If Not IsDBNull(.Fields("X_PEDIDO_WEB").Value) Then
                        Tp_Pedido_WEB = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_PEDIDO_WEB").Value, False), 4)
                    Else
                        Tp_Pedido_WEB = "False"
                    End If

                    If Not IsDBNull(.Fields("X_CTE").Value) Then
                        Tp_CTE = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_CTE").Value, False), 4)
                    Else
                        Tp_CTE = "False"
                    End If

                    If Not IsDBNull(.Fields("X_WEBSERVICE_PERSONALIZACAO").Value) Then
                        ' Goes to a form-level field, not a local variable, so the value outlives
                        ' this call. It is set to "False" when the column is null.
                        X_WebService_Personalizacao = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_WEBSERVICE_PERSONALIZACAO").Value, False), 4)
                    Else
                        X_WebService_Personalizacao = "False"
                    End If

                    If Not IsDBNull(.Fields("X_ARMAZENA_XML").Value) Then
                        Tp_ARMAZENA_XML = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_ARMAZENA_XML").Value, False), 4)
                    Else
                        Tp_ARMAZENA_XML = "False"
                    End If

                    ' A null CD_TIPO_EMPRESA leaves Tp_EMPRESA empty.
                    If Not IsDBNull(.Fields("CD_TIPO_EMPRESA").Value) Then
                        Tp_EMPRESA = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("CD_TIPO_EMPRESA").Value, False), 4)
                    End If

                    If Not IsDBNull(.Fields("X_PDV_STANDALONE").Value) Then
                        Tp_PDV_STANDALONE = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("X_PDV_STANDALONE").Value, False), 4)
                    Else
                        Tp_PDV_STANDALONE = "False"
                    End If

                    If Not IsDBNull(.Fields("NR_QUANTIDADE_CAIXAS").Value) Then
                        ' Only the last two characters are kept here, not four. A null column
                        ' gives "0", which leads to a count of 0.
                        QtdCaixas = Microsoft.VisualBasic.Right(Cl_Crypto.clsCrypto(.Fields("NR_QUANTIDADE_CAIXAS").Value, False), 2)
                    Else
                        QtdCaixas = 0
                    End If

                    ' Index 1 is chosen only on an exact, case-sensitive match with "True".
                    If Tp_Agricola = "True" Then
                        cmb_Agricola.SelectedIndex = 1
                    End If

                    If Tp_ARMAZENA_XML = "True" Then
                        cmb_Armazena_XML.SelectedIndex = 1
                    End If

                    If Tp_Compras = "True" Then
                        cmb_Compras.SelectedIndex = 1
                    End If

                    If Tp_CTE = "True" Then
                        cmb_Cte.SelectedIndex = 1
                    End If

                    If Tp_Estoque = "True" Then
                        cmb_Estoque.SelectedIndex = 1
                    End If

                    If Tp_Exportar = "True" Then
                        cmb_Exportar.SelectedIndex = 1
                    End If

                    If Tp_Faturamento = "True" Then
                        cmb_Faturamento.SelectedIndex = 1
                    End If

                    If Tp_Financeiro = "True" Then
                        cmb_Financeiro.SelectedIndex = 1
                    End If

                    If Tp_Nfe = "True" Then
                        cmb_Nfe.SelectedIndex = 1
                    End If

                    If Tp_Nfse = "True" Then
                        cmb_NFSE.SelectedIndex = 1
                    End If

                    If Tp_Pdv = "True" Then
                        cmb_Pdv.SelectedIndex = 1
                    End If

                    If Tp_Sped = "True" Then
                        cmb_Sped.SelectedIndex = 1
                    End If

                    If Tp_Pedido_WEB = "True" Then
                        cmb_Pedidos_WEB.SelectedIndex = 1
                    End If

                    If Tp_DDA = "True" Then
                        cmb_DDA.SelectedIndex = 1
                    End If

                    If Tp_PDV_STANDALONE = "True" Then
                        cmb_PDVStandalone.SelectedIndex = 1
                    End If

                    ' A leading "S" means only the second character is used. For example, "S3"
                    ' gives 3, while "12" stays 12. If the text is not numeric, CInt throws; the
                    ' combos set above keep their values, the box stays at 0, and the catch logs
                    ' the error.
                    Me.txt_QtdCaixas.Text = CInt(IIf(Mid(QtdCaixas, 1, 1) = "S", Mid(QtdCaixas, 2, 1), QtdCaixas))


                End If
                ' A State of 1 is adStateOpen, so only an open recordset is closed.
                If .State = 1 Then .Close()
            End With
            Tb_Personalizacao = Nothing

            MudarLabeMenu("Pronto.")
        Catch ex As Exception
            ' Errors are not rethrown. The label shows the message, and GravarLog stores it; if
            ' GravarLog itself throws, that exception leaves this method.
            MudarLabeMenu(ex.Message)
            GravarLog(ex.Message)
        End Try
    End Sub

    Private Sub Get_Usuarios_Logados()
        Try
            ' DoEvents lets the status text appear before the query blocks.
            MudarLabeMenu("Aguarde... Buscando Usuário Logados.")
            Application.DoEvents()

            Dim Rst_Exec As New ADODB.RecordsetClass
            Dim Ds_Sql As String = ""

            With Rst_Exec
                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' Counts distinct host processes per program name among the sessions connected to
                ' the connection's default database. One validation program is left out of the
                ' counts.
                Ds_Sql = "SELECT ISNULL(COUNT(DISTINCT HOSTPROCESS),0) AS TOTAL, PROGRAM_NAME "   +
                         "FROM MASTER.DBO.SYSPROCESSES P " +
                         "JOIN MASTER.DBO.SYSDATABASES  D ON P.DBID = D.DBID " +
                         "WHERE D.NAME = '" & Replace(ConexaoBd.CnBanco.DefaultDatabase, "'", "''") & "' " +
                         "AND PROGRAM_NAME NOT LIKE '%nMivorioPDVPAFValidacoes%' " +
                         "GROUP BY PROGRAM_NAME"
                .Open(Ds_Sql, , ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)

                Ds_Sql = String.Empty

                ' The counters are zeroed only when at least one row comes back. With no rows,
                ' they keep whatever they showed before.
                If .RecordCount > 0 Then

                    Nr_ServerAPP.Text = "0"
                    Nr_PDV.Text = "0"
                    Nr_Empresarial.Text = "0"
                    Nr_CTE.Text = "0"
                    Nr_Cereais.Text = "0"
                    While Not .EOF
                        ' Program names are trimmed before matching. Names not listed are ignored.
                        Select Case Trim(.Fields("PROGRAM_NAME").Value)
                            Case "nServerApp"
                                Nr_ServerAPP.Text = .Fields("TOTAL").Value
                            ' Both executable names write the same counter. If both appear, the
                            ' row read later overwrites the earlier count instead of adding to it.
                            Case "nMivorioEmpresarial_PDV.exe", "prj_PDV.exe"
                                Nr_PDV.Text = .Fields("TOTAL").Value
                            Case "Mivorio Empresarial"
                                Nr_Empresarial.Text = .Fields("TOTAL").Value
                            Case "nMivorioEmpresarialCTE"
                                Nr_CTE.Text = .Fields("TOTAL").Value
                            Case "Mivorio Empresarial Cereais"
                                Nr_Cereais.Text = .Fields("TOTAL").Value
                        End Select

                        .MoveNext()

                    End While
                End If
                ' Close runs without a state check, so it relies on Open having succeeded; if Open
                ' fails, the catch block handles it.
                .Close()

            End With
            Rst_Exec = Nothing
            MudarLabeMenu("Pronto.")

        Catch ex As Exception
            MudarLabeMenu(ex.Message)
            GravarLog(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Writes one TBL_LOG row tagged 'ServerAPP_Licenca' for the current Codigo_Usuario. Single
    ''' quotes in the text are doubled so they stay inside the SQL literal. Nothing here catches
    ''' exceptions, so a failed insert goes to the caller.
    ''' </summary>
    Private Sub GravarLog(ByVal texto As String)
        Dim sql As New StringBuilder
        sql.AppendLine("INSERT INTO TBL_LOG (CD_USUARIO , CD_CHAVE_TABELA , CD_FORMULARIO , DS_FORMULARIO , DS_NOMEFORM , DT_LOG , DS_CAMPO , DS_DADOS_ATUAIS , DS_DADOS_ANTERIORES , DS_TABELA)")
        sql.AppendLine(String.Format("VALUES ({0} ,0 ,0 ,'ServerAPP_Licenca' ,'' ,GETDATE() ,'' ,'{1}' ,'' ,'')", Codigo_Usuario, texto.Replace("'", "''")))
        RepositorioBaseEmpresarial.ObterInstancia.Query(sql.ToString())
    End Sub

    Private Sub IniciarIntegracaoAutomatizada()
        ' The manager is built with 0 and "SERVERAPP" and started at once. This method keeps no
        ' reference to it.
        Dim integracaoAutomatizada = New Mivorio.Empresarial.IntegracaoTributario.GerenciadorIntegracaoAutomatizada(0, "SERVERAPP")
        integracaoAutomatizada.IniciarIntegracao()
    End Sub

    ''' <summary>
    ''' Records one audit row per call, taken from the newest matching cost and stock ledger pair
    ''' for the given company, branch and material.
    ''' </summary>
    Private Sub Salva_Material_Estoque_Auditado(ByVal Cd_Empresa As Long, ByVal Cd_Material As Long, ByVal Cd_Filial As Long)
        Dim TbAuditados As New ADODB.Recordset
        Try
            Dim Ds_Sql As String = String.Empty
            With TbAuditados
                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' Guards against reopening a recordset that is already open.
                If .State = ADODB.ObjectStateEnum.adStateOpen Then .Close()
                ' Cost and stock entries are paired on company, branch, material and counter. The
                ' highest counter wins, and ties are broken by the latest posting date. Rows with
                ' a null counter are skipped.
                Ds_Sql = " SELECT TOP 1 C.CD_CONTADOR AS CD_CONTADOR_C, C.NR_SALDO AS NR_SALDO_C, C.DT_LANCAMENTO AS DT_LANCAMENTO_C," & _
                         " E.CD_CONTADOR AS CD_CONTADOR_E, E.NR_SALDO AS NR_SALDO_E, E.DT_LANCAMENTO AS DT_LANCAMENTO_E " & _
                         " FROM dbo.TBL_MATERIAIS_KARDEX_CUSTO C INNER JOIN dbo.TBL_MATERIAIS_KARDEX_ESTOQUE E " & _
                         " ON (C.CD_EMPRESA = E.CD_EMPRESA) AND (C.CD_FILIAL = E.CD_FILIAL) AND (C.CD_MATERIAL = E.CD_MATERIAL) AND (C.CD_CONTADOR = E.CD_CONTADOR) " & _
                         " WHERE (C.CD_EMPRESA = " & Cd_Empresa & ") AND (C.CD_FILIAL = " & Cd_Filial & ") AND (C.CD_MATERIAL = " & Cd_Material & ") AND (C.CD_CONTADOR IS NOT NULL) " & _
                         " ORDER BY C.CD_CONTADOR DESC, C.DT_LANCAMENTO DESC "
                .Open(Ds_Sql, , ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)
                Ds_Sql = String.Empty
                ' When no pair exists, nothing is inserted and the method just closes the
                ' recordset.
                If .RecordCount > 0 Then
                    'Inserindo os novos saldos de custo e estoque
                    If Ds_DateFormat = "dmy" Then
                        CnBanco.Execute("INSERT INTO dbo.TBL_MATERIAIS_ESTOQUE_AUDITADO " & _
                        "(CD_EMPRESA, " & _
                        "        Cd_Filial, " & _
                        "        Cd_Material, " & _
                        "     DT_AUDITORIA, " & _
                        "                       DT_POSICAO, " & _
                        "                              CD_CONTADOR_CUSTO, " & _
                        "                     NR_SALDO_CUSTO, " & _
                        "                     CD_CONTADOR_ESTOQUE, " & _
                        "                   NR_SALDO_ESTOQUE)" & _
                        "VALUES " & _
                        "                                    (" & Cd_Empresa & ", " & Cd_Filial & ", " & Cd_Material & ", " & _
                        " GETDATE(), " & _
                        " '" & Format(TbAuditados.Fields("DT_LANCAMENTO_C").Value, "dd-MM-yyyy") & "', " & _
                        TbAuditados.Fields("CD_CONTADOR_C").Value & ", " & _
                        Replace(TbAuditados.Fields("NR_SALDO_C").Value, ",", ".") & ", " & _
                        TbAuditados.Fields("CD_CONTADOR_E").Value & ", " & _
                        Replace(TbAuditados.Fields("NR_SALDO_E").Value, ",", ".") & _
                        ")")
                    Else
                        CnBanco.Execute("INSERT INTO dbo.TBL_MATERIAIS_ESTOQUE_AUDITADO " & _
                        "(CD_EMPRESA, " & _
                        "        Cd_Filial, " & _
                        "        Cd_Material, " & _
                        "     DT_AUDITORIA, " & _
                        "                       DT_POSICAO, " & _
                        "                              CD_CONTADOR_CUSTO, " & _
                        "                     NR_SALDO_CUSTO, " & _
                        "                     CD_CONTADOR_ESTOQUE, " & _
                        "                   NR_SALDO_ESTOQUE)" & _
                        "VALUES " & _
                        "                                    (" & Cd_Empresa & ", " & Cd_Filial & ", " & Cd_Material & ", " & _
                        " GETDATE(), " & _
                        "'" & Format(TbAuditados.Fields("DT_LANCAMENTO_C").Value, "yyyy-MM-dd") & "', " & _
                        TbAuditados.Fields("CD_CONTADOR_C").Value & ", " & _
                        Replace(TbAuditados.Fields("NR_SALDO_C").Value, ",", ".") & ", " & _
                        TbAuditados.Fields("CD_CONTADOR_E").Value & ", " & _
                        Replace(TbAuditados.Fields("NR_SALDO_E").Value, ",", ".") & _
                        ")")
                    End If
                End If
                .Close()
            End With
            TbAuditados = Nothing
        Catch Ex As Exception
            ' Closes the recordset if the error happened while it was open, so it is not left
            ' open.
            If TbAuditados IsNot Nothing AndAlso TbAuditados.State = ADODB.ObjectStateEnum.adStateOpen Then TbAuditados.Close()
            ' Single quotes are removed from the message, not doubled, and the failing method's
            ' name is added to it. This insert is not itself protected, so an error here leaves
            ' the method.
            CnBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL)" & _
                           " VALUES (0, '" & "Server App - Estoque" & "'," & _
                           " '" & Replace(Ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodInfo.GetCurrentMethod().Name & "','')")
        End Try
    End Sub

#End Region


End Class
