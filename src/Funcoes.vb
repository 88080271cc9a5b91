Imports ADODB
Imports ADODB.Field
Imports System.ComponentModel
Imports System.Net
Imports System.Management
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Security.Cryptography
Imports Mivorio.Empresarial.Utilitarios.Seguranca
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.OleDb

''' <summary>
''' Shared helpers for the application. The database helpers build a SQL string from their
''' arguments, open a client-side ADO recordset on the shared connection CnBanco, read one named
''' column of the first row and close it. The input helpers filter key codes and expand dates and
''' times typed into controls, marking bad values through frm_Principal.ErrorProvider. The text
''' helpers cover a one-step character shift, CPF and e-mail checks, HTML-to-text conversion, money
''' amounts in Portuguese words, MD5 hashing and certificate lookup. Many helpers send failures to
''' Trata_Erros and then return the type's default value. Some write progress text to
''' frm_Principal.st_Menu and call Application.DoEvents so the status bar repaints before a query
''' blocks the UI thread.
''' </summary>
Module Funcoes

#Region " Teclas de Função "

    ''' <summary>
    ''' Maps a function-key name to its numeric key code and is the inverse of
    ''' Busca_Descricao_Tecla. Matching is exact and case-sensitive, so "f1", or any name outside F1
    ''' to F12, leaves Codigo_Tecla at its Byte default and the function returns 0.
    ''' </summary>
    Public Function Busca_CodTecla(ByVal Tecla As String) As Byte

        Dim Codigo_Tecla As Byte

        Try
            ''''''''''''''''''''''''''''''''''''''''
            ' TECLAS DE FUNÇÃO
            ''''''''''''''''''''''''''''''''''''''''
            Select Case Tecla

                ' Codes rise by one per key, from 112 for F1 to 123 for F12; keep this table in
                ' step with the one in Busca_Descricao_Tecla.
                Case "F1" : Codigo_Tecla = 112
                Case "F2" : Codigo_Tecla = 113
                Case "F3" : Codigo_Tecla = 114
                Case "F4" : Codigo_Tecla = 115
                Case "F5" : Codigo_Tecla = 116
                Case "F6" : Codigo_Tecla = 117
                Case "F7" : Codigo_Tecla = 118
                Case "F8" : Codigo_Tecla = 119
                Case "F9" : Codigo_Tecla = 120
                Case "F10" : Codigo_Tecla = 121
                Case "F11" : Codigo_Tecla = 122
                Case "F12" : Codigo_Tecla = 123

            End Select

        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

        ' The return sits after the Try block, so the unmatched and error paths both return the 0
        ' default.
        Return Codigo_Tecla

    End Function

#End Region

