Public Class frm_Empresa
    ''' <summary>
    ''' Gravar runs the whole save. It checks the required fields, normalises the CNPJ/CPF into its
    ''' masked form, and then inserts or updates the TBL_EMPRESAS row whose CD_EMPRESA equals
    ''' lbl_Cod. It stops with a message at the first validation failure.
    ''' </summary>
    Private Sub Gravar()
        Try

            Dim X_ As New Cryptografia
            frm_Principal.st_Menu.Text = "Aguarde... Validando Campos Obrigatórios."
            ' These checks only set the provider message and do not exit. The stop decision comes
            ' from Verifica_ErrorProvider below, which also sees any messages left by the
            ' Validating handlers.
            If Trim(txt_Empresa.Text) = "" Then
                Provider_Erro(frm_Principal.ErrorProvider, txt_Empresa, "Nome da Empresa é Obrigatório.")
            End If
            If Trim(txt_NrCNPJ.Text) = "" Then
                Provider_Erro(frm_Principal.ErrorProvider, txt_NrCNPJ, "O Número do CNPJ/CPF é Obrigatório.")
            End If

            ' Returning here keeps the database untouched while any control on the form still
            ' carries an error message.
            If Verifica_ErrorProvider(Me, frm_Principal.ErrorProvider) = True Then
                MsgBox("Existem Campos que ainda não Foram Válidados. Favor Corrigir!", MsgBoxStyle.Critical, My.Application.Info.Title)
                Seta_Foco_Erro(frm_Principal.ErrorProvider, Me)
                Exit Sub
            End If

            frm_Principal.st_Menu.Text = "Aguarde... Iniciando Gravação."
            ' DoEvents lets the status text repaint before the database work blocks the UI thread.
            System.Windows.Forms.Application.DoEvents()

            Dim Rst_ As New ADODB.Recordset, Str_SQL As String
            ' Dots, slashes and dashes are stripped so that only the digit count picks the mask.
            ' For example, "12.345.678/0001-90" becomes "12345678000190", which has 14 characters
            ' and is re-masked as a CNPJ. "12345678901" has 11 characters and becomes
            ' "123.456.789-01". Any other length, such as 13, is rejected.
            Dim xNrCNPJ As String = Replace(txt_NrCNPJ.Text, ".", "")
            xNrCNPJ = Replace(xNrCNPJ, "/", "")
            xNrCNPJ = Replace(xNrCNPJ, "-", "")
            If Len(xNrCNPJ) = 14 Then
                ' The backslash makes each dot a literal in the mask, so ToString returns the
                ' digits with the punctuation placed in fixed positions.
                Dim X_CNPJ As New System.ComponentModel.MaskedTextProvider("99\.999\.999/9999-99")
                X_CNPJ.Set(xNrCNPJ)
                xNrCNPJ = X_CNPJ.ToString
            ElseIf Len(xNrCNPJ) = 11 Then
                Dim X_CPF As New System.ComponentModel.MaskedTextProvider("999\.999\.999-99")
                X_CPF.Set(xNrCNPJ)
                xNrCNPJ = X_CPF.ToString
            Else
                Provider_Erro(frm_Principal.ErrorProvider, txt_NrCNPJ, "O Número do CNPJ/CPF é Inválido.")
                MsgBox("Existem Campos que ainda não Foram Válidados. Favor Corrigir!", MsgBoxStyle.Critical, My.Application.Info.Title)
                Seta_Foco_Erro(frm_Principal.ErrorProvider, Me)
                Exit Sub
            End If
            With Rst_
                ' A client-side cursor makes RecordCount return the real row count, which the
                ' insert-or-update choice below depends on.
                .ActiveConnection = CnBanco
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                Str_SQL = "SELECT * FROM DBO.TBL_EMPRESAS WHERE " & _
                                       "(CD_EMPRESA = " & CLng(lbl_Cod.Text) & ")"
                .Open(Str_SQL, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockPessimistic)
                Str_SQL = ""
                ' No matching row means a new company. Load sets lbl_Cod to 0 when it finds
                ' nothing, so that case always lands here. CD_ENTIDADE, CD_USUARIO and
                ' CD_USUARIOAT are written as the fixed values 1, 0 and 0.
                If .RecordCount <= 0 Then
                    CnBanco.Execute("INSERT INTO DBO.TBL_EMPRESAS " & _
                                     "(CD_ENTIDADE, CD_USUARIO, CD_USUARIOAT, DS_EMPRESA, DT_CADASTRO, DT_ATUALIZACAO, NR_CNPJCPF)" & _
                                     " VALUES (" & _
                                      "1, 0, 0, " & _
                                      "'" & Replace(txt_Empresa.Text, "'", "''") & "', " & _
                                      "GETDATE(), " & _
                                      "GETDATE(), " & _
                                      "'" & Replace(X_.clsCrypto(xNrCNPJ, True), "'", "''") & "')")
                Else
                    ' An update refreshes only the name, number and DT_ATUALIZACAO. DT_CADASTRO
                    ' keeps its original value.
                    CnBanco.Execute("UPDATE DBO.TBL_EMPRESAS SET " & _
                     "DS_EMPRESA = '" & Replace(txt_Empresa.Text, "'", "''") & "', " & _
                     "NR_CNPJCPF = '" & Replace(X_.clsCrypto(xNrCNPJ, True), "'", "''") & "', " & _
                     "DT_ATUALIZACAO = GETDATE() " & _
                     "WHERE CD_EMPRESA = " & CLng(lbl_Cod.Text))
                End If
                ' The recordset only served as the existence check, so it is closed once the
                ' insert or update has run.
                .Close()
            End With

            MsgBox("Dados Atualizados com Sucesso.", MsgBoxStyle.Information, My.Application.Info.Title)
            frm_Principal.st_Menu.Text = "Pronto."
            ' The form is disposed only after a successful save. Any exception skips this line and
            ' leaves the form open.
            Dispose()
        Catch ex As Exception
            ' Only the exception message is passed on. The status bar keeps whichever "Aguarde..."
            ' text was set last.
            Trata_Erros(ex.Message)
        End Try
    End Sub

    Private Sub frm_Empresa_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Libera_Form(Me)
    End Sub

    Private Sub frm_Empresa_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        Enter_Tab(Me, e)
    End Sub

    Private Sub txt_Empresa_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_Empresa.GotFocus
        ComFocus(txt_Empresa, "Nome da Empresa.", 0)
    End Sub

    Private Sub txt_Empresa_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_Empresa.KeyPress
        ' Letras receives each typed character, and whatever it returns is the character the box
        ' actually receives.
        e.KeyChar = Letras(e.KeyChar)
    End Sub

    Private Sub txt_Empresa_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_Empresa.LostFocus
        SemFocus(txt_Empresa, 1)
    End Sub

    ''' <summary>
    ''' The handler only sets or clears the provider message and never sets e.Cancel, so focus
    ''' always moves on. Gravar reads the outcome later through Verifica_ErrorProvider.
    ''' </summary>
    Private Sub txt_Empresa_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt_Empresa.Validating
        Try
            If Trim(txt_Empresa.Text) = "" Then
                Provider_Erro(frm_Principal.ErrorProvider, txt_Empresa, "O Nome da Empresa é Obrigatório.")
            Else
                Provider_Erro(frm_Principal.ErrorProvider, txt_Empresa, "")
            End If
        Catch ex As Exception
            Trata_Erros(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Load looks for the company whose stored number matches the licensing form's CNPJ after
    ''' clsCrypto, or for a row holding the literal 'IMPLANTACAO'. There is no ORDER BY, so when
    ''' several rows match, which one fills the fields is not fixed.
    ''' </summary>
    Private Sub frm_Empresa_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Dim X_ As New Cryptografia
            frm_Principal.st_Menu.Text = "Aguarde... Pesquisando Empresa."
            System.Windows.Forms.Application.DoEvents()

            Dim Str_SQL As String
            Dim Rst_ As New ADODB.Recordset
            With Rst_
                .ActiveConnection = CnBanco
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                Str_SQL = "SELECT * FROM DBO.TBL_EMPRESAS WHERE " & _
                                        "NR_CNPJCPF = '" & Replace(X_.clsCrypto(frm_Licenciamento.txt_NrCNPJ.Text, True), "'", "''") & "' OR NR_CNPJCPF = 'IMPLANTACAO'"
                .Open(Str_SQL, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                Str_SQL = ""
                If .RecordCount > 0 Then
                    lbl_Cod.Text = .Fields("CD_EMPRESA").Value
                    txt_Empresa.Text = .Fields("DS_EMPRESA").Value
                    ' The box receives NR_CNPJCPF exactly as stored, meaning the clsCrypto result
                    ' or 'IMPLANTACAO', not the plain number.
                    txt_NrCNPJ.Text = .Fields("NR_CNPJCPF").Value
                Else
                    ' A code of 0 guarantees that Gravar's SELECT finds nothing and inserts a new
                    ' row. The number is prefilled from frm_Licenciamento.
                    lbl_Cod.Text = 0
                    txt_Empresa.Text = "NOME DA EMPRESA A LICENCIAR"
                    txt_NrCNPJ.Text = frm_Licenciamento.txt_NrCNPJ.Text
                End If
                .Close()
            End With
            Rst_ = Nothing
            frm_Principal.st_Menu.Text = "Pronto."
        Catch ex As Exception
            Trata_Erros(ex.Message)
        End Try
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Gravar()
    End Sub

    Private Sub txt_NrCNPJ_GotFocus(sender As Object, e As EventArgs) Handles txt_NrCNPJ.GotFocus
        ComFocus(txt_NrCNPJ, "Número do CNPJ/CPF da Empresa.", 0)
    End Sub

    Private Sub txt_NrCNPJ_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txt_NrCNPJ.KeyPress
        e.KeyChar = Letras(e.KeyChar)
    End Sub

    Private Sub txt_NrCNPJ_LostFocus(sender As Object, e As EventArgs) Handles txt_NrCNPJ.LostFocus
        SemFocus(txt_NrCNPJ, 1)
    End Sub

    Private Sub txt_NrCNPJ_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txt_NrCNPJ.Validating
        Try
            ' When the text equals txt_DescCampo, validation is skipped and any earlier message on
            ' the box stays as it was.
            If txt_NrCNPJ.Text = txt_DescCampo Then Exit Sub

            ' The length check below always runs afterwards and its Provider_Erro call overwrites
            ' this one. For example, empty text has length 0, so it ends with the invalid-number
            ' message rather than the required one.
            If Trim(txt_NrCNPJ.Text) = "" Then
                Provider_Erro(frm_Principal.ErrorProvider, txt_NrCNPJ, "Número do CNPJ / CPF do Cliente é Obrigatório.")
            Else
                Provider_Erro(frm_Principal.ErrorProvider, txt_NrCNPJ, "")
            End If
            ' The expected length, 14 or 11, is chosen by the X_Juridica checkbox on
            ' frm_Licenciamento, not by the text typed here.
            If frm_Licenciamento.X_Juridica.Checked = True Then
                If Len(txt_NrCNPJ.Text) <> 14 Then
                    Provider_Erro(frm_Principal.ErrorProvider, txt_NrCNPJ, "O Número do CNPJ Informado é Inválido é Obrigatório.")
                Else
                    Provider_Erro(frm_Principal.ErrorProvider, txt_NrCNPJ, "")
                End If
            Else
                If Len(txt_NrCNPJ.Text) <> 11 Then
                    Provider_Erro(frm_Principal.ErrorProvider, txt_NrCNPJ, "O Número do CPF Informado é Inválido é Obrigatório.")
                Else
                    Provider_Erro(frm_Principal.ErrorProvider, txt_NrCNPJ, "")
                End If
            End If
        Catch ex As Exception
            Trata_Erros(ex.Message)
        End Try
    End Sub

    Private Sub btn_Cancelar_Click(sender As Object, e As EventArgs) Handles btn_Cancelar.Click
        ' Cancel disposes the form without saving anything.
        Me.Dispose()
    End Sub
End Class
