' Edits the database connection settings kept in conexao_gerenciador.xml in the application
' folder. Each connection is a child of the config root named conection_ plus the connection name,
' holding ip, bd, user and password in that order, with the password passed through
' Cryptografia.clsCrypto. Load fills the boxes from the element named in
' frm_Principal.txt_Servidor. The save button checks every box, then writes a new file or updates
' the existing one, and disposes the form. The test button opens the shared CnBanco connection
' from the typed values without saving them.
Imports System.IO
Imports System.Xml


''' <summary>
''' Field checks use frm_Principal.ErrorProvider, so the Validating handlers and the save button
''' work on the same set of messages.
''' </summary>
Public Class frm_Login_Configuracao

    '------------------------------------------------------------------------------------------------
    ' Botão Gravar
    '------------------------------------------------------------------------------------------------
    Private Sub cmd_Gravar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd_Gravar.Click

        ' Any exception, whether from file access, an invalid element name or a malformed XML
        ' file, ends here and goes to Trata_Erros, and the form stays open.
        Try

            Dim lvLerCriptografa As Cryptografia

            ' The same instance encrypts the password in both branches below; Load reads it back
            ' with the same clsCrypto call, passing False.
            lvLerCriptografa = New Cryptografia

            '------------------------------------------------------------------------------------------------
            ' Validações
            '------------------------------------------------------------------------------------------------
            If Trim(txt_Conexao.Text) = "" Then
                ' These blank checks repeat the Validating handlers because Validating only runs
                ' for boxes that received and then lost focus, so a box never visited would
                ' otherwise go unchecked.
                Call Provider_Erro(frm_Principal.ErrorProvider, txt_Conexao, "Nome da Conexão é Obrigatório.")
            End If

            If Trim(txt_IP.Text) = "" Then
                Call Provider_Erro(frm_Principal.ErrorProvider, txt_IP, "Endereço/Caminho da Conexão é Obrigatório.")
            End If

            If Trim(txt_Database.Text) = "" Then
                Call Provider_Erro(frm_Principal.ErrorProvider, txt_Database, "Nome da Base de Dados é Obrigatória.")
            End If

            If Trim(txt_Usuario.Text) = "" Then
                Call Provider_Erro(frm_Principal.ErrorProvider, txt_Usuario, "Nome do Usuário da Base de Dados é Obrigatório.")
            End If

            If Trim(txt_Senha.Text) = "" Then
                Call Provider_Erro(frm_Principal.ErrorProvider, txt_Senha, "Senha da Base de Dados é Obrigatório.")
            End If

            ' The save continues only when Verifica_ErrorProvider returns False for this form.
            ' Otherwise the message is shown, Seta_Foco_Erro moves focus and nothing is written.
            If Verifica_ErrorProvider(Me, frm_Principal.ErrorProvider) Then

                MsgBox("Existem Campos que ainda não Foram Válidados. Favor Corrigir!", MsgBoxStyle.Critical, My.Application.Info.Title)
                Call Seta_Foco_Erro(frm_Principal.ErrorProvider, Me)
                Exit Sub

            Else

                '------------------------------------------------------------------------------------------------
                ' Cria Arquivo
                '------------------------------------------------------------------------------------------------
                If File.Exists(My.Application.Info.DirectoryPath & "\conexao_gerenciador.xml") = False Then
                    ' The file is only built from scratch when it is absent. Once it exists, the
                    ' element for the connection name is updated, or added when there is none.
                    ' A name that can't be an element name stops here, before the file is made.
                    XmlConvert.VerifyName("conection_" & txt_Conexao.Text)
                    ' File.CreateText writes UTF-8, which matches the encoding named in the
                    ' declaration line written next.
                    Dim Arquivo As StreamWriter = File.CreateText(My.Application.Info.DirectoryPath & "\conexao_gerenciador.xml")
                    Arquivo.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
                    Arquivo.WriteLine("<config>")
                    Arquivo.WriteLine("<conection_" & txt_Conexao.Text & ">")
                    ' Values are escaped because they are concatenated into raw XML. For example,
                    ' an address typed as a&b is written as a&amp;b, and reading InnerText later
                    ' gives back a&b.
                    Arquivo.WriteLine("<ip>" & Security.SecurityElement.Escape(txt_IP.Text) & "</ip>")
                    Arquivo.WriteLine("<bd>" & Security.SecurityElement.Escape(txt_Database.Text) & "</bd>")
                    Arquivo.WriteLine("<user>" & Security.SecurityElement.Escape(txt_Usuario.Text) & "</user>")
                    ' The encrypted password is escaped as well, since it can contain characters
                    ' that are reserved in XML.
                    Arquivo.WriteLine("<password>" & Security.SecurityElement.Escape(lvLerCriptografa.clsCrypto(txt_Senha.Text, True)) & "</password>")
                    Arquivo.WriteLine("</conection_" & txt_Conexao.Text & ">")
                    Arquivo.WriteLine("</config>")
                    Arquivo.Close()

                    ' Disposing the form closes it once the file has been written. It only runs if
                    ' every write succeeded, because any exception jumps to the Catch first.
                    MyBase.Dispose()
                Else
                    '------------------------------------------------------------------------------------------------
                    ' Atualiza Caso já exista
                    '------------------------------------------------------------------------------------------------
                    Dim lvArquivoXML As String = My.Application.Info.DirectoryPath & "\conexao_gerenciador.xml"
                    ' When the file already exists, it is parsed as a whole, edited in memory and
                    ' saved back, so other connection elements stay as they were.
                    Dim objXML As XmlDocument = New XmlDocument
                    Dim lvNo As XmlNode

                    ' A file that is not well-formed XML makes Load throw, so nothing is changed
                    ' and the error goes to Trata_Erros.
                    objXML.Load(lvArquivoXML)

                    ' The element is looked up by txt_Conexao, so editing the connection name
                    ' here never renames the saved element: a name with no element gets a new
                    ' one, with the children in the create branch's order.
                    lvNo = objXML.SelectSingleNode("//conection_" & txt_Conexao.Text)

                    If lvNo Is Nothing Then
                        ' The new element goes under the document element, so it sits beside the
                        ' other connections inside config.
                        lvNo = objXML.DocumentElement.AppendChild(objXML.CreateElement("conection_" & txt_Conexao.Text))
                        ' The children are created empty here and filled by the shared update code
                        ' below.
                        For Each lvFilho In {"ip", "bd", "user", "password"}
                            lvNo.AppendChild(objXML.CreateElement(lvFilho))
                        Next
                    End If

                    If Not lvNo Is Nothing Then

                        ' Children are read by position, not by name. An existing element with
                        ' fewer than four children gives Nothing from Item, and the InnerText
                        ' assignment then throws into the Catch before anything is saved.
                        lvNo.ChildNodes.Item(0).InnerText = txt_IP.Text
                        lvNo.ChildNodes.Item(1).InnerText = txt_Database.Text
                        lvNo.ChildNodes.Item(2).InnerText = txt_Usuario.Text
                        ' No escaping is done in this branch: the XmlDocument escapes InnerText
                        ' itself when it saves.
                        lvNo.ChildNodes.Item(3).InnerText = lvLerCriptografa.clsCrypto(txt_Senha.Text, True)

                        ' Save rewrites the whole file with the in-memory document, including any
                        ' element that was just added.
                        objXML.Save(lvArquivoXML)
                    End If

                    ' The form is disposed after the update too, so both branches close the dialog
                    ' on success.
                    MyBase.Dispose()
                End If


            End If

        Catch ex As Exception
            ' Exception messages are passed to Trata_Erros rather than rethrown, so a failed save
            ' leaves the typed values on screen.
            Call Trata_Erros(ex.Message)

        End Try

    End Sub

    '------------------------------------------------------------------------------------------------
    ' Caixa de Diagalo atraves do ESC
    '------------------------------------------------------------------------------------------------
    Private Sub frm_Login_Configuracao_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles MyBase.KeyPress
        Try

            ' Asc gives the character code. For example, pressing Enter gives 13, which matches
            ' the first case, and Esc gives 27.
            Select Case Asc(e.KeyChar)
                Case 13 '13 = [Enter]
                    ' Marking Enter as handled stops the key from being processed further by the
                    ' form.
                    e.Handled = True

                Case 27 '27 = [Esc]
                    ' Esc closes without saving, the same as the cancel button.
                    Me.Close()

            End Select

        Catch ex As Exception
            Call Trata_Erros(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Fills the boxes from the saved file when the main form's server box names an existing
    ''' connection; otherwise the boxes keep their designer values.
    ''' </summary>
    Private Sub frm_Login_Configuracao_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        Try


            Dim lvArquivoXML As String
            Dim lvLerCriptografa As Cryptografia
            Dim objXML As XmlDocument
            Dim lvNo As XmlNode

            lvArquivoXML = My.Application.Info.DirectoryPath & "\conexao_gerenciador.xml"

            ' Without a file there is nothing to show yet, and the first save will create it.
            If File.Exists(lvArquivoXML) = False Then
                Exit Sub
            End If

            lvLerCriptografa = New Cryptografia
            objXML = New XmlDocument

            objXML.Load(My.Application.Info.DirectoryPath & "\conexao_gerenciador.xml")

            ' The connection comes from the main form's server box. For example, if that box holds
            ' Loja, the element conection_Loja is searched for anywhere in the document.
            lvNo = objXML.SelectSingleNode("//conection_" & frm_Principal.txt_Servidor.Text)

            If Not lvNo Is Nothing Then

                ' Each pass assigns the same five boxes from the same positions, so the result is
                ' the same as a single pass. An element with no children skips the loop and the
                ' boxes stay unchanged.
                For i As Integer = 0 To lvNo.ChildNodes.Count - 1

                    With lvNo

                        txt_Conexao.Text = frm_Principal.txt_Servidor.Text
                        txt_IP.Text = .ChildNodes.Item(0).InnerText
                        txt_Database.Text = .ChildNodes.Item(1).InnerText
                        txt_Usuario.Text = .ChildNodes.Item(2).InnerText
                        ' The stored password is turned back into plain text, so txt_Senha holds
                        ' the readable value and the next save encrypts it again.
                        txt_Senha.Text = lvLerCriptografa.clsCrypto(.ChildNodes.Item(3).InnerText.ToString(), False)


                    End With

                Next


            End If

        Catch ex As Exception
            Call Trata_Erros(ex.Message)

        End Try




    End Sub

    ''' <summary>
    ''' Closing here saves nothing; only the save button writes the file.
    ''' </summary>
    Private Sub cmd_Cancelar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd_Cancelar.Click
        Try


            Me.Close()

        Catch ex As Exception
            Call Trata_Erros(ex.Message)

        End Try

    End Sub

    '----------------------------------------------------------------------------------------------------------------
    ' Sessão de focos
    '----------------------------------------------------------------------------------------------------------------
    Private Sub txt_Conexao_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txt_Conexao.GotFocus
        ' Each box's GotFocus and LostFocus handlers call ComFocus with a description and 0, then
        ' SemFocus with 1.
        Call ComFocus(txt_Conexao, "Nome da Conexão do Sistema.", 0)
    End Sub

    Private Sub txt_Conexao_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles txt_Conexao.KeyPress
        ' Typed spaces are suppressed because the connection name becomes part of an XML element
        ' name, which cannot contain spaces.
        If e.KeyChar = " "c Then
            e.Handled = True
        End If
    End Sub

    Private Sub txt_Conexao_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txt_Conexao.LostFocus
        Call SemFocus(txt_Conexao, 1)
    End Sub

    '----------------------------------------------------------------------------------------------------------------
    ' Sessão de validações
    '----------------------------------------------------------------------------------------------------------------
    Private Sub txt_Conexao_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt_Conexao.Validating
        Try

            ' A text equal to txt_DescCampo skips validation and leaves whatever message the box
            ' already has.
            If txt_Conexao.Text = txt_DescCampo Then Exit Sub

            ' Blank or whitespace-only text sets the required-field message. Any other text passes
            ' an empty message for the same box, replacing the one set earlier.
            If Trim(txt_Conexao.Text) = "" Then
                Call Provider_Erro(frm_Principal.ErrorProvider, txt_Conexao, "Nome da Conexão é Obrigatório.")
            Else
                Call Provider_Erro(frm_Principal.ErrorProvider, txt_Conexao, "")
            End If

        Catch ex As Exception
            Call Trata_Erros(ex.Message)
        End Try
    End Sub

    '----------------------------------------------------------------------------------------------------------------
    ' Sessão de focos
    '----------------------------------------------------------------------------------------------------------------
    Private Sub txt_IP_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txt_IP.GotFocus
        Call ComFocus(txt_IP, "Endereço/Caminho da Conexão.", 0)
    End Sub

    Private Sub txt_IP_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txt_IP.LostFocus
        Call SemFocus(txt_IP, 1)
    End Sub

    '----------------------------------------------------------------------------------------------------------------
    ' Sessão de validações
    '----------------------------------------------------------------------------------------------------------------
    Private Sub txt_IP_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt_IP.Validating
        Try

            ' The IP, database, user and password Validating handlers follow the same pattern as
            ' the connection-name handler, each with its own message.
            If txt_IP.Text = txt_DescCampo Then Exit Sub

            If Trim(txt_IP.Text) = "" Then
                Call Provider_Erro(frm_Principal.ErrorProvider, txt_IP, "Endereço/Caminho da Conexão é Obrigatório.")
            Else
                Call Provider_Erro(frm_Principal.ErrorProvider, txt_IP, "")
            End If

        Catch ex As Exception
            Call Trata_Erros(ex.Message)
        End Try
    End Sub

    '----------------------------------------------------------------------------------------------------------------
    ' Sessão de focos
    '----------------------------------------------------------------------------------------------------------------
    Private Sub txt_Database_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txt_Database.GotFocus
        Call ComFocus(txt_Database, "Nome da Base de Dados.", 0)
    End Sub

    Private Sub txt_Database_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txt_Database.LostFocus
        Call SemFocus(txt_Database, 1)
    End Sub

    '----------------------------------------------------------------------------------------------------------------
    ' Sessão de validações
    '----------------------------------------------------------------------------------------------------------------
    Private Sub txt_Database_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt_Database.Validating
        Try

            If txt_Database.Text = txt_DescCampo Then Exit Sub

            If Trim(txt_Database.Text) = "" Then
                Call Provider_Erro(frm_Principal.ErrorProvider, txt_Database, "Nome da Base de Dados é Obrigatório.")
            Else
                Call Provider_Erro(frm_Principal.ErrorProvider, txt_Database, "")
            End If

        Catch ex As Exception
            Call Trata_Erros(ex.Message)
        End Try
    End Sub

    '----------------------------------------------------------------------------------------------------------------
    ' Sessão de focos
    '----------------------------------------------------------------------------------------------------------------
    Private Sub txt_Usuario_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txt_Usuario.GotFocus
        Call ComFocus(txt_Usuario, "Nome do Usuário do Banco de Dados.", 0)
    End Sub

    Private Sub txt_Usuario_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txt_Usuario.LostFocus
        Call SemFocus(txt_Usuario, 1)
    End Sub

    '----------------------------------------------------------------------------------------------------------------
    ' Sessão de validações
    '----------------------------------------------------------------------------------------------------------------
    Private Sub txt_Usuario_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt_Usuario.Validating
        Try

            If txt_Usuario.Text = txt_DescCampo Then Exit Sub

            If Trim(txt_Usuario.Text) = "" Then
                Call Provider_Erro(frm_Principal.ErrorProvider, txt_Usuario, "Nome do Usuário do Banco de Dados.")
            Else
                Call Provider_Erro(frm_Principal.ErrorProvider, txt_Usuario, "")
            End If

        Catch ex As Exception
            Call Trata_Erros(ex.Message)
        End Try
    End Sub

    '----------------------------------------------------------------------------------------------------------------
    ' Sessão de focos
    '----------------------------------------------------------------------------------------------------------------
    Private Sub txt_Senha_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txt_Senha.GotFocus
        Call ComFocus(txt_Senha, "Senha do Usuário do Banco de Dados.", 0)
    End Sub

    Private Sub txt_Senha_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txt_Senha.LostFocus
        Call SemFocus(txt_Senha, 1)
    End Sub

    '----------------------------------------------------------------------------------------------------------------
    ' Sessão de validações
    '----------------------------------------------------------------------------------------------------------------
    Private Sub txt_Senha_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt_Senha.Validating
        Try

            If txt_Senha.Text = txt_DescCampo Then Exit Sub

            If Trim(txt_Senha.Text) = "" Then
                Call Provider_Erro(frm_Principal.ErrorProvider, txt_Senha, "Senha do Usuário do Banco de Dados.")
            Else
                Call Provider_Erro(frm_Principal.ErrorProvider, txt_Senha, "")
            End If

        Catch ex As Exception
            Call Trata_Erros(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Tests the values as typed, including the plain-text password, and does not read from or
    ''' write to the XML file.
    ''' </summary>
    Private Sub btn_Testar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_Testar.Click
        Try

            Dim lvConexao As String

            ' The provider is SQLOLEDB, so the IP box is used as the SQL Server data source and
            ' the database box as the initial catalog.
            lvConexao = "Provider=SQLOLEDB.1;Password = " & txt_Senha.Text & ";Persist Security Info = True; User ID = " & txt_Usuario.Text & " ;Initial Catalog = " & txt_Database.Text & "; Data Source = " & txt_IP.Text

            ' CnBanco is a shared connection, so an open session is closed first, because its
            ' connection string can only be set while it is closed.
            If CnBanco.State = ADODB.ObjectStateEnum.adStateOpen Then Call CnBanco.Close()

            ' ADO reads both timeouts in seconds, so the test waits up to 120 seconds to connect
            ' and the same limit applies to later commands on this connection.
            CnBanco.ConnectionTimeout = 120
            CnBanco.CommandTimeout = 120
            CnBanco.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            CnBanco.ConnectionString = lvConexao
            ' A failed Open throws into the Catch, so the success message is skipped. A successful
            ' Open leaves CnBanco open with these settings after the handler ends.
            CnBanco.Open()

            ' Only the local string is cleared. The password is still in txt_Senha and in the
            ' connection's ConnectionString.
            lvConexao = String.Empty

            MsgBox("Teste de Conexão Realizado com Sucesso.", MsgBoxStyle.Information, My.Application.Info.Title)

        Catch ex As Exception
            ' Provider or login errors reach the user through Trata_Erros with the exception
            ' message.
            Call Trata_Erros(ex.Message)
        End Try
    End Sub
End Class