#Region " Busca_Count "

    ''' <summary>
    ''' Counts the rows of Tabela that satisfy an optional SQL condition by running SELECT COUNT(*)
    ''' on CnBanco and reading the TOTAL alias. An empty table name returns 0 without querying. A
    ''' failed query reports the message and the method name to Trata_Erros and returns 0, the Long
    ''' default.
    ''' </summary>
    Public Function Busca_Count(ByVal Tabela As String, ByVal Filtro As String) As Long

        Dim sql As String
        Dim Result_Filtro As String

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' VERIFICA PARAMETROS NECESSÁRIOS
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Len(Tabela) = 0 Then
                Busca_Count = 0
                Exit Function
            End If

            ' A new Recordset is created on each call, so concurrent callers never share cursor
            ' state.
            Dim Rst As New Recordset
            Dim Vl_Count As Long = 0

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' DEFINE PARAMETROS DO RECORDSET
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Rst.ActiveConnection = CnBanco
            ' A client-side cursor fetches the single result row into memory; each recordset
            ' helper in this module uses the same setup.
            Rst.CursorLocation = CursorLocationEnum.adUseClient

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' MONTA SQL COM FILTRO
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Trim(Filtro) <> "" Then
                ' Filtro is appended verbatim after WHERE, so it must be a complete SQL condition
                ' such as CD_FILIAL = 3. A blank or whitespace-only filter takes the Else branch
                ' and counts the whole table.
                Result_Filtro = " WHERE " & Filtro

                sql = "SELECT COUNT(*) AS TOTAL " & _
                      "FROM " & Tabela & Result_Filtro
            Else
                sql = "SELECT COUNT(*) AS TOTAL " & _
                      "FROM " & Tabela
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' ABRE RECORDSET
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Rst.Open(sql, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

            ' The SQL text is cleared once the recordset is open, because only the result is
            ' needed from here on.
            sql = String.Empty

            ' COUNT(*) returns exactly one row even when nothing matches, so TOTAL can be read
            ' without an EOF check; zero matches give 0.
            Vl_Count = Rst.Fields("TOTAL").Value

            Rst.Close()


            ''''''''''''''''''''
            ' RETORNO NORMAL
            ''''''''''''''''''''
            Busca_Count = Vl_Count

        Catch ex As Exception

            ' The method name is appended so the error text says which helper failed.
            Trata_Erros(ex.Message & vbNewLine & "Natureza do Evento: " & System.Reflection.MethodBase.GetCurrentMethod().Name)

        End Try

    End Function

#End Region

#Region " Busca_Count_diversos "

    ''' <summary>
    ''' Builds the same query and follows the same return rules as Busca_Count: COUNT(*) over Tabela
    ''' with an optional verbatim WHERE condition, and 0 for an empty table name or on failure.
    ''' </summary>
    Public Function Busca_Count_diversos(ByVal Tabela As String, ByVal Filtro As String) As Long

        Dim sql As String
        Dim Result_Filtro As String

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' VERIFICA PARAMETROS NECESSÁRIOS
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Len(Tabela) = 0 Then
                Busca_Count_diversos = 0
                Exit Function
            End If

            Dim Rst As New Recordset
            Dim Vl_Count As Long = 0

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' DEFINE PARAMETROS DO RECORDSET
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Rst.ActiveConnection = CnBanco
            Rst.CursorLocation = CursorLocationEnum.adUseClient

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' MONTA SQL COM FILTRO
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Trim(Filtro) <> "" Then
                Result_Filtro = " WHERE " & Filtro

                sql = "SELECT COUNT(*) AS TOTAL " & _
                      "FROM " & Tabela & Result_Filtro
            Else
                sql = "SELECT COUNT(*) AS TOTAL " & _
                      "FROM " & Tabela
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' ABRE RECORDSET
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Rst.Open(sql, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

            sql = String.Empty

            Vl_Count = Rst.Fields("TOTAL").Value

            Rst.Close()


            ''''''''''''''''''''
            ' RETORNO NORMAL
            ''''''''''''''''''''
            Busca_Count_diversos = Vl_Count

        Catch ex As Exception

            Trata_Erros(ex.Message & vbNewLine & "Natureza do Evento: " & System.Reflection.MethodBase.GetCurrentMethod().Name)

        End Try

    End Function

#End Region

#Region " Busca_Descricao_Tecla "

    ''' <summary>
    ''' Turns a key code back into its label: codes 112 to 123 give "F1" to "F12". Any other code
    ''' leaves the result at Nothing, the String default.
    ''' </summary>
    Public Function Busca_Descricao_Tecla(ByVal Cd_Tecla As Integer) As String

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' VERIFICA TECLA DE FUNÇÃO
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Select Case Cd_Tecla

                Case 112 : Busca_Descricao_Tecla = "F1"
                Case 113 : Busca_Descricao_Tecla = "F2"
                Case 114 : Busca_Descricao_Tecla = "F3"
                Case 115 : Busca_Descricao_Tecla = "F4"
                Case 116 : Busca_Descricao_Tecla = "F5"
                Case 117 : Busca_Descricao_Tecla = "F6"
                Case 118 : Busca_Descricao_Tecla = "F7"
                Case 119 : Busca_Descricao_Tecla = "F8"
                Case 120 : Busca_Descricao_Tecla = "F9"
                Case 121 : Busca_Descricao_Tecla = "F10"
                Case 122 : Busca_Descricao_Tecla = "F11"
                Case 123 : Busca_Descricao_Tecla = "F12"

            End Select

        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

#End Region

#Region " Busca_Identity "

    Public Function Busca_Identity(ByVal Tabela As String) As Long

        Dim Sql As String

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' VERIFICA SE TABELA FOI INFORMADA
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Len(Tabela) = 0 Then
                Exit Function
            End If

            ' A fresh recordset is created per call; the identity itself comes from the session of
            ' CnBanco, not from this object.
            Dim Rst As New Recordset

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' DEFINE PARAMETROS DO RECORDSET
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Rst.ActiveConnection = CnBanco
            Rst.CursorLocation = CursorLocationEnum.adUseClient

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' MONTA SQL COM FILTRO
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Sql = "SELECT @@IDENTITY AS CD_IDENTY "

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' ABRE RECORDSET
            ''''''''''''''''''''''''''''''''''''''''''
            Rst.Open(Sql, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

            Sql = String.Empty

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' RETORNO NORMAL
            ''''''''''''''''''''''''''''''''''''''''''
            Busca_Identity = Rst.Fields("CD_IDENTY").Value

            Rst.Close()

        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

#End Region

#Region " Busca_MaxItem "

    ''' <summary>
    ''' Returns the next sequential value for a column: the largest Campo in Tabela, optionally
    ''' limited by a verbatim WHERE condition, plus one. ISNULL turns the MAX of an empty set into
    ''' 0, so a table or filter with no rows yields 1, and a current maximum of 41 yields 42. An
    ''' empty table name or a failed query returns 0.
    ''' </summary>
    Public Function Busca_MaxItem(ByVal Campo As String, _
                                  ByVal Tabela As String, _
                                  ByVal Filtro As String) As Long

        Dim Result_Filtro As String
        Dim Sql As String

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' VERIFICA SE TABELA FOI INFORMADA
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Len(Tabela) = 0 Then
                Exit Function
            End If

            ' Campo and Tabela are placed into the SQL text as given, so they must be valid column
            ' and table names.
            Dim Rst As New Recordset

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' DEFINE PARAMETROS DO RECORDSET
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Rst.ActiveConnection = CnBanco
            Rst.CursorLocation = CursorLocationEnum.adUseClient

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' MONTA SQL COM FILTRO
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Trim(Filtro) <> "" Then
                Result_Filtro = " WHERE " & Filtro

                Sql = "SELECT ISNULL(MAX(" & Campo & "),0) AS MAX " & _
                      "FROM " & Tabela & Result_Filtro
            Else
                Sql = "SELECT ISNULL(MAX(" & Campo & "),0) AS MAX " & _
                      "FROM " & Tabela
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' ABRE RECORDSET
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Rst.Open(Sql, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

            Sql = String.Empty

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' RETORNO NORMAL
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Busca_MaxItem = Rst.Fields("MAX").Value + 1

            Rst.Close()
            Rst = Nothing


        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

#End Region

#Region " Busca_RecordCount "

    ''' <summary>
    ''' Answers whether at least one row of Tabela matches Filtro, by counting the matches and
    ''' testing the count against zero. Unlike Busca_Count, WHERE is always appended, so Filtro must
    ''' be a non-empty condition. With a blank filter the statement is incomplete: the error goes to
    ''' Trata_Erros and the function returns False, the Boolean default.
    ''' </summary>
    Public Function Busca_RecordCount(ByVal Tabela As String, _
                                      ByVal Filtro As String) As Boolean

        Dim Sql As String

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' VERIFICA SE TABELA FOI INFORMADA
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Len(Tabela) = 0 Then
                Exit Function
            End If

            Dim Rst As New Recordset

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' DEFINE PARAMETROS DO RECORDSET
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Rst.ActiveConnection = CnBanco
            Rst.CursorLocation = CursorLocationEnum.adUseClient

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' MONTA SQL COM FILTRO
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Sql = "SELECT COUNT(*) AS TOTAL " & _
                  "FROM " & Tabela & " WHERE " & Filtro

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' ABRE RECORDSET
            ''''''''''''''''''''''''''''''''''''''''''
            Rst.Open(Sql, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

            Sql = String.Empty

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' RETORNO NORMAL
            ''''''''''''''''''''''''''''''''''''''''''
            If Rst.Fields("TOTAL").Value = 0 Then
                ' The recordset is closed on both exit paths, before the early return here and
                ' again before the True result below.
                Rst.Close()
                Busca_RecordCount = False
                Exit Function
            End If

            Rst.Close()
            Busca_RecordCount = True

        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

#End Region

#Region " Busca_DataHora_Servidor "

    ''' <summary>
    ''' Reads the database server's clock with GETDATE(), so the time comes from the server rather
    ''' than the local machine. Comando selects the part: 1 is the date, 2 is hours and minutes, 3
    ''' is hours, minutes and seconds, 4 is the date and time. The formatted text is converted back
    ''' to the Date return type, so a date-only result carries midnight and a time-only result
    ''' carries the Date type's default day. Any other Comando returns the Date default.
    ''' </summary>
    Public Function Busca_DataHora_Servidor(ByVal Comando As Byte, _
                                            Optional atualizarStatus As Boolean = False) As Date

        Dim Sql As String

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' INICIALIZA MENSAGEM DE PESQUISA
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If atualizarStatus Then
                ' The status message is shown only when atualizarStatus is set. DoEvents lets the
                ' label repaint before the query blocks the UI thread.
                frm_Principal.st_Menu.Text = "Aguarde... Pesquisando Data e Hora do Servidor."

                Application.DoEvents()
            End If

            ' A new recordset is created for each call to this helper.
            Dim rst As New Recordset

            ''''''''''''''''''''''''''''''''''
            ' DEFINE PARAMETROS DO RECORDSET
            ''''''''''''''''''''''''''''''''''
            rst.ActiveConnection = CnBanco
            rst.CursorLocation = CursorLocationEnum.adUseClient

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' MONTA SQL COM FILTRO
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Sql = "SELECT GETDATE() As DT_SERVIDOR"

            ''''''''''''''''''''''''''''''''''''
            ' ABRE RECORDSET
            ''''''''''''''''''''''''''''''''''''
            rst.Open(Sql, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

            Sql = String.Empty

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' VERIFICA SE VAI RETORNAR SÓ A DATA OU SÓ A HORA
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Select Case Comando

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' RETORNA SOMENTE A DATA
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Case 1 : Busca_DataHora_Servidor = Format(rst.Fields("DT_SERVIDOR").Value, "dd/MM/yyyy")

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' RETORNA SOMENTE A HORA
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Case 2 : Busca_DataHora_Servidor = Format(rst.Fields("DT_SERVIDOR").Value, "HH:mm")

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' RETORNA HORA COM MINUTOS E SEGUNDOS
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Case 3 : Busca_DataHora_Servidor = Format(rst.Fields("DT_SERVIDOR").Value, "HH:mm:ss")

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' RETORNA DATA E HORA
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Case 4 : Busca_DataHora_Servidor = Format(rst.Fields("DT_SERVIDOR").Value, "dd/MM/yyyy HH:mm:ss")

                ''''''''''''''''''''''''''''''''''''''''
                ' SE INFORMAR QUALQUER OUTRO COMANDO
                ' FECHAMOS TUDO NORMALMENTE
                ''''''''''''''''''''''''''''''''''''''''
                Case Else : rst.Close() : rst = Nothing

                    ''''''''''''''''''''''''''''''''''''''''''
                    ' MUDA MENSAGEM DO STATUS DA PESQUISA
                    ''''''''''''''''''''''''''''''''''''''''''
                    If atualizarStatus Then
                        frm_Principal.st_Menu.Text = "Pronto."
                    End If

            End Select

        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

#End Region

#Region " Verifica_UF "

    ''' <summary>
    ''' Tells whether a branch (filial) and an entity lie in the same UF. Two queries reuse one
    ''' recordset. The first follows the filial to its own entity and that entity's city to get the
    ''' filial's UF. The second follows the given entity to its city. Returns True only when the two
    ''' UF strings are equal. If either lookup finds no row, reading DS_UF raises an ADO error,
    ''' which goes to Trata_Erros, and the result is False.
    ''' </summary>
    Public Function Verifica_UF(ByVal Cd_Filial As Integer, _
                                ByVal Cd_Entidade As Integer) As Boolean

        Dim UF_Filial As String
        Dim UF_Cliente As String
        Dim Sql As String


        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' INICIALIZA MENSAGEM DE PESQUISA
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            frm_Principal.st_Menu.Text = "Aguarde... Verificando UF da Entidade / Filial."

            ' DoEvents lets the status text paint before the two queries run.
            Application.DoEvents()

            ' A single recordset object serves both lookups; it must be closed between them before
            ' it can be reopened.
            Dim rst As New ADODB.Recordset

            ''''''''''''''''''''''''''''''''''
            ' DEFINE PARAMETROS DO RECORDSET
            ''''''''''''''''''''''''''''''''''
            rst.ActiveConnection = CnBanco
            rst.CursorLocation = CursorLocationEnum.adUseClient

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' MONTA SQL COM FILTRO
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Sql = "SELECT dbo.TBL_ENDERECO_CIDADES.DS_UF " & _
                  "FROM dbo.TBL_EMPRESAS_FILIAIS INNER JOIN dbo.TBL_ENTIDADES ON dbo.TBL_EMPRESAS_FILIAIS.CD_ENTIDADE = dbo.TBL_ENTIDADES.CD_ENTIDADE " & _
                  "INNER JOIN dbo.TBL_ENDERECO_CIDADES ON dbo.TBL_ENTIDADES.CD_CIDADE = dbo.TBL_ENDERECO_CIDADES.CD_CIDADE " & _
                  "WHERE (dbo.TBL_EMPRESAS_FILIAIS.CD_FILIAL = " & Cd_Filial & ")"

            ''''''''''''''''''''''''''''''''''''
            ' ABRE RECORDSET
            ''''''''''''''''''''''''''''''''''''
            rst.Open(Sql, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

            Sql = String.Empty

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' CARREGA UF DA FILIAL
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            UF_Filial = rst.Fields("DS_UF").Value

            ' Closing here lets the same Recordset be reopened with the entity query below.
            rst.Close()

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' MONTA SQL PARA PEGAR UF DA ENTIDADE
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Sql = "SELECT dbo.TBL_ENDERECO_CIDADES.DS_UF " & _
                  "FROM dbo.TBL_ENTIDADES INNER JOIN dbo.TBL_ENDERECO_CIDADES ON dbo.TBL_ENTIDADES.CD_CIDADE = dbo.TBL_ENDERECO_CIDADES.CD_CIDADE " & _
                  "WHERE (dbo.TBL_ENTIDADES.CD_ENTIDADE = " & Cd_Entidade & ")"

            ''''''''''''''''''''''''''''''''''''''''''
            ' ABRE RECORDSET
            ''''''''''''''''''''''''''''''''''''''''''
            rst.Open(Sql, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

            Sql = String.Empty

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' PEGA UF DA ENTIDADE
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            UF_Cliente = rst.Fields("DS_UF").Value

            rst.Close()

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' VERIFICA SE AS UFS SÃO IGUAIS
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If UF_Cliente = UF_Filial Then
                Verifica_UF = True
            Else
                Verifica_UF = False
            End If

        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

#End Region

#Region " get_IE "

    ''' <summary>
    ''' Reports whether the entity has a state registration number (NR_IE). NULL and whitespace-only
    ''' values both count as missing and give False. A failed query also gives False, after
    ''' Trata_Erros.
    ''' </summary>
    Public Function get_IE(ByVal Cd_Entidade As Integer) As Boolean

        Dim IE_Entidade As String
        Dim Sql As String


        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' INICIALIZA MENSAGEM DE PESQUISA
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            frm_Principal.st_Menu.Text = "Aguarde... Verificando se Entidade possui Inscrição Estadual."

            Application.DoEvents()

            ' A fresh recordset is used for this single-column lookup.
            Dim rst As New ADODB.Recordset

            ''''''''''''''''''''''''''''''''''''''''''
            ' DEFINE PARAMETROS DO RECORDSET
            ''''''''''''''''''''''''''''''''''''''''''
            rst.ActiveConnection = CnBanco
            rst.CursorLocation = CursorLocationEnum.adUseClient

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' MONTA SQL PARA PEGAR IE DA ENTIDADE
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Sql = "SELECT NR_IE " & _
                  "FROM DBO.TBL_ENTIDADES " & _
                  "WHERE (CD_ENTIDADE = " & Cd_Entidade & ")"

            ''''''''''''''''''''''''''''''''''''''''''
            ' ABRE RECORDSET
            ''''''''''''''''''''''''''''''''''''''''''
            rst.Open(Sql, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

            Sql = String.Empty

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' PEGA IE DA ENTIDADE
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Not IsDBNull(rst.Fields("NR_IE").Value) Then
                IE_Entidade = rst.Fields("NR_IE").Value
            Else
                IE_Entidade = ""
            End If

            ' The recordset is released before the decision below, which only needs the copied
            ' string.
            rst.Close()
            rst = Nothing

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' VERIFICA SE A ENTIDADE POSSUI IE
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Trim(IE_Entidade) <> "" Then
                get_IE = True
            Else
                get_IE = False
            End If

        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

#End Region

#Region " Configura_Relatorio "

    ''' <summary>
    ''' Resolves the full path of a report file under the application folder's rpt directory. Estilo
    ''' 1 looks in rpt\Grafico and Estilo 2 in rpt\Texto. Each falls back to rpt\Personalizado when
    ''' the file is absent there. Estilo 0, values above 2, a missing file and any error all give an
    ''' empty string, so callers should test for "" before loading a report.
    ''' </summary>
    Public Function Configura_Relatorio(ByVal Estilo As Byte, _
                                        ByVal Relatorio As String) As String

        Try
            Select Case Estilo

                ' LISTAGEM
                Case 0 : Configura_Relatorio = ""

                ' GRAFICO
                Case 1

                    ' Dir returns an empty string when no matching file exists, so a length above
                    ' zero means the file is present. When both folders hold a file with that
                    ' name, the first folder checked wins.
                    If Len(Dir(My.Application.Info.DirectoryPath & "\rpt\Grafico\" & Relatorio, FileAttribute.Normal)) > 0 Then
                        Configura_Relatorio = My.Application.Info.DirectoryPath & "\rpt\Grafico\" & Relatorio
                    ElseIf Len(Dir(My.Application.Info.DirectoryPath & "\rpt\Personalizado\" & Relatorio, FileAttribute.Normal)) > 0 Then
                        Configura_Relatorio = My.Application.Info.DirectoryPath & "\rpt\Personalizado\" & Relatorio
                    Else
                        Configura_Relatorio = ""
                    End If

                ' TEXTO
                Case 2

                    ' The text-report search follows the same order as the chart branch: its own
                    ' folder first, then Personalizado.
                    If Len(Dir(My.Application.Info.DirectoryPath & "\rpt\Texto\" & Relatorio, FileAttribute.Normal)) > 0 Then
                        Configura_Relatorio = My.Application.Info.DirectoryPath & "\rpt\Texto\" & Relatorio
                    ElseIf Len(Dir(My.Application.Info.DirectoryPath & "\rpt\Personalizado\" & Relatorio, FileAttribute.Normal)) > 0 Then
                        Configura_Relatorio = My.Application.Info.DirectoryPath & "\rpt\Personalizado\" & Relatorio
                    Else
                        Configura_Relatorio = ""
                    End If

                ' OPÇÕES INVÁLIDAS
                Case Is > 2 : Configura_Relatorio = ""

            End Select

        Catch ex As Exception

            ' Errors here are mapped to "" without calling Trata_Erros.
            Configura_Relatorio = ""

        End Try

    End Function

#End Region

#Region " Criptografia "

    ''' <summary>
    ''' Reverses Encryptar by lowering each character's code by one, so "bcd" becomes "abc".
    ''' Asc(Mid(Texto, Controle)) reads the character at position Controle, because Mid without a
    ''' length returns the rest of the string and Asc looks only at its first character. An empty
    ''' Texto skips the loop, and the function returns Nothing because NovaSenha is never assigned.
    ''' </summary>
    Public Function Decryptar(ByVal Texto As String) As String

        Dim Ascii As Integer
        Dim Controle As Integer
        Dim NovaSenha As String

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' FUNÇÃO PARA DESCRIPTAR TEXTO
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            For Controle = 1 To Len(Texto)
                Ascii = Asc(Mid(Texto, Controle))
                NovaSenha &= Chr(Ascii - 1)
            Next

            Decryptar = NovaSenha

        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Raises each character's code by one, so "abc" becomes "bcd"; Decryptar undoes it. Text
    ''' stored with this function must be read back through Decryptar. An empty input returns
    ''' Nothing.
    ''' </summary>
    Public Function Encryptar(ByVal Texto As String) As String

        Dim Ascii As Integer
        Dim Controle As Integer
        Dim NovaSenha As String

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' FUNÇÃO PARA ENCRIPTAR O TEXTO
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            For Controle = 1 To Len(Texto)
                Ascii = Asc(Mid(Texto, Controle))
                NovaSenha &= Chr(Ascii + 1)
            Next

            Encryptar = NovaSenha

        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

#End Region

#Region " Formata_Data_Hora "

    ''' <summary>
    ''' Normalizes a typed time into H:mm:ss or HH:mm:ss, writes it to CP_Data, and sets or clears
    ''' the control's error on frm_Principal.ErrorProvider. The Boolean outcome is stored in the
    ''' String return type, so callers receive "True" or "False".
    ''' </summary>
    Public Function Format_Hora(ByVal CP_Data As Control, _
                                ByVal Hora As String) As String

        Try
            ' Colons are stripped first, so "14:30" and "1430" are measured and padded alike by
            ' the length tests below.
            Hora = Replace(Hora, ":", "")

            ' Each branch keys off the digit count only; the digits themselves are range-checked
            ' later by IsDate.
            If Len(Hora) = 1 Then
                Hora &= "0:00:00"
            ElseIf Len(Hora) = 2 Then
                Hora &= ":00:00"
            ElseIf Len(Hora) = 3 Then
                ' Three digits are read as a two-digit hour plus the tens of the minutes: "143"
                ' becomes "14:30:00".
                Hora = Mid(Hora, 1, 2) & ":" & Mid(Hora, 3, 1) & "0:00"
            ElseIf Len(Hora) = 4 Then
                ' Four digits are hours and minutes: "1430" becomes "14:30:00".
                Hora = Mid(Hora, 1, 2) & ":" & Mid(Hora, 3, 2) & ":00"
            ElseIf Len(Hora) = 5 Then
                ' Five digits take a one-digit hour: "93015" becomes "9:30:15".
                Hora = Mid(Hora, 1, 1) & ":" & Mid(Hora, 2, 2) & ":" & Mid(Hora, 4, 2)
            ElseIf Len(Hora) = 6 Then
                ' Six digits give HH:mm:ss directly: "143015" becomes "14:30:15". Longer input is
                ' passed on unchanged and depends on IsDate alone.
                Hora = Mid(Hora, 1, 2) & ":" & Mid(Hora, 3, 2) & ":" & Mid(Hora, 5, 2)
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' DEFINE SE PASSOU UMA HORA VALIDA
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If IsDate(Hora) Then

                ' At most eight characters, the HH:mm:ss width, are written back to the control.
                CP_Data.Text = Mid(Hora, 1, 8)

                ' An empty message clears any error set earlier by the invalid branch.
                Provider_Erro(frm_Principal.ErrorProvider, CP_Data, "")

                Format_Hora = True

            Else

                Provider_Erro(frm_Principal.ErrorProvider, CP_Data, "A Hora Informada é Inválida.")

                Format_Hora = False

            End If

        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Expands shorthand dates typed into CP_Data and validates them. Accepted forms are: four
    ''' digits, read as DDMM and completed with the year of the server's date; six digits, read as
    ''' DDMMYY; eight characters, read as DDMMYYYY unless already slashed as DD/MM/YY; and longer
    ''' text with slashes at positions 3 and 6. Fewer than four characters, or exactly five, are
    ''' rejected at once; seven characters go straight to IsDate. The Boolean outcome is returned as
    ''' "True" or "False" text.
    ''' </summary>
    Public Function Format_Data(ByVal CP_Data As Control, _
                                ByVal Data As String) As String

        Dim Cont As Integer


        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' DEFINE SE PASSOU PARAMETRO NECESSÁRIO
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' verifica o tamanho minimo necessario
            Cont = Len(Data)

            ' Inputs shorter than the DDMM minimum set the control's error and return before any
            ' parsing.
            If Cont < 4 Then

                ' envia mensagem para digitar dados minimo
                Provider_Erro(frm_Principal.ErrorProvider, CP_Data, "Digite pelo menos o dia e mês desejado.")

                Format_Data = False

                Exit Function

                ' verifica se possui 4 caracteres
            ElseIf Cont = 4 Then

                ' preenche com dia e mes do sistema
                Data = Mid(Data, 1, 2) & "/" & Mid(Data, 3, 2) & "/" & Year(Busca_DataHora_Servidor(1))

                ' verifica se tem 5 digitos
            ElseIf Cont = 5 Then

                ' Five characters fit no supported shape, so they get the same message as the
                ' too-short case.
                Provider_Erro(frm_Principal.ErrorProvider, CP_Data, "Digite pelo menos o dia e mês desejado.")

                Format_Data = False

                Exit Function

                ' verifica se contem DDMMAA
            ElseIf Cont = 6 Then

                ' inclui UMA data com o formato padrao
                Data = Mid(Data, 1, 2) & "/" & Mid(Data, 3, 2) & "/" & Mid(Data, 5, 2)

                ' verifica se contem DDMMAAAA
            ElseIf Cont = 8 Then

                ' Eight characters with slashes at positions 3 and 6 are already DD/MM/YY;
                ' otherwise slashes are inserted to turn DDMMYYYY into DD/MM/YYYY.
                If Mid(Data, 3, 1) = "/" And _
                        Mid(Data, 6, 1) = "/" Then

                    Data = Data

                Else

                    Data = Left(Data, 2) & "/" & Mid(Data, 3, 2) & "/" & Right(Data, 4)

                End If

                ' verifica tamanho valido maior que 8, que contem / /
            ElseIf Cont > 8 Then

                ' Longer text is accepted only when it is already slashed at positions 3 and 6;
                ' anything else is rejected without reaching IsDate.
                If Mid(Data, 3, 1) = "/" And _
                        Mid(Data, 6, 1) = "/" Then

                    Data = Data

                Else

                    Provider_Erro(frm_Principal.ErrorProvider, CP_Data, "Digite pelo menos o dia e mês desejado.")

                    Format_Data = False

                    Exit Function

                End If

            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' DEFINE SE PASSOU UMA DATA E VALIDA
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If IsDate(Data) Then

                ' CDate followed by Format turns a two-digit year or a loosely typed value into
                ' the four-digit dd/MM/yyyy text shown in the control.
                CP_Data.Text = Format(CDate(Data), "dd/MM/yyyy")

                Provider_Erro(frm_Principal.ErrorProvider, CP_Data, "")

                Format_Data = True


                ''''''''''''''''''''
                ' DATA INVÁLIDA
                ''''''''''''''''''''
            Else

                Provider_Erro(frm_Principal.ErrorProvider, CP_Data, "A Data Informada é Inválida.")

                Format_Data = False

            End If

        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

#End Region

#Region " Letras "

    ''' <summary>
    ''' Returns one character in upper case as a String; Char.ToUpper applies the current culture's
    ''' casing rules.
    ''' </summary>
    Public Function Letras(ByVal Texto As Char) As String

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' SO ACEITA LETRAS MAIUSCULAS
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Letras = Char.ToUpper(Texto)

        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

#End Region

#Region " Numeros "

    ''' <summary>
    ''' Filters a key code. Digits (48 to 57), Backspace (8) and Esc (27) come back unchanged; any
    ''' other code returns 0, which the caller can use to discard the key.
    ''' </summary>
    Public Function Numeros(ByVal Codigo As Integer) As Integer

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' SO ACEITA NÚMEROS
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Backspace
            If Codigo = 8 Then
                Numeros = Codigo

                ' Esc
            ElseIf Codigo = 27 Then
                Numeros = Codigo

                ' Números
            ElseIf (Codigo < 48) Or (Codigo > 57) Then
                Numeros = 0
            Else
                Numeros = Codigo
            End If

        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Uses the same filter as Numeros and also lets the comma (44) through, for numbers typed with
    ''' a decimal comma.
    ''' </summary>
    Public Function NumerosD(ByVal Codigo As Integer) As Integer

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' SO ACEITA NÚMEROS E VURGULA
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Backspace
            If Codigo = 8 Then
                NumerosD = Codigo

                ' Esc
            ElseIf Codigo = 27 Then
                NumerosD = Codigo

                ' Vírgula
            ElseIf Codigo = 44 Then
                NumerosD = Codigo

                ' Números
            ElseIf (Codigo < 48) Or (Codigo > 57) Then
                NumerosD = 0
            Else
                NumerosD = Codigo
            End If

        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Uses the same filter as Numeros and also lets the semicolon (59) through.
    ''' </summary>
    Public Function NumerosP(ByVal Codigo As Integer) As Integer

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' SO ACEITA NÚMEROS E PONTO E VIRGULA
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Backspace
            If Codigo = 8 Then
                NumerosP = Codigo

                ' Esc
            ElseIf Codigo = 27 Then
                NumerosP = Codigo

                ' ;
            ElseIf Codigo = 59 Then
                NumerosP = Codigo

                ' Números
            ElseIf (Codigo < 48) Or (Codigo > 57) Then
                NumerosP = 0
            Else
                NumerosP = Codigo
            End If

        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

#End Region

#Region " TrataErro_Grids "

    ''' <summary>
    ''' Maps an error number from a grid operation to a user message. 547, 2627 and 6159 show a
    ''' critical message box and return 0, meaning the error has been handled. 0 (success) returns
    ''' 0. Any other number returns 1 and is left to the caller, and a failure inside this routine
    ''' also returns 1.
    ''' </summary>
    Public Function TrataErro_Grids(ByVal Cod_Erro As Integer) As Byte

        Try
            Select Case Cod_Erro

                ''''''''''''''''''''''''''''''''''''''''''''''''
                ' SUCESSO
                ''''''''''''''''''''''''''''''''''''''''''''''''
                Case 0
                    TrataErro_Grids = 0

                ''''''''''''''''''''''''''''''''''''''''''''''''
                ' REGISTRO CONTEM DEPENDENCIA DE TABELAS
                ''''''''''''''''''''''''''''''''''''''''''''''''
                Case 547
                    ' The code comments describe 547 as a record with dependent rows, 2627 as a
                    ' duplicate key and 6159 as a multi-row delete; each case shows its message
                    ' box before returning 0.
                    MsgBox("Este Registro contem Relacionamentos.", MsgBoxStyle.Critical, My.Application.Info.Title)
                    TrataErro_Grids = 0

                ''''''''''''''''''''''''''''''''''''''''''''''''
                ' REGISTRO DUPLICADO
                ''''''''''''''''''''''''''''''''''''''''''''''''
                Case 2627
                    MsgBox("Registro existente com este Código.", MsgBoxStyle.Critical, My.Application.Info.Title)
                    TrataErro_Grids = 0

                ''''''''''''''''''''''''''''''''''''''''''''''''
                ' SELECIONE SOMENTE UM REGISTRO
                ''''''''''''''''''''''''''''''''''''''''''''''''
                Case 6159
                    MsgBox("Para Excluir você deve selecionar apenas um Registro.", MsgBoxStyle.Critical, My.Application.Info.Title)
                    TrataErro_Grids = 0

                ''''''''''''''''''''''''''''''''''''''''
                ' OUTROS ERROS
                ''''''''''''''''''''''''''''''''''''''''
                Case Else
                    ' Codes without a message of their own are passed back with 1, so the caller
                    ' still knows something went wrong.
                    TrataErro_Grids = 1

            End Select

        Catch ex As Exception

            Trata_Erros(ex.Message)
            TrataErro_Grids = 1

        End Try

    End Function

#End Region

#Region " Verifica_ErrorProvider "

    ''' <summary>
    ''' Tells whether any TextBox on the form currently shows a non-blank ErrorProvider message. It
    ''' scans the form's top-level controls and the direct children of Panel and GroupBox controls;
    ''' deeper nesting and other container types are not visited. TypeName compares the exact
    ''' runtime type name, so subclasses and MaskedTextBox controls are skipped. The scan does not
    ''' stop at the first error; the result only says whether at least one was found.
    ''' </summary>
    Public Function Verifica_ErrorProvider(ByVal Formulario As Form, _
                                           ByVal Provider As ErrorProvider) As Boolean

        Dim CP_Control As Object
        Dim CP_SubControl As Object

        Dim Ocorrencia As Boolean


        Try
            ' The progress message is painted by DoEvents before the scan starts.
            frm_Principal.st_Menu.Text = "Aguarde... Verificando Alterações."

            Application.DoEvents()

            ' deixa a variavel falsa inicialmente
            Ocorrencia = False

            ' verifica todos os controls no formulario
            For Each CP_Control In Formulario.Controls

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' VERIFICA SE O CONTROL É TEXTBOX E SE EXISTE UM ERRO DENTRO DELE
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If TypeName(CP_Control) = "TextBox" Then

                    ' Trim makes a whitespace-only message count as no error.
                    If Trim(Provider.GetError(CP_Control)) <> "" Then

                        Ocorrencia = True

                    End If

                End If

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' SE EXISTIR UM PANEL NO FORMULARIO
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If TypeName(CP_Control) = "Panel" Then

                    ' CP_Control is typed Object, so reading .Controls here is a late-bound call
                    ' that works for the container types tested.
                    For Each CP_SubControl In CP_Control.Controls

                        If TypeName(CP_SubControl) = "TextBox" Then

                            If Trim(Provider.GetError(CP_SubControl)) <> "" Then

                                Ocorrencia = True

                            End If

                        End If

                    Next

                End If

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' SE EXISTIR UM GROUPBOX NO FORMULARIO
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If TypeName(CP_Control) = "GroupBox" Then

                    ' GroupBox children are scanned exactly like Panel children, one level deep
                    ' only.
                    For Each CP_SubControl In CP_Control.Controls

                        If TypeName(CP_SubControl) = "TextBox" Then

                            If Trim(Provider.GetError(CP_SubControl)) <> "" Then

                                Ocorrencia = True

                            End If

                        End If

                    Next

                End If

            Next

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' RETORNA O RESULTADO DA PESQUISA
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Verifica_ErrorProvider = Ocorrencia


        Catch ex As Exception

            Trata_Erros(ex.Message)

        End Try

    End Function

#End Region

#Region " Valida CPF "
    ''' <summary>
    ''' Validates a CPF number. After trimming, the input must be exactly 11 characters long. The
    ''' first nine characters produce two check digits by the mod-11 rule below, and the number
    ''' passes only if those digits equal the last two characters. Punctuation is not stripped, so
    ''' dotted and dashed input is 14 characters long and fails. Val reads a non-digit character as
    ''' 0.
    ''' </summary>
    Public Function CPF_Valido(ByVal parVALCPF As String) As Boolean

        parVALCPF = Trim(parVALCPF)

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Verif Se o Campo Tem 11 Digitos
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If Len(parVALCPF) = 11 Then
            Dim varCPF As String
            Dim varDig As String
            Dim varCalc As Long
            Dim varTot As Long
            Dim varMult As Long
            Dim VarLoop1 As Long

            ' Only the nine base digits take part in the calculation; the typed check digits are
            ' kept aside for the final comparison.
            varCPF = Microsoft.VisualBasic.Left(parVALCPF, 9) ' Recebe Somente Os 9 Primeiros Digitos Do Cpf
            ' Holds the two check digits as typed, for the comparison at the end.
            Dim varDigCpf As String = Right(parVALCPF, 2)

            ' Faz A Validação Em 2 Blocos
            For varMult = 1 To 2

                ' Inicializa Variáveis
                varTot = 0
                ' Weights restart at 2 on each pass. The first pass weighs 9 digits by 2 to 10;
                ' the second pass, with the first check digit appended, weighs 10 digits by 2 to
                ' 11.
                Dim varMult2 As Long = 2

                ' Multiplca O Digito Do Cpf A Partir Da Direita Pela Seq 2,3,4... Até 10
                For VarLoop1 = Len(varCPF) To 1 Step -1
                    ' The loop runs from the right end of varCPF, so the rightmost digit gets
                    ' weight 2 and each digit to its left gets the next weight.
                    varTot = varTot + (Val(Mid(varCPF, CInt(VarLoop1), 1)) * varMult2)
                    varMult2 = varMult2 + 1
                Next

                ' For a weighted sum of 162: 162 Mod 11 = 8 and 11 - 8 = 3, so the check digit is
                ' 3. Remainders 0 and 1 give 11 and 10, which the next line maps to 0.
                varCalc = 11 - (varTot Mod 11)
                ' Str puts a leading space before a non-negative number; Trim removes it and Left
                ' keeps the single digit.
                varDig = Microsoft.VisualBasic.Left(Trim(Microsoft.VisualBasic.Str(IIf(varCalc >= 10, 0, varCalc))), 1)
                ' Appending the digit makes the second pass include it, which is how the second
                ' check digit depends on the first.
                varCPF = varCPF & varDig
            Next varMult

            ' The two computed digits are compared as text with the typed ones.
            If Right(varCPF, 2) = varDigCpf Then
                CPF_Valido = True
            Else
                CPF_Valido = False
            End If
        Else

            CPF_Valido = False

        End If

    End Function

#End Region

#Region " Converte_HTML_TXT "

    ''' <summary>
    ''' Converts an HTML fragment to plain text through a fixed chain of regular-expression
    ''' replacements. Line breaks become spaces and space runs shrink to one. Head, script and style
    ''' blocks are removed. Cell, line and block tags become tabs or carriage returns, and the
    ''' remaining tags are stripped. Several named entities become readable text and others are
    ''' removed. Finally, whitespace runs between line breaks and tabs are tidied.
    ''' </summary>
    Public Function Converte_HTML_TXT(ByVal source As String) As String

        Try
            Dim html As String = source
            ' remove \t and \r and \n
            html = html _
              .Replace(vbCr, " ") _
              .Replace(vbLf, " ") _
              .Replace(Chr(9), String.Empty)

            ' replace repeated spaces with a single space
            html = Regex.Replace(html, "( )+", " ")

            ' remove all in <head></head>
            html = Regex.Replace(html, "<( )*head([^>])*>", "<head>", RegexOptions.IgnoreCase)
            ' The opening and closing tags are rewritten to a bare form first, so the next pattern
            ' can match them literally whatever their spacing or attributes.
            html = Regex.Replace(html, "(<( )*(/)( )*head( )*>)", "</head>", RegexOptions.IgnoreCase)
            ' Line breaks were turned into spaces above, so .* can span the whole block; being
            ' greedy, it reaches from the first <head> to the last </head>.
            html = Regex.Replace(html, "(<head>).*(</head>)", String.Empty, RegexOptions.IgnoreCase)

            ' remove all in <script></script>
            html = Regex.Replace(html, "<( )*script([^>])*>", "<script>", RegexOptions.IgnoreCase)
            ' Script tags get the same three steps as head: normalize the opening tag, normalize
            ' the closing tag, then remove the span between them.
            html = Regex.Replace(html, "(<( )*(/)( )*script( )*>)", "</script>", RegexOptions.IgnoreCase)
            html = Regex.Replace(html, "(<script>).*(</script>)", String.Empty, RegexOptions.IgnoreCase)

            ' remove all in <style></style>
            html = Regex.Replace(html, "<( )*style([^>])*>", "<style>", RegexOptions.IgnoreCase)
            ' Style tags follow the same pattern, so their rules never reach the output text.
            html = Regex.Replace(html, "(<( )*(/)( )*style( )*>)", "</style>", RegexOptions.IgnoreCase)
            html = Regex.Replace(html, "(<style>).*(</style>)", String.Empty, RegexOptions.IgnoreCase)

            ' insert tabs in spaces of <td> tags
            html = Regex.Replace(html, "<( )*td([^>])*>", Chr(9), RegexOptions.IgnoreCase)

            ' insert a line break in <br>
            html = Regex.Replace(html, "<( )*br( )*>", vbCr, RegexOptions.IgnoreCase)

            ' insert a line break in <li>
            html = Regex.Replace(html, "<( )*li( )*>", vbCr, RegexOptions.IgnoreCase)

            ' insert line breaks in <div>
            html = Regex.Replace(html, "<( )*div([^>])*>", vbCr & vbCr, RegexOptions.IgnoreCase)

            ' insert line breaks in <tr>
            html = Regex.Replace(html, "<( )*tr([^>])*>", vbCr & vbCr, RegexOptions.IgnoreCase)

            ' insert line breaks in <p>
            html = Regex.Replace(html, "<( )*p([^>])*>", vbCr & vbCr, RegexOptions.IgnoreCase)

            ' remove any values between the html tags
            html = Regex.Replace(html, "<[^>]*>", String.Empty, RegexOptions.IgnoreCase)

            ' replace special characters (i.e.: &bull; &lsaquo; type characters)
            html = Regex.Replace(html, " ", " ", RegexOptions.IgnoreCase)
            ' Named entities are translated before the catch-all entity removal below; moved after
            ' it, they would be deleted instead of replaced.
            html = Regex.Replace(html, "&bull;", " * ", RegexOptions.IgnoreCase)
            html = Regex.Replace(html, "&lsaquo;", "<", RegexOptions.IgnoreCase)
            html = Regex.Replace(html, "&rsaquo;", ">", RegexOptions.IgnoreCase)
            html = Regex.Replace(html, "&trade;", "(tm)", RegexOptions.IgnoreCase)
            html = Regex.Replace(html, "&frasl;", "/", RegexOptions.IgnoreCase)
            html = Regex.Replace(html, "&lt;", "<", RegexOptions.IgnoreCase)
            html = Regex.Replace(html, "&gt;", ">", RegexOptions.IgnoreCase)
            html = Regex.Replace(html, "&copy;", "(c)", RegexOptions.IgnoreCase)
            html = Regex.Replace(html, "&reg;", "(r)", RegexOptions.IgnoreCase)

            ' remove all others like &amp        etc...
            html = Regex.Replace(html, "&(.{2,6});", String.Empty, RegexOptions.IgnoreCase)

            ' make line breaking consistent
            html = html.Replace(vbLf, vbCr)

            ' Remove step-formatting
            html = Regex.Replace(html, "(" & vbCr & ")( )+(" & vbCr & ")", vbCr & vbCr, RegexOptions.IgnoreCase)

            ' Remove repeating speces and replace with a single space
            html = Regex.Replace(html, "(" & Chr(9) & ")( )+(" & Chr(9) & ")", Chr(9) & Chr(9), RegexOptions.IgnoreCase)

            ' Remove repeating speces and replace with a single space
            html = Regex.Replace(html, "(" & Chr(9) & ")( )+(" & vbCr & ")", Chr(9) & vbCr, RegexOptions.IgnoreCase)

            ' Remove repeating speces and replace with a single space
            html = Regex.Replace(html, "(" & vbCr & ")( )+(" & Chr(9) & ")", vbCr & Chr(9), RegexOptions.IgnoreCase)

            ' Remove repeating newlines (common whitespace created by replacement)
            html = Regex.Replace(html, "(" & vbCr & ")(\t)+(" & vbCr & ")", vbCr & vbCr, RegexOptions.IgnoreCase)

            ' Remove repeating newlines (common whitespace created by replacement)
            html = Regex.Replace(html, "(" & vbCr & ")(" & Chr(9) & ")+", vbCr & Chr(9), RegexOptions.IgnoreCase)

            ' The loop collapses repeated carriage returns and tabs. On each pass, every
            ' occurrence of the current pattern is replaced with two CRs or four tabs, and then
            ' each pattern is lengthened by one character. The first pass targets three CRs and
            ' five tabs, the second four CRs and six tabs, and so on.
            Dim remove As String = vbCr & vbCr & vbCr
            Dim removeTabs As String = Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9)

            ' The pass count is fixed from the text length when the loop starts, even though the
            ' replacements shorten the text.
            For i As Integer = 0 To html.Length - 1
                ' Remove excessive newlines
                html = html.Replace(remove, vbCr & vbCr)

                ' Remove excessive tabs
                html = html.Replace(removeTabs, Chr(9) & Chr(9) & Chr(9) & Chr(9))

                ' increase the new "remove" set
                remove = remove & vbCr

                ' increase the new "removeTabs" set
                removeTabs = removeTabs & Chr(9)
            Next i
            Return html
        Catch
            ' Any failure shows a generic box and falls back to the unconverted source.
            MessageBox.Show("Error")
            Return source
        End Try

    End Function

#End Region

#Region " Valida Email "

    ''' <summary>
    ''' Checks an e-mail address with a case-sensitive pattern, so an upper-case letter anywhere
    ''' makes it fail. The local part and domain allow lower-case letters, digits, dot, underscore
    ''' and hyphen. \@+ accepts one or more @ signs, and the address must end in a dot followed by
    ''' letters. Passing Nothing makes Regex.IsMatch throw.
    ''' </summary>
    Public Function ValidaEmail(s As String) As Boolean
        ' The pattern is anchored with ^ and $, so the whole string must match, not just part of
        ' it.
        If Not Regex.IsMatch(s, "^[a-z0-9\._\-]+\@+[a-z0-9\._\-]+\.[a-z]+$") Then
            Return False
        End If
        Return True
    End Function

#End Region

#Region " Verifica conexão Internet "

    ''' <summary>
    ''' Tests connectivity by requesting url and closing the response at once. Any failure shows a
    ''' message box and returns False; this includes an HTTP error status, which makes GetResponse
    ''' throw.
    ''' </summary>
    Public Function Verifica_Conexao_Internet(ByVal url As String) As Boolean

        ' The request is built before the Try, so a malformed url raises its exception to the
        ' caller instead of returning False.
        Dim requisicao As WebRequest = WebRequest.Create(New Uri(url))

        Try
            ' The response is closed straight away, because only whether the request succeeded
            ' matters here.
            requisicao.GetResponse().Close()
            requisicao = Nothing

            Return True
        Catch
            MsgBox("Conexão com a Internet não está ativa. Verifique suas configurações.", MsgBoxStyle.Critical, My.Application.Info.Title)
            requisicao = Nothing

            Return False
        End Try

    End Function

#End Region

#Region " NUMERO EXTENSO "

    ''' <summary>
    ''' Writes a money amount in Portuguese words with Reais and centavos. Cents are the fractional
    ''' part times 100, passed through Convert.ToInt32, which rounds a half to the even value, so a
    ''' fraction of .345 gives 34 cents. Int then truncates the whole part. Any error returns "".
    ''' </summary>
    Public Function NumeroToExtenso(number As Decimal) As String

        Try
            ' Zero is special-cased, because getInteger(0) returns an empty string and would leave
            ' only " Reais".
            If number = 0 Then
                Return "Zero Reais"
            End If

            ' For 1.50, (1.50 - 1) * 100 = 50 cents and number becomes 1.
            Dim cents As Integer = Convert.ToInt32((number - Int(number)) * 100)
            number = Int(number)

            ' With cents present, the whole and cent parts are joined with " e "; 1.50 yields "Um
            ' Real e Cinquenta centavos".
            If cents > 0 Then
                If number = 1 Then
                    Return "Um Real e " & getDecimal(cents) & "centavos"
                ElseIf number = 0 Then
                    Return getDecimal(cents) & "centavos"
                Else
                    ' For 1234, getInteger gives "Mil, Duzentos e Trinta e Quatro ", which is then
                    ' followed by " Reais e " and the cents.
                    Return getInteger(number) & " Reais e " & getDecimal(cents) & "centavos"
                End If
            Else
                ' Without cents, one real takes the singular form and any other amount takes "
                ' Reais".
                If number = 1 Then
                    Return "Um Real"
                Else
                    Return getInteger(number) & " Reais"
                End If
            End If

        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Spells 1 to 99 for the cents part, ending each word with a space so the caller can append
    ''' "centavos" directly. 0, and any value above 99, gives "". A tens value with a remainder
    ''' recurses for the unit: 56 gives "Cinquenta" + " e " + "Seis ".
    ''' </summary>
    Private Function getDecimal(number As Byte) As String

        Try
            Select Case number
                Case 0
                    Return ""
                Case 1 To 19
                    Dim units = {"Um", "Dois", "Três", "Quatro", "Cinco", "Seis", "Sete", "Oito", "Nove", "Dez", "Onze", "Doze", "Treze", "Quatorze", "Quinze", "Dezesseis", "Dezessete", "Dezoito", "Dezenove"}
                    ' The index is number - 1 because the array starts at "Um".
                    Return units(number - 1) & " "
                Case 20 To 99
                    Dim tens = {"Vinte", "Trinta", "Quarenta", "Cinquenta", "Sessenta", "Setenta", "Oitenta", "Noventa"}
                    If number Mod 10 = 0 Then
                        ' The tens array starts at twenty, so the index is number \ 10 - 2: 50 \
                        ' 10 - 2 = 3, which is "Cinquenta".
                        Return tens(number \ 10 - 2) & " "
                    Else
                        Return tens(number \ 10 - 2) & " e " & getDecimal(CType(number Mod 10, Byte)) & " "
                    End If
                Case Else
                    Return ""
            End Select
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Spells a whole number by recursion, splitting at hundreds, thousands, millions and billions
    ''' and calling itself on the quotient and the remainder. A remainder of 100 or less is joined
    ''' with " e " and a larger one with ", ". For example, 1234 gives "Mil, " plus the words for
    ''' 234, which are "Duzentos e " plus those for 34, "Trinta e Quatro ".
    ''' </summary>
    Private Function getInteger(number As Decimal) As String

        Try
            ' The fraction is dropped so the range tests below see whole numbers only.
            number = Int(number)

            Select Case number
                Case Is < 0
                    ' Negative values are spelled as their absolute value with a leading minus.
                    Return "-" & getInteger(-number)
                Case 0
                    Return ""
                Case 1 To 19
                    Dim units = {"Um", "Dois", "Três", "Quatro", "Cinco", "Seis", "Sete", "Oito", "Nove", "Dez", "Onze", "Doze", "Treze", "Quatorze", "Quinze", "Dezesseis", "Dezessete", "Dezoito", "Dezenove"}
                    ' The index is number - 1 because the units array starts at "Um".
                    Return units(CInt(number - 1)) & " "
                Case 20 To 99
                    Dim tens = {"Vinte", "Trinta", "Quarenta", "Cinquenta", "Sessenta", "Setenta", "Oitenta", "Noventa"}
                    If number Mod 10 = 0 Then
                        Return tens(CInt((number \ 10) - 2)) & " "
                    Else
                        ' The remainder recurses into the 1 to 19 case: 34 gives "Trinta e " +
                        ' "Quatro ".
                        Return tens(CInt((number \ 10) - 2)) & " e " & getInteger(number Mod 10)
                    End If
                Case 100
                    ' Exactly 100 is "Cem"; 101 to 199 use "Cento" below.
                    Return "Cem"
                Case 101 To 999
                    Dim hundreds = {"Cento", "Duzentos", "Trezentos", "Quatrocentos", "Quinhentos", "Seiscentos", "Setecentos", "Oitocentos", "Novecentos"}
                    If number Mod 100 = 0 Then
                        ' The hundreds index is number \ 100 - 1, so 234 gives index 1,
                        ' "Duzentos".
                        Return hundreds(CInt((number \ 100) - 1)) & " "
                    Else
                        Return hundreds(CInt((number \ 100) - 1)) & " e " & getInteger(number Mod 100)
                    End If
                Case 1000 To 1999
                    ' temp is the part below one thousand; it decides between the bare word, the "
                    ' e " join and the ", " join.
                    Dim temp = number Mod 1000
                    If temp = 0 Then
                        Return "Mil"
                    ElseIf temp <= 100 Then
                        ' Remainders up to 100 take " e ", so 1050 reads "Mil e Cinquenta ".
                        Return "Mil e " & getInteger(number Mod 1000)
                    Else
                        Return "Mil, " & getInteger(number Mod 1000)
                    End If
                Case 2000 To 999999
                    Dim temp = number Mod 1000
                    If temp = 0 Then
                        ' From 2000 up, the thousands count is spelled first: 25000 gives
                        ' getInteger(25), "Vinte e Cinco ", followed by "Mil".
                        Return getInteger(number \ 1000) & "Mil"
                    ElseIf temp <= 100 Then
                        Return getInteger(number \ 1000) & "Mil e " & getInteger(number Mod 1000)
                    Else
                        Return getInteger(number \ 1000) & "Mil, " & getInteger(number Mod 1000)
                    End If
                Case 1000000 To 1999999
                    Dim temp = number Mod 1000000
                    If temp = 0 Then
                        ' An exact million is "Um Milhão"; with a remainder, the count 1 is
                        ' spelled through getInteger and then "Milhão".
                        Return "Um Milhão"
                    ElseIf temp <= 100 Then
                        Return getInteger(number \ 1000000) & "Milhão e " & getInteger(number Mod 1000000)
                    Else
                        Return getInteger(number \ 1000000) & "Milhão, " & getInteger(number Mod 1000000)
                    End If
                Case 2000000 To 999999999
                    Dim temp = number Mod 1000000
                    If temp = 0 Then
                        ' Two million and up use the plural; the count comes from number \
                        ' 1000000.
                        Return getInteger(number \ 1000000) & " Milhões"
                    ElseIf temp <= 100 Then
                        Return getInteger(number \ 1000000) & "Milhões e " & getInteger(number Mod 1000000)
                    Else
                        Return getInteger(number \ 1000000) & "Milhões, " & getInteger(number Mod 1000000)
                    End If
                Case 1000000000 To 1999999999
                    Dim temp = number Mod 1000000000
                    If temp = 0 Then
                        ' An exact billion is "Um Bilhão"; other values in this range spell the
                        ' count 1 through getInteger.
                        Return "Um Bilhão"
                    ElseIf temp <= 100 Then
                        Return getInteger(number \ 1000000000) & "Bilhão e " & getInteger(number Mod 1000000000)
                    Else
                        Return getInteger(number \ 1000000000) & "Bilhão, " & getInteger(number Mod 1000000000)
                    End If
                ' Anything from two billion upward spells the billions count with "Bilhões".
                Case Else
                    Dim temp = number Mod 1000000000
                    If temp = 0 Then
                        Return getInteger(number \ 1000000000) & " Bilhões"
                    ElseIf temp <= 100 Then
                        Return getInteger(number \ 1000000000) & "Bilhões e " & getInteger(number Mod 1000000000)
                    Else
                        Return getInteger(number \ 1000000000) & "Bilhões, " & getInteger(number Mod 1000000000)
                    End If
            End Select

        Catch
            Return ""
        End Try

    End Function

#End Region

#Region " Pegar Serial C: "

    ''' <summary>
    ''' Reads the volume serial number of drive C: through the WMI class Win32_LogicalDisk. The loop
    ''' keeps the last match, and with no match the result stays "". A missing property makes
    ''' ToString throw; that error is reported and "" is returned.
    ''' </summary>
    Public Function Get_Serie_HD() As String

        Try
            Dim serial As String = ""
            Dim oSQL As ObjectQuery = New ObjectQuery("SELECT * FROM Win32_LogicalDisk WHERE Name = 'C:'")
            Dim oSearcher As ManagementObjectSearcher = New ManagementObjectSearcher(oSQL)

            For Each mo As ManagementObject In oSearcher.Get()
                ' The indexer returns Nothing for an absent value, so ToString throws in that case
                ' and the Catch below handles it.
                serial = mo("VolumeSerialNumber").ToString()
            Next

            Get_Serie_HD = serial

        Catch ex As Exception

            Trata_Erros(ex.Message)
            Get_Serie_HD = ""
        End Try

    End Function

#End Region

#Region " Get MD5 "

    ''' <summary>
    ''' Hashes the UTF-8 bytes of texto with MD5 and returns the 16-byte digest as 32 upper-case
    ''' hexadecimal characters. Any failure, such as a Nothing input, returns "".
    ''' </summary>
    Public Function Get_MD5_Texto(ByVal texto As String) As String

        Dim MD5Object As MD5
        Dim bytHash() As Byte
        Dim result As String = String.Empty


        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Retorna um hash baseado no algoritmo MD5
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            MD5Object = New MD5CryptoServiceProvider

            ' UTF-8 is the encoding used here, so non-ASCII characters hash according to their
            ' UTF-8 bytes.
            bytHash = MD5Object.ComputeHash(System.Text.Encoding.UTF8.GetBytes(texto))

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Libera recursos do objeto
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            MD5Object.Clear()

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Converte o Array de bytes para uma string(hexa)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            result = BitConverter.ToString(bytHash).Replace("-", String.Empty)

        Catch
            Return ""
        End Try

        Return result

    End Function

#End Region

#Region " Verificar CheckSum Configuração "

    ''' <summary>
    ''' Builds a checksum of the configuration row for a CNPJ. One query concatenates the licensing
    ''' and feature columns of TBL_CONFIGURACOES_PERSONALIZACAO for the row whose NR_CNPJCPF equals
    ''' cnpjCriptografado, and Cryptografia.clsCryptHash hashes the result. Returns Nothing when no
    ''' row matches or when any error occurs.
    ''' </summary>
    Public Function VerificarCheckSum(cnpjCriptografado As String) As String

        Dim rst As New ADODB.Recordset
        Dim resultado As String = Nothing

        Try

            rst.ActiveConnection = CnBanco
            rst.CursorLocation = CursorLocationEnum.adUseClient

            ' Single quotes in the key are doubled so the value stays inside its SQL literal.
            ' ISNULL(..., 'NULL') makes that column add fixed text when it is empty. The order of
            ' columns inside CONCAT decides the hashed text, so adding or moving a column changes
            ' every checksum.
            rst.Open(String.Format("SELECT CONCAT(NR_CNPJCPF,NR_EMPRESAS_LIBERADAS,NR_ACESSOS_LIBERADOS,NR_COMPUTADOR,NR_CODIGO_REGISTRO,DS_DATABASE,DS_REVENDA,X_PDV,X_FATURAMENTO,X_FINANCEIRO,X_CRM,X_ESTOQUE,X_COMPRAS,X_NFE,X_CTE,X_AGRICOLA,X_EXPORTAR,X_WEBSERVICE_PERSONALIZACAO,X_NFSE,X_SPED,X_PEDIDO_WEB,ISNULL(DS_FILIAL_NAO_UTILIZA_PDV, 'NULL'),X_ARMAZENA_XML,CD_ID_MIVORIO,CD_TIPO_EMPRESA,CD_REVENDA_MIVORIO,X_DDA,X_PDV_STANDALONE,NR_QUANTIDADE_CAIXAS) AS RETORNO FROM DBO.TBL_CONFIGURACOES_PERSONALIZACAO WHERE NR_CNPJCPF='{0}'", Replace(cnpjCriptografado, "'", "''")), , 2, 1)

            ' RecordCount is available because the cursor is client-side.
            If rst.RecordCount > 0 Then

                Dim encryp As New Cryptografia
                ' Only the first row's concatenation is hashed.
                resultado = encryp.clsCryptHash(rst.Fields("RETORNO").Value.ToString())

            Else
                resultado = Nothing
            End If

        Catch ex As Exception

            ' On error the recordset is closed here and again tested in Finally; the State check
            ' in each place prevents a second Close.
            If rst.State = 1 Then
                rst.Close()
            End If

            Return Nothing
        Finally

            If rst.State = 1 Then
                rst.Close()
            End If

        End Try

        Return resultado

    End Function

#End Region

#Region " Retornar Valor Consulta "

    ''' <summary>
    ''' Runs a query that returns one value and gives back the first row's value as T, or
    ''' ValorPadrao when there is no row or the query fails. The select list before the first FROM
    ''' gets the alias RETORNO unless it already has one: "select count(*) from t" becomes "SELECT
    ''' COUNT(*) AS RETORNO FROM T". Errors are reported only when ExibirMensagemErro is True.
    ''' </summary>
    Public Function retornarValorConsulta(Of T)(Sql As String, Optional ValorPadrao As T = Nothing, Optional ExibirMensagemErro As Boolean = False) As T

        Dim rst As New ADODB.Recordset
        Dim Resultado As T
        Resultado = ValorPadrao

        Try

            ' The whole statement, string literals included, is upper-cased before it is run.
            Sql = Sql.ToUpper()
            Dim index As Long = Sql.IndexOf("FROM")
            ' The select list is the text up to one character before the first FROM, trimmed; the
            ' first occurrence wins, even inside a column name. A statement without FROM gives
            ' index -1, Substring throws, and the default is returned.
            Dim campo As String = Sql.Substring(0, index - 1).Trim()

            If Not campo.Contains(" AS RETORNO") Then
                Sql = String.Format("{0} AS RETORNO {1}", campo, Sql.Substring(index))
            End If

            rst.ActiveConnection = CnBanco
            rst.CursorLocation = CursorLocationEnum.adUseClient

            rst.Open(Sql, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)

            ' The client-side cursor makes RecordCount available, and zero rows keep ValorPadrao.
            If rst.RecordCount > 0 Then
                ' Only the first row's RETORNO is read; any further rows are ignored.
                Resultado = rst.Fields("RETORNO").Value
            End If

        Catch ex As Exception

            If ExibirMensagemErro Then
                Trata_Erros(ex.Message)
            End If

        Finally

            ' Finally closes the recordset on both the success and the error path.
            If rst.State = ObjectStateEnum.adStateOpen Then
                rst.Close()
            End If

            rst = Nothing

        End Try

        Return Resultado

    End Function

#End Region

#Region " Formatar Data/Hora Padrão SQLSERVER "

    ''' <summary>
    ''' The Date is turned into text with the current culture and parsed back by the String
    ''' overload, so both overloads share one formatting path.
    ''' </summary>
    Public Function FormatStandardDateTime(Value As Date) As String

        Return FormatStandardDateTime(Value.ToString())

    End Function

    ''' <summary>
    ''' Produces a quoted SQL Server literal in the form 'yyyyMMdd HH:mm:ss'; this unseparated date
    ''' form is read the same way whatever the server's language setting. Text that CDate cannot
    ''' parse gives the unquoted keyword NULL, so either result can be placed straight into SQL.
    ''' </summary>
    Public Function FormatStandardDateTime(Value As String) As String

        Dim Formatado As String

        Try

            ' HH gives a 24-hour clock, so an afternoon time is kept unambiguous without an AM/PM
            ' marker.
            Formatado = String.Format("'{0}'", Format(CDate(Value), "yyyyMMdd HH:mm:ss"))

        Catch

            Formatado = "NULL"

        End Try

        FormatStandardDateTime = Formatado

    End Function

#End Region

#Region " Obter Numero Criptografado "

    ''' <summary>
    ''' Derives a fixed-length numeric code from Numero. Cryptografia.clsCrypto first transforms the
    ''' text. Each resulting character is then replaced by its character code in decimal, and the
    ''' digit string is left-padded with zeros or cut to Tamanho digits. Characters "A" and "B" give
    ''' "6566", which becomes "00006566" with Tamanho 8; a longer string such as "656667686970"
    ''' keeps its first eight digits, "65666768".
    ''' </summary>
    Public Function ObterNumeroCriptografado(Numero As String, Optional Tamanho As Long = 8) As String

        Dim cryp As Cryptografia = New Cryptografia()
        Dim Result As String

        Result = cryp.clsCrypto(Numero, True)

        Dim sb As StringBuilder = New StringBuilder()
        Dim lista As Char() = Result.ToCharArray()

        For Each caracter As Char In lista
            ' Codes are appended without separators, so the digit count per character varies with
            ' the code.
            sb.Append(Asc(caracter).ToString())
        Next

        ' PadLeft adds zeros only when the text is shorter, and Substring then keeps the leftmost
        ' Tamanho characters.
        Return sb.ToString().PadLeft(Tamanho, "0"c).Substring(0, Tamanho)

    End Function

#End Region

    ''' <summary>
    ''' Rounds to precisao decimals with halves going up, through two-decimal text converted back to
    ''' Decimal. Zero, whole numbers and values whose text already shows exactly two decimals are
    ''' returned unchanged. The whole-number and decimal-count tests look for a comma in ToString,
    ''' so they rely on a culture whose decimal separator is a comma.
    ''' </summary>
    Public Function ArredondarValor(valorArredondar As Decimal, precisao As Integer) As Decimal

        'VERIFICA SE O VALOR A SER ARREDONDADO É IGUAL A ZERO
        If valorArredondar = 0 Then
            Return valorArredondar
        End If

        'VERIFICA SE O VALOR A SER ARREDONDADO É INTEIRO
        If Not valorArredondar.ToString().Contains(",") Then
            Return valorArredondar
        End If

        'VERIFICA SE A QUANTIDADE DE CARACTERES QUE SERÃO ARREDONDADOS POSSUI 2 CASAS DECIMAIS
        If valorArredondar.ToString().Split(",")(1).Length = 2 Then
            Return valorArredondar
        End If

        ' 10 ^ precisao is a Double, so the product is computed as Double and stored in the
        ' Decimal.
        Dim multiplicando As Decimal = valorArredondar * (10 ^ (precisao)) 'Coloca a casa decimal para fora (ex: 0.125 => 12.5)

        ' An exact half gets 0.5 added before dividing. With precisao 2, 0,125 gives 12,5, then
        ' (12.5 + 0.5) / 100 = 0.13, and the result is 0,13.
        If (multiplicando Mod 1) = 0.5D Then
            ArredondarValor = Format(((CDbl(multiplicando) + 0.5) / (10 ^ (precisao))), "n2")
        Else
            ' Other fractions are rounded by Format. 1,234 gives 123,4, dividing back gives 1.234,
            ' and "n2" formats it as "1,23"; "n2" always keeps two decimals whatever precisao is.
            ArredondarValor = Format((CDbl(multiplicando) / (10 ^ precisao)), "n2")
        End If

    End Function

    ''' <summary>
    ''' Sums Campo over the rows of Tabela that match Filtro and returns the total as text. It
    ''' returns "0" when nothing matched, when the sum is NULL, when the table name is empty, or
    ''' when anything fails; failures are not reported. WHERE is always appended, so Filtro must be
    ''' a condition. The recordset is opened through Abrir_RecordSet with this method's name, and
    ''' the State check afterwards covers the case where it is not left open.
    ''' </summary>
    Function Sum_Campo_Tabela(ByVal Campo As String, _
                              ByVal Tabela As String, _
                              ByVal Filtro As String) As String


        Dim Vl_Soma As String = CStr(0)
        Dim Sql As String

        Try
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' VERIFICA PARAMETROS NECESSÁRIOS
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Len(Tabela) = 0 Then
                Sum_Campo_Tabela = CStr(0)
                Exit Function
            End If

            Dim Rst As New Recordset

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' DEFINE PARAMETROS DO RECORDSET
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            With Rst
                .ActiveConnection = CnBanco
                .CursorLocation = CursorLocationEnum.adUseClient

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' MONTA SQL COM FILTRO
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Sql = "SELECT SUM(" & Campo & ") AS SOMA " & _
                      "FROM " & Tabela & " WHERE " & Filtro

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' ABRE RECORDSET
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Abrir_RecordSet(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                "", _
                                0, _
                                Rst, _
                                Sql)

                Sql = String.Empty

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' SE ENCONTROU REGISTROS VAI PARA O ULTIMO
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If .State = ObjectStateEnum.adStateOpen Then

                    ' The client-side cursor makes RecordCount usable here; an open recordset with
                    ' no rows maps to "0".
                    If .RecordCount > 0 Then

                        ' SQL SUM over no matching rows returns NULL rather than 0, so a DBNull
                        ' value is mapped to "0".
                        If Not IsDBNull(.Fields("SOMA").Value) Then

                            ' The numeric sum is converted to text with the current culture's
                            ' number format.
                            Vl_Soma = .Fields("SOMA").Value

                        Else

                            Vl_Soma = CStr(0)

                        End If

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        ' NÃO EXISTIRAO REGISTROS
                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    Else

                        Vl_Soma = CStr(0)

                    End If

                End If
            End With

            ''''''''''''''''''''
            ' FECHA RECORDSET
            ''''''''''''''''''''
            If Rst.State = ObjectStateEnum.adStateOpen Then Rst.Close()
            Rst = Nothing

            ''''''''''''''''''''
            ' RETORNO NORMAL
            ''''''''''''''''''''
            Sum_Campo_Tabela = Vl_Soma

        Catch ex As Exception

            Sum_Campo_Tabela = CStr(0)

        End Try


    End Function

#Region " To Type "

    ''' <summary>
    ''' Reads a field through its text. Value.ToString() turns DBNull into "", which numeric and
    ''' Boolean conversions reject, so NULL fields yield DefaultValue.
    ''' </summary>
    Private Function ToType(Of T)(ByVal Field As Field, _
                                  DefaultValue As T) As T

        Return ToType(Of T)(Field.Value.ToString(), DefaultValue)

    End Function

    Private Function ToType(Of T)(ByVal Value As String, _
                                  DefaultValue As T) As T

        Try

            ' CTypeDynamic applies VB's runtime conversion rules; any conversion error returns
            ' DefaultValue instead of propagating.
            Return CTypeDynamic(Of T)(Value)

        Catch

            Return DefaultValue

        End Try

    End Function

#End Region

#Region " Boolean Value "

    Public Function BooleanValue(Field As Field, Optional DefaultValue As Boolean = False) As Boolean

        ' A NULL or unconvertible field returns DefaultValue, which is False unless the caller
        ' passes another value.
        Return ToType(Of Boolean)(Field, DefaultValue)

    End Function

#End Region

#Region " Double Value "

    Public Function DoubleValue(Field As Field, Optional DefaultValue As Double = 0) As Double

        ' T is inferred as Double from DefaultValue, so this goes through the same text-based
        ' conversion as the other field readers.
        Return ToType(Field, DefaultValue)

    End Function

#End Region

#Region " Integer Value "

    Public Function IntegerValue(Field As Field, Optional DefaultValue As Integer = 0) As Integer

        ' A NULL field, or text that is not a whole number in Integer range, returns DefaultValue.
        Return ToType(Of Integer)(Field, DefaultValue)

    End Function

#End Region

#Region " String Value "

    Public Function StringValue(Field As Field, Optional DefaultValue As String = "") As String

        Dim RetornoField As String = Field.Value.ToString()

        ' Empty text, which is also what a NULL field yields, returns DefaultValue; any other text
        ' is returned unchanged, spaces included.
        Return IIf(RetornoField.Equals(""), DefaultValue, RetornoField)

    End Function

#End Region

#Region " To Long "

    Public Function ToLong(Value As String, Optional DefaultValue As Long = 0) As Long

        ' Parses text into a Long, returning DefaultValue when the text is empty or cannot be
        ' converted.
        Return ToType(Of Long)(Value, DefaultValue)

    End Function

#End Region

#Region " Obter Certificado "

    ''' <summary>
    ''' Looks up a certificate by serial number. It searches the My store, then TrustedPublisher,
    ''' then TrustedPeople, stopping at the first store that returns any match, and takes the first
    ''' certificate found. With no match the result is the empty certificate from New
    ''' X509Certificate2, not Nothing, so a Nothing test does not detect a miss.
    ''' </summary>
    Public Function ObterCertificado(serialNumber As String) As X509Certificate2

        Dim certificado As New X509Certificate2
        Dim colCertificados As X509Certificate2Collection

        colCertificados = UtilitarioCertificadoDigital.AcharCertificado(serialNumber, StoreName.My)

        If colCertificados.Count() = 0 Then
            ' The later stores are searched only while nothing has been found, so a match in My
            ' shadows the same serial number in the other stores.
            colCertificados = UtilitarioCertificadoDigital.AcharCertificado(serialNumber, StoreName.TrustedPublisher)
        End If

        If colCertificados.Count() = 0 Then
            colCertificados = UtilitarioCertificadoDigital.AcharCertificado(serialNumber, StoreName.TrustedPeople)
        End If

        ' Only the first certificate of the collection is used when several match.
        If colCertificados.Count() > 0 Then
            certificado = colCertificados.Item(0)
        End If

        Return certificado

    End Function

#End Region

    ''' <summary>
    ''' Loads one filial and company's financial configuration from the view
    ''' SEL_FINANCEIRO_CONFIGURACOES into a new DataSet. An OleDbDataAdapter built from CnBanco's
    ''' connection string does the loading, on a connection separate from the ADO recordsets. The
    ''' rows go into a table named SEL_CONFIGURACOES_PADRAO_SISTEMA, the name callers must use to
    ''' read them. On failure the error goes to Trata_Erros and the DataSet is returned as it
    ''' stands, possibly empty.
    ''' </summary>
    Public Function Get_Configuracoes_Financeiras(ByVal codigoFilial As Integer, codigoEmpresa As Integer) As DataSet

        Dim dtsRetorno As New DataSet

        Try

            Dim Sql As String = ""

            ' ISNULL gives the two classification columns fixed fallback text when they are NULL,
            ' so readers of those columns never see DBNull.
            Sql = "SELECT X_GERAR_BOLETOS_SALDO_ZERO, X_DEDUZIR_DESCONTO_CUSTO_CR, X_DEDUZIR_DESCONTO_CUSTO_CP, X_LANCAR_JUROS_DIFERENCA_TITULO_AGRUPADO_ORIGEM, " &
                   "X_EXIBIR_CHEQUES_RECEBIDOS_CONCILIACAO, CD_FILIAL, CD_EMPRESA, CD_CONTA_CTB_ADIANTAMENTO, CD_CONTA_CTB_ADIANTAMENTO_FORNECEDOR, " &
                   "X_PERMITIR_AGRUPAR_TITULOS_MESES_EMISSAO_DIFERENTES, ISNULL(DS_CLASSIFICACAO_PESQUISA_CONTA_CTB_BAIXA_CR,'1') AS DS_CLASSIFICACAO_PESQUISA_CONTA_CTB_BAIXA_CR, " &
                   "ISNULL(DS_CLASSIFICACAO_PESQUISA_CONTA_CTB_BAIXA_CP,'2') AS DS_CLASSIFICACAO_PESQUISA_CONTA_CTB_BAIXA_CP, " &
                   "X_VERIFICAR_PENDENCIAS_FINANCEIRA_GRUPO_ENTIDADE, DS_IMPRESSORA_PADRAO_CHEQUE, X_EXIBIR_DEVOLUCOES_RAZAO_DUPLICATAS_CR, X_PERMITIR_AGRUPAR_TITULOS_MESES_DIFERENTES, " &
                   "X_HISTORICO_OBRIGATORIO_CR, X_HISTORICO_OBRIGATORIO_CP, X_EXIBIR_CHEQUES_RELATORIOS, X_EXIBIR_ADIANTAMENTO_RELATORIOS, X_PESQUISAR_DADOS_HISTORICO_CLIENTES, " &
                   "X_PESQUISAR_DADOS_HISTORICO_FORNECEDOR, X_ALERTA_CR_PENDENTE_BAIXAR_CP, X_ALERTA_CP_PENDENTE_BAIXAR_CR, NR_METODO_ADIANTAMENTO_DEVOLUCAO_NF, X_CONTROLAR_VENDEDOR_AGRUPAMENTO_FATURA, " &
                   "X_TRANSFERENCIA_FINANCEIRA_AUTOMATICA_DEVOLUCAO_NF, PR_JUROS_PADRAO, PR_MULTA_PADRAO, X_REGRA_PAGAMENTO_RECEBIMENTO_MAIOR, X_CONTA_DEBITO_OBRIGATORIO, " &
                   "X_CONTA_CREDITO_OBRIGATORIO, X_DESDOBRAR_CUSTOS_PARCELAS, X_DETALHAR_CUSTOS_LANCAMENTO_DIARIO_AUTOMATICAMENTE, " &
                   "X_DETALHAR_CUSTOS_CONTAS_APAGAR_AUTOMATICAMENTE, X_DETALHAR_CUSTOS_CONTAS_ARECEBER_AUTOMATICAMENTE, X_CONTROLE_AUTORIZACAO_PAGAMENTO, " &
                   "X_BLOQUEAR_NOSSO_NUMERO_IMPRESSAO_BOLETOS, X_RECALCULAR_PARCELAS, X_EXIBIR_PRODUTOS_DUPLICATA, CD_CARTEIRA_BOLETO_AGRUPADO, CD_FORMA_PAGAMENTO_BOLETO_AGRUPADO, " &
                   "DS_CARTEIRA_BOLETO_AGRUPADO, DS_FORMA_PAGAMENTO_BOLETO_AGRUPADO, CD_CONVENIO_BOLETO_AGRUPADO, DS_CONVENIO_BOLETO_AGRUPADO, NR_RISCO_BAIXO, NR_RISCO_ALTO, NR_RISCO_MEDIO, " &
                   "CD_MOEDA_PADRAO, CD_CONTA_CORRENTE_PADRAO, CD_CONTA_CONTABIL_PADRAO, CD_HISTORICO_PADRAO, DS_MOEDA_PADRAO, DS_CONTA_CORRENTE_PADRAO, DS_CONTA_CONTABIL_PADRAO, " &
                   "DS_HISTORICO_PADRAO, CD_MOEDA_PADRAO_CP, CD_CONTA_CORRENTE_PADRAO_CP, CD_CONTA_CONTABIL_PADRAO_CP, CD_HISTORICO_PADRAO_CP, DS_MOEDA_PADRAO_CP, " &
                   "DS_CONTA_CORRENTE_PADRAO_CP, DS_CONTA_CONTABIL_PADRAO_CP, DS_HISTORICO_PADRAO_CP, CD_CONTA_CTB_CLIENTE_EXTERIOR" &
                   " FROM DBO.SEL_FINANCEIRO_CONFIGURACOES " &
                   "WHERE CD_FILIAL = " & codigoFilial & " AND CD_EMPRESA = " & codigoEmpresa

            Dim Adaptador As New Data.OleDb.OleDbDataAdapter(Sql, CnBanco.ConnectionString)

            ' Fill opens and closes the adapter's own connection around the query, because it is
            ' given a closed connection string.
            Adaptador.Fill(dtsRetorno, "SEL_CONFIGURACOES_PADRAO_SISTEMA")

            Sql = String.Empty

            Return dtsRetorno

        Catch ex As Exception

            Trata_Erros(ex.Message)
            Return dtsRetorno

        End Try

    End Function

    ''' <summary>
    ''' Lists the CD_MATERIAL values of one note's items, in descending order. With faturamento
    ''' False it reads a purchase entry note, with its items joined on CD_ENTRADA; with True it
    ''' reads a billing note, joined on CD_LANCAMENTO. The key is quoted with single quotes doubled,
    ''' and the rows are also limited to the current Variaveis.Codigo_Empresa and
    ''' Variaveis.Codigo_Filial. There is no Try here, so exceptions reach the caller.
    ''' </summary>
    Public Function RetornaItensNota(codigoEntrada As String, faturamento As Boolean) As List(Of String)

        Dim Sql As New StringBuilder

        Sql.AppendLine("SELECT CD_MATERIAL FROM " + If(faturamento = False, "TBL_COMPRAS_NOTAFISCAL_ENTRADA", "TBL_NOTAS_FATURAMENTO"))
        Sql.AppendLine(" INNER JOIN " + If(faturamento = False, "TBL_COMPRAS_NOTAFISCAL_ENTRADA_ITENS", "TBL_NOTAS_FATURAMENTO_ITENS"))
        Sql.AppendLine(" ON " + If(faturamento = False, "TBL_COMPRAS_NOTAFISCAL_ENTRADA.CD_ENTRADA = TBL_COMPRAS_NOTAFISCAL_ENTRADA_ITENS.CD_ENTRADA", "TBL_NOTAS_FATURAMENTO.CD_LANCAMENTO = TBL_NOTAS_FATURAMENTO_ITENS.CD_LANCAMENTO"))
        ' codigoEntrada is compared as a quoted string; doubling single quotes keeps a quote
        ' inside the value from closing the literal.
        Sql.AppendLine(" WHERE " + If(faturamento = False, "TBL_COMPRAS_NOTAFISCAL_ENTRADA.CD_ENTRADA", "TBL_NOTAS_FATURAMENTO.CD_LANCAMENTO") + " = '" + Replace(codigoEntrada, "'", "''") + "'")
        Sql.AppendLine(String.Format(" AND CD_EMPRESA =  {0} AND CD_FILIAL = {1}", Variaveis.Codigo_Empresa, Variaveis.Codigo_Filial))
        ' ORDER BY 1 sorts by the first selected column, CD_MATERIAL.
        Sql.AppendLine(" ORDER BY 1 DESC")

        Return Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia.BuscarTodosPorQuery(Of String)(Sql.ToString)

    End Function

    ''' <summary>
    ''' Loads the current company's tax settings from SEL_IMPOSTOS into a table of the same name
    ''' through Procedures.Set_Data_Pesquisa. Any exception is swallowed without a message, and the
    ''' DataSet is returned as it stands.
    ''' </summary>
    Public Function Get_Configuracoes_Impostos() As DataSet

        Dim dtsRetorno As New DataSet

        Try
            ' The query selects four columns and filters only by Variaveis.Codigo_Empresa, so the
            ' settings are per company, not per filial.
            Procedures.Set_Data_Pesquisa("SELECT CD_TRIBUTACAO, X_REGRA_PIS_COFINS_CSLL_CUMULATIVA, PR_CREDITO_SIMPLES_NACIONAL, NR_BASE_CREDITO_SIMPLES_NACIONAL FROM DBO.SEL_IMPOSTOS WHERE CD_EMPRESA = " & Variaveis.Codigo_Empresa, dtsRetorno, "SEL_IMPOSTOS", 0)

            Return dtsRetorno

        Catch ex As Exception

            Return dtsRetorno

        End Try

    End Function

End Module
