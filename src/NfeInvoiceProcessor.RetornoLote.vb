' Handles NF-e web service traffic for the current invoice. It parses service replies and stores
' their results on the invoice row, builds the batch envelope for a signed NF-e, keeps a table of
' reply status codes, and looks up per-product PIS/COFINS CST and an entity's classification.
' Ler_XML_RetornoWS_3_10 saves the raw reply to a per-user file, reads it back node by node and,
' depending on the reply root it met, updates TBL_NOTAS_FATURAMENTO for _notaFiscal.Codigo. It
' then hands the final cStat to Validar_Status_Retorno_NFe. All the methods share _codigoUsuario,
' _notaFiscal and ConexaoBd.CnBanco, and most of them log failures through _buscaLogServico
' instead of throwing.
Imports System.IO
Imports Mivorio.Tools
Imports System.Xml
Imports System.Xml.XPath
Imports System.Text
Imports ADODB
Imports Mivorio

Partial Public Class NfeInvoiceProcessor

#Region "Testes: NF-e versão 4.0"
#Region "envNFe (XML de Envio NF-e versão 4.0)"
#Region "infNFe (Informações de identificação da NF-e (4.0))"
    ''' <summary>
    ''' Ds_Resposta_WS is the reply body and Ds_WebService the element name used to wrap it. The
    ''' method's results reach callers through Retorno_WS_Envio, which gets the accumulated "code:
    ''' reason" lines, and Cd_Status_Retorno_WS_Envio, which gets the last cStat read. Any exception
    ''' is logged, not rethrown, and in that case neither result member is assigned.
    ''' </summary>
    Public Sub Ler_XML_RetornoWS_3_10(Ds_WebService As String, Ds_Resposta_WS As String)
        Dim EscreverArq As StreamWriter = Nothing
        Dim xmlLer_RetornoWS As XmlTextReader = Nothing
        Try
            Try
                ' Removes reply files left by an earlier call for the same user code. Delete
                ' failures are ignored here because CreateText below overwrites the working file
                ' anyway.
                If File.Exists(My.Application.Info.DirectoryPath & "\NFe\Destinadas\Retorno_WS_" & _codigoUsuario & ".xml") Then
                    File.Delete(My.Application.Info.DirectoryPath & "\NFe\Destinadas\Retorno_WS_" & _codigoUsuario & ".xml")
                End If
                If File.Exists(My.Application.Info.DirectoryPath & "\NFe\Retorno_WS_" & _codigoUsuario & ".xml") Then
                    File.Delete(My.Application.Info.DirectoryPath & "\NFe\Retorno_WS_" & _codigoUsuario & ".xml")
                End If
            Catch
            End Try

            Dim cStat As Integer = 0
            Dim Ds_Status_Servico As String = ""
            Dim xMotivo As String = ""
            Dim CanalResposta As String = ""
            Dim Dt_Protocolo_NFe As String = ""
            Dim tpAmb As String = ""
            Dim verAplic As String = ""
            Dim DigestValue As String = ""
            Dim chNFe As String = ""
            ' The working file name depends only on the user code, so two replies for the same
            ' user handled at once would share, and overwrite, one file.
            EscreverArq = File.CreateText(My.Application.Info.DirectoryPath & "\NFe\Retorno_WS_" & _codigoUsuario & ".xml")

            ' Unless GetStateCode(_uf) returns 99, the reply is wrapped in a root element named by
            ' Ds_WebService in the portalfiscal NF-e namespace. That makes the file one rooted
            ' document for the reader and for XDocument.Load below. With 99, the reply is written
            ' unchanged and must already have a single root.
            If GetStateCode(_uf) <> 99 Then
                EscreverArq.Write("<" & Ds_WebService & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">")
                EscreverArq.Write(Ds_Resposta_WS)
                EscreverArq.Write("</" & Ds_WebService & ">")
            Else
                EscreverArq.Write(Ds_Resposta_WS)
            End If
            EscreverArq.Close()

            Threading.Thread.Sleep(200)

            ' The reader walks every node in document order, including end tags and whitespace.
            ' ReadElementString leaves it on the node after the element's end tag, so the If
            ' checks that follow in the same pass can consume the next adjacent element before
            ' Read() moves on.
            xmlLer_RetornoWS = New XmlTextReader(My.Application.Info.DirectoryPath & "\NFe\Retorno_WS_" & _codigoUsuario & ".xml")


            ' Percorrndo os dados do Protocolo de Recebimento - protNFe
            Do While xmlLer_RetornoWS.Read()
                ' CanalResposta remembers the last recognised reply root. Every later node is
                ' interpreted by that root's branch until another recognised name appears.
                If xmlLer_RetornoWS.Name = "retEnvNFe" Then
                    CanalResposta = "retEnvNFe"
                End If
                If xmlLer_RetornoWS.Name = "retEnviNFe" Then
                    CanalResposta = "retEnviNFe"
                End If
                If xmlLer_RetornoWS.Name = "retConsSitNFe" Then
                    CanalResposta = "retConsSitNFe"
                End If
                If xmlLer_RetornoWS.Name = "retConsReciNFe" Then
                    CanalResposta = "retConsReciNFe"
                End If
                If xmlLer_RetornoWS.Name = "retCancNFe" Then
                    CanalResposta = "retCancNFe" 'NF-e
                End If
                If xmlLer_RetornoWS.Name = "retInutNFe" Then
                    CanalResposta = "retInutNFe" 'NF-e
                End If
                If xmlLer_RetornoWS.Name = "retConsStatServ" Then
                    CanalResposta = "retConsStatServ"
                End If
                If xmlLer_RetornoWS.Name = "retConsCad" Then
                    CanalResposta = "retConsCad"
                End If
                If xmlLer_RetornoWS.Name = "retDownloadNFe" Then
                    CanalResposta = "retDownloadNFe"
                End If
                If xmlLer_RetornoWS.Name = "retconsNFeDest" Then
                    CanalResposta = "retconsNFeDest"
                End If

                ' Both spellings of the send reply share this branch. nRec is written to the
                ' invoice and cStat/xMotivo are accumulated, as in the channels below.
                If CanalResposta = "retEnvNFe" Or CanalResposta = "retEnviNFe" Then
                    If xmlLer_RetornoWS.Name = "nRec" Then
                        ' CLng requires a numeric receipt. Non-numeric text throws, and the outer
                        ' Catch logs the message.
                        Dim Nr_Recibo_NFe As String = xmlLer_RetornoWS.ReadElementString("nRec")
                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET NR_RECIBO_NFE = " & CLng(Nr_Recibo_NFe) & " WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                    End If

                    If xmlLer_RetornoWS.Name = "cStat" Then
                        ' The text is converted to Integer implicitly, so a non-numeric cStat
                        ' throws and the outer Catch handles it.
                        cStat = xmlLer_RetornoWS.ReadElementString("cStat")
                        ' With cStat 103 and xMotivo "X", Ds_Status_Servico grows by "103: X"
                        ' followed by vbCr.
                        Ds_Status_Servico = Ds_Status_Servico & cStat & ": "
                    End If

                    If xmlLer_RetornoWS.Name = "xMotivo" Then
                        xMotivo = xmlLer_RetornoWS.ReadElementString("xMotivo")
                        Ds_Status_Servico = Ds_Status_Servico & xMotivo & vbCr
                    End If
                End If

                ' The status-query reply copies tpAmb, verAplic, dhRecbto, nProt and digVal onto
                ' the invoice row, one UPDATE per element as it is read. A reply that repeats an
                ' element leaves the last value stored.
                If CanalResposta = "retConsSitNFe" Then
                    If xmlLer_RetornoWS.Name = "tpAmb" Then
                        tpAmb = xmlLer_RetornoWS.ReadElementString("tpAmb")
                        ' CInt converts tpAmb before it goes into the SQL, so only a numeric
                        ' environment value reaches the statement.
                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET NR_AMBIENTE_NFE = " & CInt(tpAmb) & " WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                    End If
                    If xmlLer_RetornoWS.Name = "verAplic" Then
                        verAplic = xmlLer_RetornoWS.ReadElementString("verAplic")
                        ' Doubling each single quote keeps the value inside the SQL string
                        ' literal, e.g. O'X becomes O''X.
                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DS_VERSAO_NFE = '" & Replace(verAplic, "'", "''") & "' WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                    End If
                    If xmlLer_RetornoWS.Name = "dhRecbto" Then
                        Dt_Protocolo_NFe = xmlLer_RetornoWS.ReadElementString("dhRecbto")
                        ' Only the date and time are kept, without the time zone offset, and the 'T'
                        ' between them becomes a space so CONVERT with style 102 can read the value.
                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DT_PROTOCOLO_NFE = CONVERT(DATETIME, '" & Replace(Replace(Mid(Dt_Protocolo_NFe, 1, 19), "T", " "), "'", "''") & "', 102) WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                    End If
                    If xmlLer_RetornoWS.Name = "nProt" Then
                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET NR_PROTOCOLO_NFE = '" & Replace(xmlLer_RetornoWS.ReadElementString("nProt"), "'", "''") & "' WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                    End If
                    If xmlLer_RetornoWS.Name = "digVal" Then
                        DigestValue = xmlLer_RetornoWS.ReadElementString("digVal")
                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DS_DIGEST_VALUE_NFE = '" & Replace(DigestValue, "'", "''") & "' WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                    End If

                    ' A reply can carry several cStat/xMotivo pairs. cStat keeps the
                    ' last one and Ds_Status_Servico keeps them all.
                    If xmlLer_RetornoWS.Name = "cStat" Then
                        cStat = xmlLer_RetornoWS.ReadElementString("cStat")
                        Ds_Status_Servico = Ds_Status_Servico & cStat & ": "
                    End If

                    If xmlLer_RetornoWS.Name = "xMotivo" Then
                        xMotivo = xmlLer_RetornoWS.ReadElementString("xMotivo")
                        Ds_Status_Servico = Ds_Status_Servico & xMotivo & vbCr
                    End If
                End If

                ' The receipt-query reply stores the same protocol fields as retConsSitNFe. It
                ' also keeps DS_STATUS_RETORNO_NFE in step with xMotivo.
                If CanalResposta = "retConsReciNFe" Then
                    If xmlLer_RetornoWS.Name = "tpAmb" Then
                        tpAmb = xmlLer_RetornoWS.ReadElementString("tpAmb")
                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET NR_AMBIENTE_NFE = " & CInt(tpAmb) & " WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                    End If
                    If xmlLer_RetornoWS.Name = "verAplic" Then
                        verAplic = xmlLer_RetornoWS.ReadElementString("verAplic")
                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DS_VERSAO_NFE = '" & Replace(verAplic, "'", "''") & "' WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                    End If
                    If xmlLer_RetornoWS.Name = "dhRecbto" Then
                        Dt_Protocolo_NFe = xmlLer_RetornoWS.ReadElementString("dhRecbto")
                        ' This is the same 19-character trim and T-to-space change described in
                        ' the retConsSitNFe branch.
                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DT_PROTOCOLO_NFE = CONVERT(DATETIME, '" & Replace(Replace(Mid(Dt_Protocolo_NFe, 1, 19), "T", " "), "'", "''") & "', 102) WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                    End If
                    If xmlLer_RetornoWS.Name = "nProt" Then
                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET NR_PROTOCOLO_NFE = '" & Replace(xmlLer_RetornoWS.ReadElementString("nProt"), "'", "''") & "' WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                    End If
                    If xmlLer_RetornoWS.Name = "digVal" Then
                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DS_DIGEST_VALUE_NFE = '" & Replace(xmlLer_RetornoWS.ReadElementString("digVal"), "'", "''") & "' WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                    End If


                    If xmlLer_RetornoWS.Name = "cStat" Then
                        cStat = xmlLer_RetornoWS.ReadElementString("cStat")
                        Ds_Status_Servico = Ds_Status_Servico & cStat & ": "
                    End If

                    If xmlLer_RetornoWS.Name = "xMotivo" Then
                        xMotivo = xmlLer_RetornoWS.ReadElementString("xMotivo")
                        Ds_Status_Servico = Ds_Status_Servico & xMotivo & vbCr
                    End If

                    ' This block is not tied to an element name, so it runs on every node read in
                    ' this channel. The column ends up with the last xMotivo seen, with quotes
                    ' removed instead of doubled, and holds an empty string until one is read.
                    If cStat = 100 Then
                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DS_STATUS_RETORNO_NFE = '" & Replace(xMotivo, "'", "") & "' WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                    Else
                        ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET DS_STATUS_RETORNO_NFE = '" & Replace(xMotivo, "'", "") & "' WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
                    End If
                End If

                ' The status-service, registration-query and destinadas replies only accumulate
                ' cStat/xMotivo. They write nothing to the invoice row inside the loop.
                If CanalResposta = "retConsStatServ" Then
                    If xmlLer_RetornoWS.Name = "cStat" Then
                        cStat = xmlLer_RetornoWS.ReadElementString("cStat")
                        Ds_Status_Servico = Ds_Status_Servico & cStat & ": "
                    End If
                    If xmlLer_RetornoWS.Name = "xMotivo" Then
                        xMotivo = xmlLer_RetornoWS.ReadElementString("xMotivo")
                        Ds_Status_Servico = Ds_Status_Servico & xMotivo & vbCr
                    End If
                End If
                If CanalResposta = "retConsCad" Then
                    If xmlLer_RetornoWS.Name = "cStat" Then
                        cStat = xmlLer_RetornoWS.ReadElementString("cStat")
                        Ds_Status_Servico = Ds_Status_Servico & cStat & ": "
                    End If
                    If xmlLer_RetornoWS.Name = "xMotivo" Then
                        xMotivo = xmlLer_RetornoWS.ReadElementString("xMotivo")
                        Ds_Status_Servico = Ds_Status_Servico & xMotivo & vbCr
                    End If
                End If
                If CanalResposta = "retDownloadNFe" Then
                    If xmlLer_RetornoWS.Name = "cStat" Then
                        cStat = xmlLer_RetornoWS.ReadElementString("cStat")
                        Ds_Status_Servico = Ds_Status_Servico & cStat & ": "
                    End If
                    If xmlLer_RetornoWS.Name = "xMotivo" Then
                        xMotivo = xmlLer_RetornoWS.ReadElementString("xMotivo")
                        Ds_Status_Servico = Ds_Status_Servico & xMotivo & vbCr
                    End If
                    ' Once a cStat of 140 has been read in the download channel, the whole working
                    ' file is reloaded with LINQ to XML, and the loop ends through one of the two
                    ' Exit Do statements.
                    If cStat = 140 Then
                        Dim arquivoDownload As XDocument = XDocument.Load(My.Application.Info.DirectoryPath & "\NFe\Retorno_WS_" & _codigoUsuario & ".xml")
                        ' The root's namespace is reused for every lookup, so nfeProc and protNFe
                        ' are found only when they carry that same namespace.
                        Dim xmlNameSpace As XNamespace = arquivoDownload.Root.Name.Namespace

                        ' Only the first nfeProc and first protNFe anywhere under the root are
                        ' used. Any further documents in the reply are ignored.
                        Dim nodeNfeProc As XElement = (From xml_linq In arquivoDownload.Descendants(xmlNameSpace + "nfeProc")
                                           Select xml_linq).FirstOrDefault()

                        Dim protNfe As XElement = (From xml_linq In arquivoDownload.Descendants(xmlNameSpace + "protNFe")
                                           Select xml_linq).FirstOrDefault()

                        If nodeNfeProc IsNot Nothing And protNfe IsNot Nothing Then
                            ' The reader is closed and set to Nothing before the file write. The
                            ' close at the end of the method then skips it.
                            xmlLer_RetornoWS.Close()
                            xmlLer_RetornoWS = Nothing

                            ' Inserir Nome do Arquivo de Download
                            chNFe = protNfe.Descendants(xmlNameSpace + "chNFe").FirstOrDefault

                            ' The downloaded document is saved as <chNFe>.xml in
                            ' Download\Recepcao, with an XML declaration followed by the nfeProc
                            ' element serialised as text.
                            EscreverArq = File.CreateText(My.Application.Info.DirectoryPath & "\NFe\Download\Recepcao\" & chNFe & ".xml")
                            EscreverArq.Write("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>")
                            EscreverArq.Write(nodeNfeProc.ToString)
                            EscreverArq.Close()
                            Exit Do
                        End If
                        ' Reached when cStat is 140 but nfeProc or protNFe is missing. The loop
                        ' still stops and nothing is saved.
                        Exit Do
                    End If
                End If

                If CanalResposta = "retconsNFeDest" Then
                    If xmlLer_RetornoWS.Name = "cStat" Then
                        cStat = xmlLer_RetornoWS.ReadElementString("cStat")
                        Ds_Status_Servico = Ds_Status_Servico & cStat & ": "
                    End If
                    If xmlLer_RetornoWS.Name = "xMotivo" Then
                        xMotivo = xmlLer_RetornoWS.ReadElementString("xMotivo")
                        Ds_Status_Servico = Ds_Status_Servico & xMotivo & vbCr
                    End If
                End If
            Loop

            ' cStat is an Integer, so this check always passes. With no cStat in the
            ' reply, 0 is recorded as the status.
            If IsNumeric(cStat) Then
                ' Every reply that parses completely records its code: it is added to the status
                ' table if new and then stored on the invoice row.
                Validar_Status_Retorno_NFe(cStat, xMotivo)
                ConexaoBd.CnBanco.Execute(String.Format("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET CD_STATUS_NFE_RETORNO = {0} WHERE CD_LANCAMENTO = {1}", cStat, _notaFiscal.Codigo))
            End If

            ' The result decides how the status is reported. cStat 105 is logged silently. 100 and
            ' 103 are neither logged nor shown. 0, meaning no cStat was read, logs an empty
            ' status. Any value above 112, for example 204, opens a message box.
            If cStat <= 112 Then
                If cStat <> 103 And cStat <> 100 Then
                    _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, Ds_Status_Servico))
                End If
            Else
                MsgBox(Ds_Status_Servico, MsgBoxStyle.Critical, My.Application.Info.Title)
            End If
            ' 110 satisfies the check above as well, so it produces both the status log and this
            ' extra log entry. 301 and 302 produce a message box plus this entry.
            If cStat = 110 Or cStat = 301 Or cStat = 302 Then
                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, String.Format("{0}: NOTA FISCAL COM USO DENEGADO!{1}" & vbCrLf & "EFETUE O CANCELAMENTO DA NOTA FISCAL PRA ESTORNAR OS DADOS FINANCEIROS!", System.Reflection.MethodBase.GetCurrentMethod().Name, vbNewLine))
            End If

            ' The results are published only on the normal path. If parsing throws, the caller
            ' still sees whatever values these members held before the call.
            Retorno_WS_Envio = Ds_Status_Servico
            Cd_Status_Retorno_WS_Envio = cStat

            ' The reader is still open here unless the download branch already closed it.
            If xmlLer_RetornoWS IsNot Nothing Then
                xmlLer_RetornoWS.Close()
            End If

        Catch ex As Exception
            ' Close errors, including a writer that was never created, are swallowed so the
            ' original error still reaches the log. The reader is closed too, so the next reply
            ' can recreate the file.
            Try
                EscreverArq.Close()
                EscreverArq = Nothing
            Catch
            End Try
            If xmlLer_RetornoWS IsNot Nothing Then xmlLer_RetornoWS.Close()

            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the signed NF-e stored as Assinadas\&lt;key&gt;-nfe_sign.xml in an enviNFe batch and
    ''' saves it in Lotes. It also stores the batch number on the invoice row. If any step fails,
    ''' the message is logged and the remaining steps are skipped.
    ''' </summary>
    Public Sub XML_Lote_3_10(Nr_ChaveNFE As String)
        Try
            Dim LerArq As StreamReader = File.OpenText(My.Application.Info.DirectoryPath & "\NFe\Assinadas\" & Nr_ChaveNFE & "-nfe_sign.xml")
            Dim Ds_XML_NFe As String = LerArq.ReadToEnd
            LerArq.Close()
            ' Keeps the text between the first and second "?>". For "<?xml ...?><NFe>...</NFe>"
            ' that gives "<NFe>...</NFe>". A file with no "?>" makes index 1 throw, and the Catch
            ' logs the error.
            Ds_XML_NFe = Split(Ds_XML_NFe, "?>")(1)

            ' Mid(key, 35, 42) starts at character 35 and runs to the end of the key. For a
            ' 44-character key that is the last 10 characters, and they serve as file name, idLote
            ' and NR_LOTE_NFE alike.
            Dim EscreverArq As StreamWriter = File.CreateText(My.Application.Info.DirectoryPath & "\NFe\Lotes\" & Mid(Nr_ChaveNFE, 35, 42) & "-env-lot.xml")
            EscreverArq.Write("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>")
            ' The versao attribute comes from Versao_Dados("envNFe"). indSinc is always written as
            ' 0.
            EscreverArq.Write("<enviNFe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & "  versao=" & Chr(34) & Versao_Dados("envNFe") & Chr(34) & ">")
            EscreverArq.Write("<idLote>" & Mid(Nr_ChaveNFE, 35, 42) & "</idLote>")
            EscreverArq.Write("<indSinc>0</indSinc>")
            EscreverArq.Write(Ds_XML_NFe)
            EscreverArq.Write("</enviNFe>")
            EscreverArq.Close()

            ' The batch number goes into the SQL unquoted, so the key's characters from position
            ' 35 on must be digits for this statement to succeed.
            ConexaoBd.CnBanco.Execute("UPDATE DBO.TBL_NOTAS_FATURAMENTO SET NR_LOTE_NFE = " & Mid(Nr_ChaveNFE, 35, 42) & " WHERE CD_LANCAMENTO = " & _notaFiscal.Codigo)
        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try
    End Sub
#End Region
#End Region
#End Region

    ''' <summary>
    ''' Adds cStat to TBL_NFE_STATUS_RETORNO only when Funcoes.Busca_Count finds no row with that
    ''' code. A code already present keeps its stored description even if xMotivo now differs.
    ''' </summary>
    Public Sub Validar_Status_Retorno_NFe(cStat As Integer, xMotivo As String)
        Try
            If Funcoes.Busca_Count("TBL_NFE_STATUS_RETORNO", "CD_STATUS_RETORNO = " & cStat) = 0 Then
                ' At most the first 255 characters of xMotivo are stored, with single quotes
                ' doubled for the SQL literal.
                ConexaoBd.CnBanco.Execute("INSERT INTO DBO.TBL_NFE_STATUS_RETORNO (CD_STATUS_RETORNO, DS_STATUS_RETORNO) " &
                                                         "                                 VALUES(" & cStat & ",'" & Replace(Mid(xMotivo, 1, 255), "'", "''") & "' )")
            End If
        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Returns the product-level CST when TBL_MATERIAIS has one, otherwise cstProduto. tipo 1
    ''' selects the PIS column, and any other value selects COFINS.
    ''' </summary>
    Private Function BuscarHierarquiaCst(codigoProduto As String, cstProduto As String, tipo As Integer) As String
        Dim cst As String = String.Empty
        ' Both arms differ only in the tipo passed. tipo 3, for example, goes through the second
        ' arm and reads the COFINS column.
        Dim cstPrioridadeProduto As String = If(tipo = 1, Funcoes.retornarValorConsulta(Of String)(MontarQueryCstProduto(codigoProduto, 1), "", False), Funcoes.retornarValorConsulta(Of String)(MontarQueryCstProduto(codigoProduto, 2), "", False))

        ' An empty lookup result means the product has no CST of its own, so the tax-based CST
        ' passed in is used.
        If cstPrioridadeProduto <> "" Then
            cst = cstPrioridadeProduto
        Else 'Caso não exista CST por Produto, usa CST por Impostos
            cst = cstProduto
        End If

        Return cst
    End Function

    Private Function MontarQueryCstProduto(codigoProduto As String, tipo As Integer) As String
        Dim query As New System.Text.StringBuilder
        If tipo = 1 Then
            query.Append(" SELECT CD_SITTRIBUTARIA_PIS_MATERIAL ")
        Else
            query.Append(" SELECT CD_SITTRIBUTARIA_COFINS_MATERIAL ")
        End If
        query.Append(" FROM TBL_MATERIAIS ")
        ' codigoProduto is inserted without quotes, so it must be numeric text or the query fails.
        query.Append(String.Format(" WHERE CD_MATERIAL = {0} ", codigoProduto))
        Return query.ToString

    End Function

    ''' <summary>
    ''' Returns True when the entity's classification has NR_TIPO_CLASSFICACAO equal to 1, found by
    ''' joining TBL_ENTIDADES to TBL_ENTIDADES_CLASSIFICACAO on CD_CLASSIFICACAO.
    ''' </summary>
    Private Function EntidadeConsumidorFinal(codigoEntidade As Integer) As Boolean
        Dim repositorio As New Mivorio.Empresarial.Repositorio.RepositorioBase

        Dim query As New Text.StringBuilder
        Try
            query.AppendLine("SELECT TBL_ENTIDADES_CLASSIFICACAO.NR_TIPO_CLASSFICACAO")
            query.AppendLine("FROM TBL_ENTIDADES")
            query.AppendLine("JOIN TBL_ENTIDADES_CLASSIFICACAO")
            query.AppendLine("    ON TBL_ENTIDADES_CLASSIFICACAO.CD_CLASSIFICACAO = TBL_ENTIDADES.CD_CLASSIFICACAO")
            query.AppendLine(String.Format("WHERE TBL_ENTIDADES.CD_ENTIDADE = {0}", codigoEntidade))
            ' The String result is compared with the number 1, so "1" gives True. Text that cannot
            ' convert to a number throws and is handled by the Catch below.
            Return repositorio.BuscarPorQuery(Of String)(query.ToString) = 1

        Catch ex As Exception

            ' The error is rethrown as a plain Exception that keeps only the message, not the
            ' original exception type or stack trace.
            Throw New Exception(ex.Message)

        End Try
    End Function

#Region " Componentes Windows Form Designer generated code "

#End Region
End Class
