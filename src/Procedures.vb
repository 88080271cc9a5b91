Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Module Procedures

#Region "RECORDSETS"

    ''' <summary>
    ''' Opens the caller's recordset with SqlPesq, retrying for as long as Get_DeadLock reports a
    ''' deadlock. The caller must set ActiveConnection and CursorLocation first. Cod_Tipo 0 opens
    ''' read-only and 1 opens with pessimistic locking. Any other value opens nothing and leaves the
    ''' loop at once. A failure that is not a deadlock is shown by Get_DeadLock and leaves the
    ''' recordset closed, so callers check State afterwards.
    ''' </summary>
    Public Sub Abrir_RecordSet(ByVal Ds_Natureza_Evento As String, ByVal Ds_Formulario As String, ByVal Cod_Tipo As Long, ByRef Tabela As ADODB.Recordset, ByVal SqlPesq As String)
        Try

            ' The NOLOCK hint is added only to queries without a JOIN. Replace changes every "
            ' WHERE " but is case-sensitive, so a lowercase where is left alone. For example,
            ' "SELECT X FROM T WHERE A=1" becomes "SELECT X FROM T WITH (NOLOCK) WHERE A=1", while
            ' a query with no WHERE is unchanged.
            If SqlPesq.ToUpper().IndexOf(" JOIN ") < 0 Then
                SqlPesq = Replace(SqlPesq, " WHERE ", " WITH (NOLOCK) WHERE ", 1)
            End If

            With Tabela
                ' Each pass tries Open once. A failure whose message contains "deadlock" waits one
                ' second in Get_DeadLock and loops again. There is no retry limit.
                Do
                    Try

                        Select Case Cod_Tipo
                            Case 0
                                .Open(SqlPesq, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                            Case 1
                                .Open(SqlPesq, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockPessimistic)
                        End Select

                        ' Also reached when Cod_Tipo matched no case, so the recordset stays
                        ' closed without any error.
                        Exit Do
                    Catch Exc As Exception

                        If Get_DeadLock(Ds_Natureza_Evento, Ds_Formulario, Exc.Message & vbNewLine & "Comando: " & SqlPesq) = False Then
                            Exit Do
                        End If

                    End Try
                Loop

            End With

            SqlPesq = String.Empty

        Catch Exc As Exception
            Trata_Erros(Exc.Message & vbNewLine & "Natureza do Evento: " & System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

#End Region

#Region "Erros"

    ''' <summary>
    ''' Returns True after a one-second pause when the error text contains "deadlock", which tells
    ''' the retry loops in Abrir_RecordSet and Set_Data_Pesquisa to try again. Any other error is
    ''' shown through Trata_Erros with Ds_Natureza_Evento, and the function returns False so the
    ''' caller stops.
    ''' </summary>
    Public Function Get_DeadLock(ByVal Ds_Natureza_Evento As String, ByVal Ds_Formulario As String, ByVal Erro As String) As Boolean
        Try

            ' The Boolean is turned into the text "True" or "False" by Trim and converted back by
            ' If. IndexOf is case-sensitive, so "Deadlock" with a capital D counts as an ordinary
            ' error.
            If Trim(Erro.IndexOf("deadlock") < 0) Then
                Trata_Erros(Erro & vbNewLine & "Natureza do Evento: " & Ds_Natureza_Evento)
                Return False
            End If
            Threading.Thread.Sleep(1000)

            Return True
        Catch Exc As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With a non-empty Mensagem, shows the error icon to the left of Campo and stores the message
    ''' in txt_DescCampo. An empty Mensagem clears the icon and stores the control's current text
    ''' instead.
    ''' </summary>
    Public Sub Provider_Erro(ByVal Provider As ErrorProvider, ByVal Campo As Control, ByVal Mensagem As String)
        Try
            Provider.SetIconAlignment(Campo, ErrorIconAlignment.MiddleLeft)
            Provider.SetError(Campo, Mensagem)
            If Mensagem <> "" Then
                txt_DescCampo = Mensagem
            Else
                txt_DescCampo = Campo.Text
            End If
        Catch Exc As Exception
            MsgBox(Exc.Message)
        End Try
    End Sub

