' Reads the reply text of an electronic-invoice web service and stores what it reports, validates
' invoice XML against a schema, and looks up service URLs. Ler_XML_RetornoWS_Evento writes the
' reply to a per-user file whose path comes from RetornarCaminhoDoArquivo. It scans that file with
' an XmlTextReader and writes protocol fields and the final status to TBL_NOTAS_FATURAMENTO for
' the invoice in _notaFiscal. It then calls AlterarStatusNotaDenegada and AtualizarObservacaoNota,
' which reopens the same file. ValidaXml and the Shared ValidationHandler share Shared counters,
' so ValidaXml resets them first. WS_Endereco and WS_Endereco_SCAN take a URL from
' GetWebServiceNFe4 or a table, depending on _versaoNfe.
Imports System.Xml
Imports System.Xml.Schema
Imports System.IO
Imports ADODB
Imports Mivorio.Empresarial.BD

Partial Public Class NfeInvoiceProcessor

    ''' <summary>
    ''' Filled only by ValidaXml when validation finds errors; a run that passes does not clear it,
    ''' so it keeps the report of the last failing run.
    ''' </summary>
    Public Erros As String
    Private _uf As String
    Private _versaoNfe As String

    ''' <summary>
    ''' Set near the end of Ler_XML_RetornoWS_Evento to the accumulated status text and the last
    ''' cStat read; the catch path leaves both at their previous values.
    ''' </summary>
    Public Retorno_WS_Envio As String
    Public Cd_Status_Retorno_WS_Envio As String

    ''' <summary>
    ''' Shared by every instance and written by the Shared ValidationHandler; ValidaXml resets the
    ''' count and message text before each run, while ErrorMessage_Dados is simply overwritten per
    ''' node.
    ''' </summary>
    Private Shared ErrorsCount As Integer
    Private Shared ErrorMessage As String
    Private Shared ErrorMessage_Dados As String
    Private Shared ErrorMessage_Tecnica As String

    ''' <summary>
    ''' Ds_WebService chooses the file path and whether the final status is stored, while
    ''' Nm_WebService is taken from the root element actually found in the reply, so the two can
    ''' differ; Nr_Tela_NFe is only passed on to AlterarStatusNotaDenegada.
    ''' </summary>
    Public Sub Ler_XML_RetornoWS_Evento(ByVal Ds_WebService As String, ByVal Ds_Resposta_WS As String, ByVal Nr_Tela_NFe As Long)
        Dim xmlLer_RetornoWS As XmlTextReader = Nothing
        Try
            ' Direciona o mesmo, de uma string para um arquivo, para ser manuseado pelo xmltextreader
            Dim EscreverArq As StreamWriter = File.CreateText(RetornarCaminhoDoArquivo(Ds_WebService))
            ' GetStateCode returns 0 for any UF outside its list; in the other branch the reply is
            ' wrapped in an element named after Ds_WebService, giving the file one root element
            ' around whatever the reply holds.
            If GetStateCode(_uf) = 99 Then
                EscreverArq.Write(Ds_Resposta_WS)
            Else
                EscreverArq.Write("<" & Ds_WebService & ">")
                EscreverArq.Write(Ds_Resposta_WS)
                EscreverArq.Write("</" & Ds_WebService & ">")
            End If
            EscreverArq.Close()

            'Declaração de variáveis utilizadas no processo de leitura do retorno do WS
            Threading.Thread.Sleep(200)
            ' Reads back the file just written at the same path; with XmlResolver set to Nothing,
            ' external references in the reply are not fetched.
            xmlLer_RetornoWS = New XmlTextReader(RetornarCaminhoDoArquivo(Ds_WebService))
            xmlLer_RetornoWS.XmlResolver = Nothing
            Dim Ds_Status_Servico As String = ""
            Dim Cd_Atual As Integer = 0
            Dim Cd_Final As Integer = 0
            Dim Nm_WebService As String = ""
            Dim Ds_Ult_Status As String = "", Ds_Atual_Status = ""
            Dim Nr_Ambiente_NFe As String = "", Nr_Protocolo_NFe As String = ""
            Dim Dt_Protocolo_NFe As String = ""
            Dim Ds_Versao_Aplicativo_NFe As String = ""
            Dim Ds_Digest_Value_NFe As String = ""

            ' Nothing is recorded until a retConsSitNFe or retConsReciNFe element has been seen;
            ' from then on every later node passes through the checks below in document order.
            Do While (xmlLer_RetornoWS.Read())

                'Retornar ID DO WEB SERVICE CONSULTADO
                If xmlLer_RetornoWS.Name = "retConsSitNFe" Then : Nm_WebService = "retConsSitNFe" : End If
                If xmlLer_RetornoWS.Name = "retConsReciNFe" Then : Nm_WebService = "retConsReciNFe" : End If

                If Nm_WebService = "retConsSitNFe" Or Nm_WebService = "retConsReciNFe" Then 'Validação WebServices

                    'UPDATE DO AMBIENTE, VERSÃO E PROTOCOLO DE AUTORIZAÇÃO APENAS EM USO NORMAL
                    If Cd_Final = 100 Or Cd_Final = 104 Then

                        ' Protocol fields are written only while Cd_Final is 100 or 104, so
                        ' elements read before such a cStat are skipped; reading stops at
                        ' procEventoNFe, so later event data cannot overwrite them and its cStat
                        ' and xMotivo are never read.
                        If xmlLer_RetornoWS.Name = "procEventoNFe" Then
                            Exit Do
                        End If

                        ' ReadElementString leaves the reader on the node after the end tag, and
                        ' the checks that follow still run in this iteration, so that node is
                        ' tested too.
                        If xmlLer_RetornoWS.Name = "tpAmb" Then
                            Nr_Ambiente_NFe = xmlLer_RetornoWS.ReadElementString("tpAmb")

                            ' CInt throws on a non-numeric tpAmb; the catch below then logs it and
                            ' skips the status and observation updates.
                            ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET NR_AMBIENTE_NFE = " & CInt(Nr_Ambiente_NFe) & " WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                        End If

                        If xmlLer_RetornoWS.Name = "verAplic" Then
                            Ds_Versao_Aplicativo_NFe = xmlLer_RetornoWS.ReadElementString("verAplic")

                            ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DS_VERSAO_NFE = '" & Replace(Ds_Versao_Aplicativo_NFe, "'", "''") & "' WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                        End If

                        If xmlLer_RetornoWS.Name = "dhRegEvento" Then
                            Dt_Protocolo_NFe = xmlLer_RetornoWS.ReadElementString("dhRegEvento")

                            ' Keeps the first 19 characters, date and time to the second without
                            ' the zone offset, and turns the T separator into a space before
                            ' CONVERT with style 102.
                            ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DT_PROTOCOLO_NFE = CONVERT(DATETIME, '" & Replace(Replace(Mid(Dt_Protocolo_NFe, 1, 19), "T", " "), "'", "''") & "', 102) WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                        End If

                        If xmlLer_RetornoWS.Name = "dhRecbto" Then
                            Dt_Protocolo_NFe = xmlLer_RetornoWS.ReadElementString("dhRecbto")

                            ' dhRecbto writes the same column as dhRegEvento, so whichever of the
                            ' two is read last is kept.
                            ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DT_PROTOCOLO_NFE = CONVERT(DATETIME, '" & Replace(Replace(Mid(Dt_Protocolo_NFe, 1, 19), "T", " "), "'", "''") & "', 102) WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                        End If

                        If xmlLer_RetornoWS.Name = "nProt" Then
                            Nr_Protocolo_NFe = xmlLer_RetornoWS.ReadElementString("nProt")

                            ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET NR_PROTOCOLO_NFE = '" & Replace(Nr_Protocolo_NFe, "'", "''") & "' WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                        End If

                        If xmlLer_RetornoWS.Name = "digVal" Then
                            Ds_Digest_Value_NFe = xmlLer_RetornoWS.ReadElementString("digVal")

                            ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DS_DIGEST_VALUE_NFE = '" & Replace(Ds_Digest_Value_NFe, "'", "''") & "' WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                        End If

                    End If

                    'Retornar Ajustado a PC
                    If xmlLer_RetornoWS.Name = "cStat" Then
                        ' Cd_Atual always ends as the last cStat read. Example for retConsSitNFe
                        ' with cStat 100 then 135: the text becomes the heading, "100: ", its
                        ' reason, then "135: ", but Cd_Final stays 100. For retConsReciNFe with
                        ' 103 then 100, Cd_Final follows each new code and ends as 100.
                        Cd_Atual = CInt(xmlLer_RetornoWS.ReadElementString("cStat"))

                        If Cd_Final <> Cd_Atual Then
                            If Nm_WebService = "retConsSitNFe" Then
                                ' A code already present in the text with its ": " suffix is not
                                ' added a second time; the heading is written only when the text
                                ' is still blank.
                                If Ds_Status_Servico.IndexOf(CStr(Cd_Atual) & ": ") < 0 Then
                                    If Trim(Ds_Status_Servico) = "" Then
                                        Ds_Status_Servico = "Situação Atual" + vbNewLine + Ds_Status_Servico & Cd_Atual & ": "
                                    Else
                                        Ds_Status_Servico = Ds_Status_Servico & Cd_Atual & ": "
                                    End If
                                End If

                                ' Only the first code read for a situation query becomes Cd_Final;
                                ' later codes only add text.
                                If Cd_Final <= 0 Then
                                    Cd_Final = Cd_Atual
                                End If
                            ElseIf Nm_WebService = "retConsReciNFe" Then
                                Cd_Final = Cd_Atual

                                Ds_Status_Servico = Ds_Status_Servico & Cd_Atual & ": "
                            End If
                        End If

                    End If

                    'Retornar Descritivo do Status
                    If xmlLer_RetornoWS.Name = "xMotivo" Then
                        ' ReadElementString returns the element text; the text is compared below
                        ' against the last description to skip repeats.
                        Ds_Atual_Status = xmlLer_RetornoWS.ReadElementString("xMotivo")

                        ' Removes a fixed sentence from the cancellation reason so that only the
                        ' rest is shown.
                        If Cd_Final = 101 Then 'SOBRE O CANCELAMENTO
                            Ds_Atual_Status = Replace(Ds_Atual_Status, "Utilize versao 2.01 para retornar o evento de cancelamento.", "")
                        End If

                        ' When Ds_Ult_Status is still blank, the first description gets a dashed
                        ' separator line under it; later ones end with a plain new line.
                        If Ds_Ult_Status <> Ds_Atual_Status Then
                            If Nm_WebService = "retConsSitNFe" Then
                                If Ds_Status_Servico.IndexOf(Ds_Atual_Status) < 0 Then
                                    If Trim(Ds_Ult_Status) = "" Then
                                        Ds_Status_Servico = Ds_Status_Servico & Ds_Atual_Status & vbNewLine & "--------------------------------------------------------------" & vbNewLine
                                    Else
                                        Ds_Status_Servico = Ds_Status_Servico & Ds_Atual_Status & vbNewLine
                                    End If
                                End If

                                Ds_Ult_Status = Ds_Atual_Status 'Atualizar última mensagem
                            ElseIf Nm_WebService = "retConsReciNFe" Then
                                Ds_Ult_Status = Ds_Atual_Status 'Atualizar última mensagem
                                ' Receipt replies append each new description followed by a
                                ' carriage return only, without the duplicate check used for
                                ' situation queries.
                                Ds_Status_Servico = Ds_Status_Servico & Ds_Atual_Status & Chr(13)
                            End If

                        End If
                    End If

                End If
            Loop

            'VALIDAR STATUS DO RETORNO
            If IsNumeric(Cd_Atual) Then
                ' Receives the last cStat and description read, which for a situation query can
                ' differ from Cd_Final.
                Validar_Status_Retorno_NFe(Cd_Atual, Ds_Atual_Status)

                'GRAVAR STATUS DA NOTA APENAS DA TAG RETURN
                Select Case Ds_WebService
                    ' The final status is stored only when the caller passed one of these two
                    ' service names; any other Ds_WebService value skips both the status write and
                    ' AlterarStatusNotaDenegada.
                    Case "retConsSitNFe", "retConsReciNFe" 'Validação WebServices
                        If IsNumeric(Cd_Final) Then

                            ' Stores Cd_Final, the first code of a situation query or the last
                            ' code of a receipt query.
                            ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET CD_STATUS_NFE_RETORNO = " & Cd_Final & " WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)

                            AlterarStatusNotaDenegada(Cd_Final, Nr_Tela_NFe)

                        End If
                End Select
            End If

            'RETORNAR WEBSERVICE USADO
            Retorno_WS_Envio = Ds_Status_Servico
            ' Exposes the last cStat read as text; it is "0" when the reply held no cStat.
            Cd_Status_Retorno_WS_Envio = CStr(Cd_Atual)

            'GRAVAR OBSERVAÇÃO DA NOTA
            AtualizarObservacaoNota(Ds_WebService)

            'Fechar objeto XmlTextReader
            xmlLer_RetornoWS.Close()
        Catch ex As Exception
            ' A failure here, for example malformed XML or a non-numeric cStat, skips the status
            ' write and the observation update; the reader is still closed.
            If xmlLer_RetornoWS IsNot Nothing Then xmlLer_RetornoWS.Close()
            ' Records the method name and exception message against the current invoice; the
            ' exception does not reach the caller.
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Only codes 301, 302 and 303 change CD_STATUS; any other code leaves the invoice status as it
    ''' is.
    ''' </summary>
    Private Sub AlterarStatusNotaDenegada(ByVal retorno As Integer, ByVal Nr_Tela_NFe As Long)
        If {301, 302, 303}.Contains(retorno) Then 'NOTA DENEGADA: STATUS 4
            ConexaoBd.CnBanco.Execute(String.Format("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET CD_STATUS = 4 WHERE CD_LANCAMENTO = {0}", _notaFiscal.Codigo))
        End If
    End Sub

    ''' <summary>
    ''' The file name depends only on the service name and _codigoUsuario, so each call for the same
    ''' user and service overwrites the previous reply; CCe and MDe replies go to their own folders
    ''' and every other name goes to the NFe folder.
    ''' </summary>
    Private Function RetornarCaminhoDoArquivo(ByVal Ds_WebService As String) As String
        Select Case Ds_WebService
            Case "retEventoCCe"
                Return My.Application.Info.DirectoryPath & "\CCe\Retorno_WS_" & _codigoUsuario & ".xml"
            Case "retEventoMDe"
                Return My.Application.Info.DirectoryPath & "\MDe\Retorno_WS_" & _codigoUsuario & ".xml"
            Case Else
                Return My.Application.Info.DirectoryPath & "\NFe\Retorno_WS_" & _codigoUsuario & ".xml"
        End Select
    End Function

    ''' <summary>
    ''' Loads the reply file written by Ler_XML_RetornoWS_Evento for the same service name; it runs
    ''' inside that method's Try, so a missing or malformed file is logged there.
    ''' </summary>
    Private Sub AtualizarObservacaoNota(ByVal Ds_WebService As String)
        Dim xmlDoc As New Xml.XmlDocument
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(RetornarCaminhoDoArquivo(Ds_WebService))

        ' Only the first xMsg element is used; if there is none, the observation is left
        ' unchanged.
        Dim xNodes As XmlNodeList = xmlDoc.GetElementsByTagName("xMsg")

        If xNodes.Count > 0 Then
            Dim dsObservacao As String = Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia.BuscarPorQuery(Of String)(String.Format("SELECT DS_OBS FROM TBL_NOTAS_FATURAMENTO WHERE CD_LANCAMENTO = {0}", _notaFiscal.Codigo))

            ' Existing text from the marker onward is dropped before appending. Example: "ABC" +
            ' marker + "XYZ" becomes "ABC", followed by the new message.
            If dsObservacao.Contains("NOTA MS PREMIADA") Then
                dsObservacao = dsObservacao.Substring(0, dsObservacao.IndexOf("NOTA MS PREMIADA"))
            End If

            ' The message is appended directly after the kept text without a separator, and single
            ' quotes are doubled in both parts for the SQL literal.
            Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia.ExecutarComando(String.Format("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DS_OBS =  '{0}{1}' WHERE CD_LANCAMENTO = {2}", Replace(dsObservacao, "'", "''"), Replace(xNodes.Item(0).InnerText, "'", "''"), _notaFiscal.Codigo))
        End If

    End Sub

    ''' <summary>
    ''' The match is exact and case-sensitive, so "sp" or an unlisted value returns 0, the default
    ''' of the function result.
    ''' </summary>
    Public Function GetStateCode(ByVal UF As String) As Integer
        'Carregar o código da UF, de acordo com o código IBGE
        Try

            If UF = "RO" Then
                GetStateCode = 11
            ElseIf UF = "AC" Then
                GetStateCode = 12
            ElseIf UF = "AM" Then
                GetStateCode = 13
            ElseIf UF = "RR" Then
                GetStateCode = 14
            ElseIf UF = "PA" Then
                GetStateCode = 15
            ElseIf UF = "AP" Then
                GetStateCode = 16
            ElseIf UF = "TO" Then
                GetStateCode = 17
            ElseIf UF = "MA" Then
                GetStateCode = 21
            ElseIf UF = "PI" Then
                GetStateCode = 22
            ElseIf UF = "CE" Then
                GetStateCode = 23
            ElseIf UF = "RN" Then
                GetStateCode = 24
            ElseIf UF = "PB" Then
                GetStateCode = 25
            ElseIf UF = "PE" Then
                GetStateCode = 26
            ElseIf UF = "AL" Then
                GetStateCode = 27
            ElseIf UF = "SE" Then
                GetStateCode = 28
            ElseIf UF = "BA" Then
                GetStateCode = 29
            ElseIf UF = "MG" Then
                GetStateCode = 31
            ElseIf UF = "ES" Then
                GetStateCode = 32
            ElseIf UF = "RJ" Then
                GetStateCode = 33
            ElseIf UF = "SP" Then
                GetStateCode = 35
            ElseIf UF = "PR" Then
                GetStateCode = 41
            ElseIf UF = "SC" Then
                GetStateCode = 42
            ElseIf UF = "RS" Then
                GetStateCode = 43
            ElseIf UF = "MS" Then
                GetStateCode = 50
            ElseIf UF = "MT" Then
                GetStateCode = 51
            ElseIf UF = "GO" Then
                GetStateCode = 52
            ElseIf UF = "DF" Then
                GetStateCode = 53
            End If
        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Runs during vr.Read() in ValidaXml. ErrorMessage_Dados still holds the value of the node
    ''' read before the one being validated, and the value type is read late-bound from the sender.
    ''' </summary>
    Public Shared Sub ValidationHandler(ByVal sender As Object, ByVal args As ValidationEventArgs)
        ErrorMessage += Replace(args.Message, "http://www.portalfiscal.inf.br/nfe:", "") & vbCr &
            "Valor Informado: [" & ErrorMessage_Dados & "] (" & sender.ValueType.Name & ") " & ControlChars.Cr &
            "--------------------------------------------------------------------------" & ControlChars.Cr

        ErrorsCount += 1
    End Sub

    ''' <summary>
    ''' Returns True only when the schema reported no errors. On errors it fills Erros and returns
    ''' False, and on an exception it logs and returns False without touching Erros.
    ''' </summary>
    Public Function ValidaXml(ByVal arquivoXml As String, ByVal arquivoSchema As String) As Boolean

        Try
            ErrorMessage_Tecnica = ""
            ErrorMessage = ""
            ErrorsCount = 0

            Dim LerArq = File.OpenText(arquivoXml)
            Dim conteudoXml As String = LerArq.ReadToEnd
            LerArq.Close()

            ' Cria objeto e carrega o esquema em memória
            Dim schemaReader As XmlTextReader = Nothing
            Dim schemas As XmlSchemaCollection = Nothing
            Dim vr As XmlValidatingReader = Nothing

            schemaReader = New XmlTextReader(arquivoSchema)
            schemas = New XmlSchemaCollection
            schemas.Add("http://www.portalfiscal.inf.br/nfe", schemaReader)
            schemaReader.Close()
            ' The reader validates the file content loaded above as a string, with the schema
            ' registered under the invoice namespace.
            vr = New XmlValidatingReader(conteudoXml, XmlNodeType.Document, Nothing)
            vr.Schemas.Add(schemas)
            vr.ValidationType = ValidationType.Schema
            AddHandler vr.ValidationEventHandler, AddressOf ValidationHandler

            ' Reading to the end is what triggers every validation event; the loop body only
            ' records each node's value for the handler.
            Do While vr.Read()
                ErrorMessage_Dados = vr.Value
            Loop
            vr.Close()

            ' Analisa resultado
            If ErrorsCount > 0 Then
                ' Turns the English validation text into Portuguese. The order matters, because
                ' later replacements such as "O valor do elemento " to "O Valor da Tag <" search
                ' text produced by earlier ones, so the tag name ends up between < and >.
                ErrorMessage = Replace(ErrorMessage, "List of possible elements expected", "Lista de possíveis elementos esperados")
                ErrorMessage = Replace(ErrorMessage, "has incomplete content", "apresenta conteúdo incompleto")
                ErrorMessage = Replace(ErrorMessage, "The element", "O elemento")
                ErrorMessage = Replace(ErrorMessage, "element is invalid - The value", "O valor do elemento")
                ErrorMessage = Replace(ErrorMessage, "is invalid according to its datatype", "é inválido de acordo com seu tipo de dados")

                ErrorMessage = Replace(ErrorMessage, "O valor do elemento ", "O Valor da Tag <")
                ErrorMessage = Replace(ErrorMessage, " é inválido de acordo com seu tipo de dados", "> é inválido de acordo com seu tipo de dados")

                ErrorMessage = Replace(ErrorMessage, "O elemento ", "A Tag <")
                ErrorMessage = Replace(ErrorMessage, " no espaço para nome 'http://www.portalfiscal.inf.br/nfe'", ">")

                ErrorMessage = Replace(ErrorMessage, "Lista de possíveis elementos", vbNewLine & "Lista de possíveis elementos")

                ' "'." is removed before the lone quote so that a closing quote and its period
                ' disappear together.
                ErrorMessage = Replace(ErrorMessage, "'.", "")
                ErrorMessage = Replace(ErrorMessage, "'", "")

                ' Builds a header with the error count above the translated messages, using
                ' carriage returns as line breaks.
                Erros = "--------------------------------------------------------------------------" & Chr(13) &
                       "FALHA NA VALIDAÇÃO DA NF-e" & Chr(13) &
                       "--------------------------------------------------------------------------" & Chr(13) &
                       Chr(13) &
                       "TOTAL DE ERROS: " & ErrorsCount & Chr(13) &
                       Chr(13) &
                       "--------------------------------------------------------------------------" & Chr(13) &
                       ErrorMessage

                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            ' Failures such as an unreadable file or schema are only logged, and the caller sees
            ' False as for invalid XML.
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, String.Format("{0}: FALHA NA VALIDAÇÃO DA NF-e{1}{2}Descrição da Falha: {3}", System.Reflection.MethodBase.GetCurrentMethod().Name, vbCr, vbLf, ex.Message))

            Return False

        End Try
    End Function

    Public Function WS_Endereco(ByVal nomeServico As String) As String
        'Procura e retorna o endereço do WebService fazendo validação de homologação e ambiente de SPED
        Try
            Dim strEndereco As String = ""

            ' Only a version string whose last four characters are "4.00" uses GetWebServiceNFe4;
            ' for example "3.10" goes to the TBL_NFE_WEBSERVICE lookup.
            If Microsoft.VisualBasic.Right(_versaoNfe, 4) = "4.00" Then
                strEndereco = GetWebServiceNFe4(nomeServico, _uf)

                ' When the state has no entry of its own, the shared "VN" entry is tried; the
                ' table branch below does the same with DS_UF = 'VN'.
                If strEndereco = "" Then
                    strEndereco = GetWebServiceNFe4(nomeServico, "VN")
                End If
            Else
                'Retornar Endereço desejado
                strEndereco = Funcoes.retornarValorConsulta(Of String)(String.Format("SELECT DS_URL FROM DBO.TBL_NFE_WEBSERVICE WHERE (DS_UF = '{0}') AND (DS_SERVICO = '{1}') AND (NR_AMBIENTE = {2})", Replace(_uf, "'", "''"), Replace(nomeServico, "'", "''"), Ambiente_NFE()), "", False)

                If strEndereco = "" Then
                    strEndereco = Funcoes.retornarValorConsulta(Of String)(String.Format("SELECT DS_URL FROM DBO.TBL_NFE_WEBSERVICE WHERE (DS_UF = 'VN') AND (DS_SERVICO = '{0}') AND (NR_AMBIENTE = {1})", Replace(nomeServico, "'", "''"), Ambiente_NFE()), "", False)
                End If
            End If

            Return strEndereco

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
            ' Any exception yields an empty string after logging, the same result as a service
            ' with no configured URL.
            Return ""

        End Try
    End Function

    ''' <summary>
    ''' Chooses the contingency URL by tipoEmission code: "3" uses CO, "6" uses VN and "7" uses VR;
    ''' no other code matches a case.
    ''' </summary>
    Public Function WS_Endereco_SCAN(ByVal tipoEmissao As String, ByVal nomeServico As String) As String
        'Procura e retorna o endereço do WebService fazendo validação de homologação e ambiente de SPED
        Try
            ' A non-numeric emission type falls back to "3". For example, "" or "X" looks up the
            ' CO entry, but a numeric value such as "5" is kept.
            If Not IsNumeric(tipoEmissao) Then : tipoEmissao = "3" : End If

            Dim strEndereco As String = ""

            If Microsoft.VisualBasic.Right(_versaoNfe, 4) = "4.00" Then
                Select Case tipoEmissao
                    Case "3"
                        strEndereco = GetWebServiceNFe4(nomeServico, "CO")
                    Case "6"
                        strEndereco = GetWebServiceNFe4(nomeServico, "VN")
                    Case "7"
                        strEndereco = GetWebServiceNFe4(nomeServico, "VR")
                End Select
            Else
                Dim sqlWebService As String = ""
                Select Case tipoEmissao
                    Case "3"
                        sqlWebService = String.Format("SELECT DS_URL FROM DBO.TBL_NFE_WEBSERVICE WHERE (DS_UF = 'CO') AND (DS_SERVICO = '{0}') AND (NR_AMBIENTE = {1})", Replace(nomeServico, "'", "''"), Ambiente_NFE())
                    Case "6"
                        sqlWebService = "SELECT DS_URL FROM DBO.TBL_NFE_WEBSERVICE WHERE (DS_UF = 'VN') AND (DS_SERVICO = '" & Replace(nomeServico, "'", "''") & "') AND (NR_AMBIENTE = " & Ambiente_NFE() & ")"
                    Case "7"
                        sqlWebService = "SELECT DS_URL FROM DBO.TBL_NFE_WEBSERVICE WHERE (DS_UF = 'VR') AND (DS_SERVICO = '" & Replace(nomeServico, "'", "''") & "') AND (NR_AMBIENTE = " & Ambiente_NFE() & ")"
                End Select

                'Retornar Endereço desejado
                strEndereco = Funcoes.retornarValorConsulta(Of String)(sqlWebService, "", False)
            End If

            ' An empty result, from a missing row or an unmatched code, is logged as an
            ' unconfigured contingency service but is still returned as "".
            If strEndereco = "" Then
                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, String.Format("{0}: WEBSERVICE CONTINGÊNCIA SCAN NÃO CONFIGURADO NO BANCO DE DADOS!", System.Reflection.MethodBase.GetCurrentMethod().Name))
            End If

            Return strEndereco

        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
            Return ""

        End Try
    End Function

End Class