#End Region

#Region "Eventos Gerais"

    ''' <summary>
    ''' EVENTO QUE COLOCA O FOCUS NO CAMPO.
    ''' </summary>
    ''' <param name="Campo">PARA PEGAR O NOME DO CAMPO.</param>
    ''' <param name="Info">MENSAGEM PARA COLOCAR NO STATUS BAR.</param>
    Public Sub ComFocus(ByVal Campo As Control, ByVal Info As String, ByVal Comando As Integer)
        ' Lavender marks the field being edited. SemFocus later restores white.
        Try
            Campo.BackColor = Drawing.Color.Lavender

            ' Only Comando 0 writes Info to the main form's status bar; any other value just
            ' changes the colour.
            Select Case Comando
                Case 0
                    frm_Principal.st_Menu.Text = Info
            End Select
        Catch Exc As Exception
            Trata_Erros(Exc.Message)
        End Try

    End Sub

    ''' <summary>
    ''' EVENTO QUE RETIRA O FOCUS DO CAMPO.
    ''' </summary>
    ''' <param name="Campo">PARA PEGAR O NOME DO CAMPO.</param>
    ''' <param name="Tipo">1 = OBRIGATORIO II = NÃO OBRIGATORIO.</param>
    Public Sub SemFocus(ByVal Campo As Control, ByVal Tipo As Byte)
        Try
            ' Tipo 1 and 2 both reset the colour to white. Any other value leaves the Lavender set
            ' by ComFocus in place.
            Select Case Tipo
                Case 1
                    Campo.BackColor = Drawing.Color.White
                Case 2
                    Campo.BackColor = Drawing.Color.White
            End Select
        Catch Exc As Exception
            Trata_Erros(Exc.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the error in a critical message box titled with the application title. If that fails,
    ''' a plain box with Err.Description is used instead.
    ''' </summary>
    Public Sub Trata_Erros(ByVal Erro As String)
        Try
            MsgBox("OCORREU UMA FALHA: " & Erro, MsgBoxStyle.Critical, My.Application.Info.Title)
        Catch
            MsgBox("ERRO DESCONHECIDO: " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Moves focus to the TextBox with an ErrorProvider message that comes first in tab order. Only
    ''' direct children of the form are scanned, so TextBoxes inside panels or group boxes are
    ''' skipped.
    ''' </summary>
    Public Sub Seta_Foco_Erro(ByVal Provider As ErrorProvider, ByVal Formulario As Form)
        Try
            Dim CP_Control As Object
            Dim intMenorTabIndex As Long

            ' Starting at 9999 lets any smaller TabIndex qualify. A control whose TabIndex is 9999
            ' or more is never focused.
            intMenorTabIndex = 9999

            ' CP_Control is typed Object, so TabIndex and Focus are resolved by late binding.
            For Each CP_Control In Formulario.Controls
                If TypeName(CP_Control) = "TextBox" _
                  AndAlso Provider.GetError(CP_Control) <> "" _
                  AndAlso intMenorTabIndex > CP_Control.TabIndex Then
                    ' Focus may move several times; the last move wins. For example, errors on
                    ' TabIndex 5, then 2, then 7 focus 5, then 2, and 7 is skipped because 2 < 7.
                    CP_Control.Focus()
                    intMenorTabIndex = CP_Control.tabindex
                End If
            Next CP_Control

        Catch Exc As Exception
            Trata_Erros(Exc.Message)
        End Try
    End Sub

    ''' <summary>
    ''' EVENTO SOMENTE PARA LIBERAR OS FORMULÁRIOS DA MEMÓRIA.
    ''' </summary>
    ''' <param name="Formulario">FORMULÁRIO QUE DESEJA-SE LIBERAR DE MEMÓRIA.</param>
    Public Sub Libera_Form(ByVal Formulario As Form)
        Try
            frm_Principal.st_Menu.Text = "Liberando Módulo da Memória."
            Formulario.Dispose()
            frm_Principal.st_Menu.Text = "Pronto."
        Catch Exc As Exception
            Trata_Erros(Exc.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Meant to be called from a KeyPress handler. Enter is turned into a Tab keystroke, which
    ''' moves to the next control, and Escape closes the form. Setting Handled keeps the key from
    ''' reaching the control.
    ''' </summary>
    Public Sub Enter_Tab(ByVal Formulario As Form, ByVal e As KeyPressEventArgs)
        Try
            If e.KeyChar = Convert.ToChar(Keys.Enter) Then
                e.Handled = True
                SendKeys.Send("{TAB}")
            End If

            If e.KeyChar = Convert.ToChar(Keys.Escape) Then
                e.Handled = True
                Formulario.Close()
            End If
        Catch Exc As Exception
            Trata_Erros(Exc.Message)
        End Try
    End Sub

#End Region

#Region "Rotinas de Banco de Dados"

    ''' <summary>
    ''' Returns, as text, the Chave column of the first row of "SELECT Chave FROM Tabela [WHERE
    ''' Filtro]". An empty Tabela, no rows, a DBNull value or any error all give "", and errors are
    ''' not shown.
    ''' </summary>
    Public Function Busca_Campo_Tabela_Boleto(ByVal Formulario As String, ByVal Chave As String, ByVal Tabela As String, ByVal Filtro As String, Optional ByVal Ds_Status_Bar As String = "") As String
        Try
            If Len(Tabela) = 0 Then
                Return ""
            End If

            Dim Rst_Combo As New ADODB.RecordsetClass
            Dim Sql As String
            Dim Ds_Resultado As String = ""
            With Rst_Combo
                .ActiveConnection = ConexaoBD.CnBanco
                ' A client-side cursor makes RecordCount report the real row count, which the > 0
                ' test below relies on.
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            End With
            If Filtro <> "" Then
                ' The pieces are joined verbatim, and Chave is also used as the field name to read
                ' back, so it must be a plain column name. For example, Chave "DS_NOME", Tabela
                ' "TBL_X" and Filtro "CD = 3" give "SELECT DS_NOME FROM TBL_X WHERE CD = 3".
                Sql = "SELECT " & Chave & " FROM " & Tabela & " WHERE " & Filtro
            Else
                Sql = "SELECT " & Chave & " FROM " & Tabela
            End If
            With Rst_Combo
                .Open(Sql, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                Sql = String.Empty

                If .RecordCount > 0 Then

                    If IsDBNull(.Fields(Chave).Value) = False Then
                        Ds_Resultado = .Fields(Chave).Value
                    Else
                        Ds_Resultado = ""
                    End If
                Else
                    Ds_Resultado = ""
                End If
                .Close()
            End With
            Return Ds_Resultado

        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same first-row lookup, but a Filtro of only spaces counts as empty, and errors are shown
    ''' through Trata_Erros before "" is returned.
    ''' </summary>
    Public Function Busca_Campo_Tabela(ByVal Chave As String, ByVal Tabela As String, ByVal Filtro As String) As String
        Try

            If Len(Tabela) = 0 Then
                Return ""
            End If

            Dim Rst_Combo As New ADODB.Recordset
            Dim Sql As String
            With Rst_Combo
                .ActiveConnection = ConexaoBD.CnBanco
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            End With
            If Trim(Filtro) <> "" Then
                Sql = "SELECT " & Chave & " FROM " & Tabela & " WHERE " & Filtro
            Else
                Sql = "SELECT " & Chave & " FROM " & Tabela
            End If
            With Rst_Combo
                .Open(Sql, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                Sql = String.Empty
                If .RecordCount > 0 Then
                    If IsDBNull(.Fields(Chave).Value) = False Then
                        ' The value is copied before Close. The no-row and DBNull paths jump to
                        ' FIM, close, and fall through to the final Return "".
                        Dim valor As String = .Fields(Chave).Value
                        .Close()
                        Return valor
                    Else
                        GoTo FIM
                    End If
                Else
                    GoTo FIM
                End If
FIM:
                .Close()
            End With
        Catch Exc As Exception
            Trata_Erros(Exc.Message)
            Return ""
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Opens through Abrir_RecordSet, so it gets the NOLOCK rewrite and the deadlock retries. Any
    ''' error returns "" without a message.
    ''' </summary>
    Public Function Busca_Campo_Tabela(ByVal Ds_Funcao_Chamou As String, ByVal Formulario As String, ByVal Chave As String, ByVal Tabela As String, ByVal Filtro As String, Optional ByVal Ds_Calculo As String = "", Optional ByVal Ordem As String = "") As String
        Dim Ds_Comando As String = ""
        Try
            If Len(Tabela) = 0 Then
                Return ""
            End If

            Dim Rst_Combo As New ADODB.Recordset
            Dim Ds_Retorno_Funcao As String = ""
            With Rst_Combo
                .ActiveConnection = ConexaoBD.CnBanco
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient

                If Rst_Combo.State = ADODB.ObjectStateEnum.adStateOpen Then
                    Rst_Combo.Close()
                End If

                ' When Ds_Calculo is given, the expression is aliased as Chave so Fields(Chave)
                ' still finds it. For example, Chave "TOTAL", Ds_Calculo "SUM(VL)", Tabela "TBL_Y"
                ' and Filtro "CD = 1" give "SELECT SUM(VL) AS TOTAL FROM TBL_Y WHERE CD = 1".
                ' Abrir_RecordSet then makes that "FROM TBL_Y WITH (NOLOCK) WHERE CD = 1".
                If Trim(Ds_Calculo) = "" Then
                    If Filtro <> "" Then
                        ' Ordem is appended after one space with no keyword, so the caller must
                        ' include "ORDER BY" itself, unlike Busca_Campo_Tabela_Top.
                        Ds_Comando = "SELECT " & Chave & " FROM " & Tabela & " WHERE " & Filtro & IIf(Trim(Ordem) <> "", " " & Ordem, "")
                    Else
                        Ds_Comando = "SELECT " & Chave & " FROM " & Tabela & IIf(Trim(Ordem) <> "", " " & Ordem, "")
                    End If
                Else
                    If Filtro <> "" Then
                        Ds_Comando = "SELECT " & Ds_Calculo & " AS " & Chave & " FROM " & Tabela & " WHERE " & Filtro & IIf(Trim(Ordem) <> "", " " & Ordem, "")
                    Else
                        Ds_Comando = "SELECT " & Ds_Calculo & " AS " & Chave & " FROM " & Tabela & IIf(Trim(Ordem) <> "", " " & Ordem, "")
                    End If
                End If

                ' A command containing this exact text is never sent, and the function returns the
                ' empty default.
                If Not Ds_Comando.Contains("SELECT DS_FANTASIA FROM DBO.SEL_CLIENTES WHERE CD_ENTIDADE = 0,00") Then
                    Abrir_RecordSet(System.Reflection.MethodInfo.GetCurrentMethod.Name, "", 0, Rst_Combo, Ds_Comando)
                    Ds_Comando = String.Empty

                    ' Abrir_RecordSet leaves the recordset closed when opening failed, so State is
                    ' checked before reading.
                    If Rst_Combo.State = ADODB.ObjectStateEnum.adStateOpen Then
                        If Rst_Combo.RecordCount > 0 Then
                            If IsDBNull(Rst_Combo.Fields(Chave).Value) = False Then
                                Ds_Retorno_Funcao = .Fields(Chave).Value
                            Else
                                Ds_Retorno_Funcao = ""
                            End If
                        Else
                            Ds_Retorno_Funcao = ""
                        End If
                    End If

                    If Rst_Combo.State = ADODB.ObjectStateEnum.adStateOpen Then
                        Rst_Combo.Close()
                    End If

                    Rst_Combo = Nothing
                End If
            End With

            Return Ds_Retorno_Funcao

        Catch Exc As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Like Busca_Campo_Tabela, but Ordem gets " ORDER BY " in front of it, so the first row after
    ''' sorting is returned. With Ordem "DT DESC", the value comes from the row with the highest DT.
    ''' The whole result is fetched, but only its first row is read.
    ''' </summary>
    Public Function Busca_Campo_Tabela_Top(ByVal Chave As String, ByVal Tabela As String, ByVal Filtro As String, ByVal Ordem As String) As String

        Try

            If Len(Tabela) = 0 Then
                Return ""
            End If

            Dim Rst_Combo As New ADODB.Recordset
            Dim Sql As String

            With Rst_Combo
                .ActiveConnection = ConexaoBD.CnBanco
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            End With

            If Trim(Filtro) <> "" Then
                Sql = "SELECT " & Chave & " FROM " & Tabela & " WHERE " & Filtro & IIf(Trim(Ordem) <> "", " ORDER BY " & Ordem, "")
            Else
                Sql = "SELECT " & Chave & " FROM " & Tabela & IIf(Trim(Ordem) <> "", " ORDER BY " & Ordem, "")
            End If

            With Rst_Combo
                .Open(Sql, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                Sql = String.Empty
                If .RecordCount > 0 Then

                    If IsDBNull(.Fields(Chave).Value) = False Then
                        Dim valor As String = .Fields(Chave).Value
                        .Close()
                        Return valor
                    Else
                        GoTo FIM
                    End If
                Else
                    GoTo FIM
                End If
FIM:
                .Close()
            End With

        Catch Exc As Exception
            Trata_Erros(Exc.Message)
            Return ""

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Starts a transaction on the shared connection CnBanco and returns True. Callers then end it
    ''' with Transacao_Finalizar or Transacao_Cancelar on the same connection.
    ''' </summary>
    Public Function Transacao_Iniciar(ByVal Formulario As Form) As Boolean

        Try
            ConexaoBD.CnBanco.BeginTrans()
            Return True
        Catch ex As Exception
            ' On failure, a rollback is attempted and its own error ignored. The failure is
            ' written to TBL_HISTORICO_ERROS, and Exit Function returns the default False.
            Try
                ConexaoBD.CnBanco.RollbackTrans()
            Catch
            End Try

            ' Apostrophes are removed from the message and doubled in the status-bar text so both
            ' stay valid SQL string literals. An error raised by this Execute reaches the caller.
            ConexaoBD.CnBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Transacao_Iniciar', '" & Replace(ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodInfo.GetCurrentMethod.Name & "','" & Replace(frm_Principal.st_Menu.Text, "'", "''") & "')")
            Exit Function
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Rolls back the open transaction on CnBanco and returns True. If that fails, it tries once
    ''' more, logs the error the same way as Transacao_Iniciar, and returns False.
    ''' </summary>
    Public Function Transacao_Cancelar(ByVal Formulario As Form) As Boolean

        Try

            ConexaoBD.CnBanco.RollbackTrans()
            Return True

        Catch ex As Exception
            Try
                ConexaoBD.CnBanco.RollbackTrans()
            Catch
            End Try

            ConexaoBD.CnBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Transacao_Cancelar', '" & Replace(ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodInfo.GetCurrentMethod.Name & "','" & Replace(frm_Principal.st_Menu.Text, "'", "''") & "')")
            Exit Function
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Commits the open transaction and returns True. If the commit fails, the transaction is
    ''' rolled back, the error is logged, and the function returns False.
    ''' </summary>
    Public Function Transacao_Finalizar(ByVal Formulario As Form) As Boolean

        Try

            ConexaoBD.CnBanco.CommitTrans()
            Return True

        Catch ex As Exception
            Try
                ConexaoBD.CnBanco.RollbackTrans()
            Catch
            End Try

            ConexaoBD.CnBanco.Execute("INSERT INTO DBO.TBL_HISTORICO_ERROS(CD_USUARIO, DS_FORM, DS_ERRO, DS_ERRO_ADICIONAL) VALUES (0, 'Server App - Transacao_Finalizar', '" & Replace(ex.Message, "'", "") & " - Natureza do Evento: " & System.Reflection.MethodInfo.GetCurrentMethod.Name & "','" & Replace(frm_Principal.st_Menu.Text, "'", "''") & "')")
            Exit Function
        End Try

        Return False

    End Function

#End Region

#Region "Outras Rotinas"

    ''' <summary>
    ''' Builds a WebProxy from the current user's Internet Settings in the registry. It returns
    ''' Nothing when ProxyEnable is not 1.
    ''' </summary>
    Public Function Get_Proxy() As Net.WebProxy

        Dim proxy As Net.WebProxy = Nothing
        Dim key As Microsoft.Win32.RegistryKey

        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings", False)

        If key.GetValue("ProxyEnable") = 1 Then

            ' With one proxy per protocol ("http=host:port;https=host:port") the first is taken; without a port, 80.
            Dim proxyServer As String = Split(key.GetValue("ProxyServer"), ";")(0)
            ' When there is no "=", InStr gives 0 and Mid starts at character 1, so
            ' "proxyhost:3128" gives host "proxyhost" and port 3128.
            ' "http=proxyhost:8080;https=..." gives "proxyhost" and 8080.
            Dim proxyData As String() = Split(Mid(proxyServer, InStr(proxyServer, "=") + 1), ":")
            Dim url As String = proxyData(0)
            Dim port As Integer = If(proxyData.Length > 1, CInt(proxyData(1)), 80)

            proxy = New Net.WebProxy(url, port)

        End If

        key.Close()
        Return proxy

    End Function

    ''' <summary>
    ''' Replaces each character found in vc_Com_Acento with the character at the same position in
    ''' vc_Sem_Acento. Both constants hold 47 characters, and the apostrophe becomes a space, so
    ''' "Ação d'água" becomes "Acao d agua".
    ''' </summary>
    Public Function TirarAcento(ByVal Palavra As String) As String

        Try

            Dim _retorno As String = Nothing
            Const vc_Com_Acento As String = "áàãâäéèêëíìîïóòõôöúùûüçÁÀÃÂÄÉÈÊËÍÌÎÏÓÒÕÖÔÚÙÛÜÇ'"
            Const vc_Sem_Acento As String = "aaaaaeeeeiiiiooooouuuucAAAAAEEEEIIIIOOOOOUUUUC "

            ' Empty or blank input skips the loop and returns Nothing, not the input. On any
            ' error, the original word is returned.
            If Trim(Palavra) <> "" Then
                For ind = 0 To Palavra.Length - 1
                    If vc_Com_Acento.IndexOf(Convert.ToChar(Palavra.Substring(ind, 1))) >= 0 Then
                        Dim posicaoAcento As Integer = vc_Com_Acento.IndexOf(Convert.ToChar(Palavra.Substring(ind, 1)))
                        _retorno += vc_Sem_Acento.Substring(posicaoAcento, 1)
                    Else
                        _retorno += Palavra.Substring(ind, 1)
                    End If
                Next
            End If
            Return _retorno

        Catch
            Return Palavra
        End Try

    End Function

    ''' <summary>
    ''' Centra os relatórios Crystal Reports.
    ''' </summary>
    ''' <remarks>Imprimi o Boleto e Carne</remarks>
    Public Sub Centra_Relatorio_Adicional(ByVal Ds_Relatorio As String, ByVal Ds_Titulo As String, ByVal Ds_Titulo_Relatorio As String)

        Dim Rel_Relatorio As New ReportDocument

        Try

            Rel_Relatorio.FileName = Configura_Relatorio("1", Ds_Relatorio)

            Dim _connectionInfo As New ConnectionInfo
            _connectionInfo.IntegratedSecurity = False
            _connectionInfo.ServerName = ConexaoBD.Endereco_Conexao
            _connectionInfo.DatabaseName = ConexaoBD.nomeBancoDeDados
            _connectionInfo.UserID = ConexaoBD.User_DB
            _connectionInfo.Password = ConexaoBD.Senha_DB

            Dim table As CrystalDecisions.CrystalReports.Engine.Table
            Dim _database As CrystalDecisions.CrystalReports.Engine.Database = Rel_Relatorio.Database
            Dim _logonInfo As CrystalDecisions.Shared.TableLogOnInfo

            ' Each table gets the server, database and SQL login of the current connection,
            ' replacing the connection saved in the report file.
            For Each table In _database.Tables
                _logonInfo = table.LogOnInfo
                _logonInfo.ConnectionInfo = _connectionInfo
                table.ApplyLogOnInfo(_logonInfo)
            Next

            Rel_Relatorio.SetDatabaseLogon(_connectionInfo.UserID, _connectionInfo.Password)

            If IO.File.Exists(My.Application.Info.DirectoryPath & "\" & "Relatorio_Extra.pdf") Then
                IO.File.Delete(My.Application.Info.DirectoryPath & "\" & "Relatorio_Extra.pdf")
            End If

            ' Deleting first means a Boleto.pdf that exists afterwards can only come from this
            ' export.
            If IO.File.Exists(My.Application.Info.DirectoryPath & "\" & "Boleto.pdf") Then
                IO.File.Delete(My.Application.Info.DirectoryPath & "\" & "Boleto.pdf")
            End If

            'Valores utilizados para a fórmula no crystal reports.
            Rel_Relatorio.DataDefinition.RecordSelectionFormula = Ds_Formula_Relatorio
            ' The values are wrapped in single quotes to form report string literals, so they must
            ' not themselves contain a single quote.
            Rel_Relatorio.DataDefinition.FormulaFields("Nome_Empresa").Text = "'" & _nomeEmpresa & "'"
            Rel_Relatorio.DataDefinition.FormulaFields("Titulo_Relatorio").Text = "'" & Ds_Titulo_Relatorio & "'"
            Rel_Relatorio.ExportToDisk(CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat, My.Application.Info.DirectoryPath & "\" & "Boleto.pdf")
            Threading.Thread.Sleep(500)
            ' Runs only after a successful export. An exception skips it and goes to the error
            ' message.
            Grava_Imagem_Boleto("TBL_NOTAS_FATURAMENTO", "CD_LANCAMENTO = " & Cod_Faturamento)

        Catch Exc As Exception
            Trata_Erros(Exc.Message)
        Finally
            ' The report is closed and disposed whether or not the export succeeded.
            Rel_Relatorio.Close()
            Rel_Relatorio.Dispose()
            Rel_Relatorio = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Reads Boleto.pdf from the application folder and writes all its bytes into IM_BOLETO of the
    ''' first row matching Filtro. The row is opened with a pessimistic lock. With no matching row
    ''' or no file, nothing changes.
    ''' </summary>
    Public Sub Grava_Imagem_Boleto(ByVal Tabela As String, ByVal Filtro As String)
        Try
            Dim Rst_CarneBoleto As New ADODB.RecordsetClass
            Dim Sql As String = ""

            With Rst_CarneBoleto
                .ActiveConnection = ConexaoBd.CnBanco
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            End With

            Sql = "SELECT IM_BOLETO FROM DBO." & Tabela & " WHERE " & Filtro

            With Rst_CarneBoleto
                .Open(Sql, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockPessimistic)

                Sql = String.Empty

                If .RecordCount > 0 Then

                    If IO.File.Exists(My.Application.Info.DirectoryPath & "\" & "Boleto.pdf") Then

                        Dim Str_Fluxo As New IO.FileStream(My.Application.Info.DirectoryPath & "\" & "Boleto.pdf", IO.FileMode.Open, IO.FileAccess.Read)
                        ' The upper bound is Length - 1, so the array has exactly as many bytes as
                        ' the file. CInt limits this to files under 2 GB.
                        Dim Bytes_Fluxo(CInt(Str_Fluxo.Length - 1)) As Byte

                        Str_Fluxo.Read(Bytes_Fluxo, 0, Bytes_Fluxo.Length)
                        Str_Fluxo.Close()
                        .Fields("IM_BOLETO").Value = Bytes_Fluxo

                        .Update()
                    End If

                End If

                .Close()
            End With

        Catch Exc As Exception
            Trata_Erros(Exc.Message)
        End Try

    End Sub

#End Region

#Region "Rotinas Data Set"

    ''' <summary>
    ''' Runs sql and copies the result into a new table named tableName in dataSet. codigoOrigem 1
    ''' returns without touching dataSet. Only 0 sets CnBanco as the connection.
    ''' </summary>
    Public Sub Set_Data_Pesquisa(ByVal sql As String, ByRef dataSet As DataSet, ByVal tableName As String, Optional codigoOrigem As Long = 0)
        If codigoOrigem = 1 Then
            Exit Sub
        End If

        Dim Rst_Pesquisa As New ADODB.RecordsetClass
        With Rst_Pesquisa
            Select Case codigoOrigem
                Case 0
                    .ActiveConnection = ConexaoBD.CnBanco
            End Select

            .CursorLocation = ADODB.CursorLocationEnum.adUseClient

            ' Same deadlock retry as Abrir_RecordSet, but without the NOLOCK rewrite.
            Do
                Try
                    .Open(sql, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                    Exit Do
                Catch Exc As Exception
                    If Get_DeadLock(System.Reflection.MethodBase.GetCurrentMethod().Name, "", Exc.Message & vbNewLine & "Comando: " & sql) = False Then
                        Exit Do
                    End If
                End Try
            Loop

            ' This method has no outer Try, so errors raised while filling the table reach the
            ' caller.
            Preencher_DataSet(dataSet, Rst_Pesquisa, tableName)

            If .State = ADODB.ObjectStateEnum.adStateOpen Then
                .Close()
            End If

            Rst_Pesquisa = Nothing
        End With

    End Sub

    ''' <summary>
    ''' Copies the rows of an open Recordset into a new table of the DataSet, as OleDbDataAdapter.Fill does
    ''' from an ADO Recordset (Mono has no OleDb).
    ''' </summary>
    Public Sub Preencher_DataSet(ByVal dataSet As DataSet, ByVal recordSet As ADODB.Recordset, ByVal tableName As String)
        ' Tables.Add fails if dataSet already has a table with this name, so each call needs a new
        ' tableName or the old table removed first.
        Dim tabela = dataSet.Tables.Add(tableName)
        For Each campo As ADODB.Field In recordSet.Fields
            ' Every column is typed Object, so values keep the type ADO returns, and nulls arrive
            ' as DBNull.
            tabela.Columns.Add(campo.Name, GetType(Object))
        Next
        ' Reads from the current position to EOF, which covers every row when the recordset has
        ' just been opened. The recordset is left at EOF.
        Do While Not recordSet.EOF
            ' Field values are taken in field order, matching the columns added above.
            tabela.Rows.Add(recordSet.Fields.Cast(Of ADODB.Field)().Select(Function(campo) campo.Value).ToArray())
            recordSet.MoveNext()
        Loop
    End Sub

#End Region

End Module
