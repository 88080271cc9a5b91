Imports System.IO
Imports System.Xml
Imports Ninject
Imports Mivorio.Empresarial.BD
Imports Mivorio.Empresarial.DBO
Imports Mivorio.Empresarial.Entities.Faturamento
Imports Mivorio.Empresarial.Negocios
Imports Mivorio.Empresarial.Negocios.Cadastros
Imports Mivorio.Empresarial.Repositorio.Faturamentos
Imports Mivorio.Empresarial.Repositorio.Financeiro
Imports NotaFiscalFaturamento = Mivorio.Empresarial.Entities.Faturamento.NotaFiscal.NotaFiscal

Partial Public Class NfeInvoiceProcessor

    ''' <summary>
    ''' Keeps the state and the note's user and branch codes; Ambiente_NFE filters on _codigoFilial,
    ''' the catch blocks log with _codigoUsuario and _notaFiscal.Codigo, and the payment writers use
    ''' both repositories created here.
    ''' </summary>
    Public Sub New(uf As String, versaoNfe As String, notaFiscal As NotaFiscalFaturamento)
        _uf = uf
        _versaoNfe = versaoNfe
        _notaFiscal = notaFiscal
        _codigoUsuario = notaFiscal.CodigoUsuario
        _codigoFilial = notaFiscal.CodigoFilial
        _buscaLogServico = New BuscaLogServico(IoC.Kernel.Get(Of BancoContexto)(), ConexaoBd.nomeBancoDeDados)
        _financeiroRepositorio = New FinanceiroRepositorio(RepositorioBaseEmpresarial.ObterInstancia())
        _faturamentoRepositorio = New FaturamentoRepositorio()
    End Sub

    ''' <summary>
    ''' Writes NFe\Geradas\&lt;chave&gt;-nfe.xml, NF-e 4.00, from the note: its branch (emit), client (dest),
    ''' items with their taxes, totals, payments and observation; returns its key in chave.
    ''' </summary>
    Public Sub CriaXmlNfeFaturamento(ByRef chave As String, codigoLancamento As Integer)
        Dim repositorio = RepositorioBaseEmpresarial.ObterInstancia()
        ' The issuer and client queries take their keys from this row (CD_EMPRESA, CD_FILIAL,
        ' CD_ENTIDADE), and all rows are read late-bound, so any missing column fails only when it
        ' is touched.
        Dim nota = repositorio.BuscarPorQuery("SELECT * FROM TBL_NOTAS_FATURAMENTO WHERE CD_LANCAMENTO = ?", codigoLancamento)
        Dim emitente = repositorio.BuscarPorQuery("SELECT F.*, E.DS_EMPRESA, C.DS_CIDADE, C.DS_UF, C.CD_IBGE FROM TBL_EMPRESAS_FILIAIS F JOIN TBL_EMPRESAS E ON E.CD_EMPRESA = F.CD_EMPRESA " &
                                                  "JOIN TBL_ENDERECO_CIDADES C ON C.CD_CIDADE = F.CD_CIDADE WHERE F.CD_EMPRESA = ? AND F.CD_FILIAL = ?", nota.CD_EMPRESA, nota.CD_FILIAL)
        Dim destinatario = repositorio.BuscarPorQuery("SELECT E.*, C.DS_CIDADE, C.DS_UF, C.CD_IBGE FROM TBL_CLIENTES E JOIN TBL_ENDERECO_CIDADES C ON C.CD_CIDADE = E.CD_CIDADE WHERE E.CD_CLIENTE = ?", nota.CD_ENTIDADE)
        ' Ordering by CD_ID fixes the order of the det elements, and so the nItem numbers given
        ' below.
        Dim itens = repositorio.BuscarTodosPorQuery("SELECT I.*, M.DS_MATERIAL, M.NR_NCM, M.DS_UNIDADE FROM TBL_NOTAS_FATURAMENTO_ITENS I JOIN TBL_MATERIAIS M ON M.CD_MATERIAL = I.CD_MATERIAL " &
                                                    "WHERE I.CD_LANCAMENTO = ? ORDER BY I.CD_ID", codigoLancamento).ToList()
        Dim emissao = CDate(nota.DT_EMISSAO)
        Dim cnpjEmitente = CStr(emitente.NR_CNPJ).Replace(".", "").Replace("/", "").Replace("-", "")
        Dim digito As String = "", codigoNumerico As String = ""
        ' digito and codigoNumerico start empty and are later written as cDV and cNF, so whatever
        ' this call leaves in them is what reaches the XML.
        chave = ChaveAcesso_NFE_3_10(GetStateCode(_uf), Format(emissao, "yy"), Format(emissao, "MM"), cnpjEmitente, "55", nota.CD_SERIE_NF, nota.NR_DOCUMENTO, "1", digito, codigoNumerico, codigoLancamento)

        ' CreateDirectory does nothing for folders that already exist; Lotes is where
        ' WS_EnviarNFE_3_10 looks for the batch.
        For Each pasta In {"Geradas", "Assinadas", "Lotes"}
            Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NFe\" & pasta)
        Next
        ' UTF8Encoding(False) writes no byte-order mark; the file is named after the key just
        ' computed.
        Dim xml As New XmlTextWriter(My.Application.Info.DirectoryPath & "\NFe\Geradas\" & chave & "-nfe.xml", New Text.UTF8Encoding(False))
        ' Finally closes the writer even when a query value fails mid-way, which leaves a partial
        ' file under Geradas.
        Try
            xml.WriteStartDocument()
            xml.WriteStartElement("NFe", "http://www.portalfiscal.inf.br/nfe")
            xml.WriteStartElement("infNFe")
            xml.WriteAttributeString("Id", "NFe" & chave)
            xml.WriteAttributeString("versao", _versaoNfe)

            ' idDest is 1 only when the client's UF equals the processor's UF, otherwise 2; a null
            ' natOp becomes "VENDA"; dhEmi carries the offset, so 14:30 at UTC-3 ends in
            ' "T14:30:00-03:00".
            Grupo(xml, "ide", "cUF", GetStateCode(_uf), "cNF", codigoNumerico, "natOp", If(IsDBNull(nota.DS_NATUREZA_OPERACAO), "VENDA", nota.DS_NATUREZA_OPERACAO),
                  "mod", "55", "serie", nota.CD_SERIE_NF, "nNF", nota.NR_DOCUMENTO, "dhEmi", emissao.ToString("yyyy-MM-dd\THH:mm:sszzz"), "tpNF", 1,
                  "idDest", If(CStr(destinatario.DS_UF) = _uf, 1, 2), "cMunFG", emitente.CD_IBGE, "tpImp", 1, "tpEmis", 1, "cDV", digito, "tpAmb", Ambiente_NFE(),
                  "finNFe", 1, "indFinal", If(EntidadeConsumidorFinal(CInt(nota.CD_ENTIDADE)), 1, 0), "indPres", 9, "indIntermed", If(CBool(nota.X_INTERMEDIADOR_MARKETPLACE), 1, 0),
                  "procEmi", 0, "verProc", My.Application.Info.Version.ToString())

            xml.WriteStartElement("emit")
            Campos(xml, "CNPJ", cnpjEmitente, "xNome", emitente.DS_EMPRESA)
            Endereco(xml, "enderEmit", emitente)
            Campos(xml, "IE", RemoverCaracteresInvalidosInscricaoEstadual(emitente.NR_INSCRICAO_ESTADUAL), "CRT", emitente.NR_CRT)
            xml.WriteEndElement()

            Dim documentoDestinatario = CStr(destinatario.NR_CNPJCPF).Replace(".", "").Replace("/", "").Replace("-", "")
            ' A DB null or empty registration becomes Nothing, which decides indIEDest and whether
            ' IE is written below.
            Dim inscricaoDestinatario = If(IsDBNull(destinatario.NR_INSCRICAO_ESTADUAL), Nothing, RemoverCaracteresInvalidosInscricaoEstadual(destinatario.NR_INSCRICAO_ESTADUAL))
            xml.WriteStartElement("dest")
            ' Only a 14-character document is tagged CNPJ; any other length, including an empty
            ' one, is tagged CPF.
            Campos(xml, If(documentoDestinatario.Length = 14, "CNPJ", "CPF"), documentoDestinatario, "xNome", destinatario.DS_NOME)
            Endereco(xml, "enderDest", destinatario)
            Campos(xml, "indIEDest", If(String.IsNullOrEmpty(inscricaoDestinatario), 9, 1))
            If Not String.IsNullOrEmpty(inscricaoDestinatario) Then xml.WriteElementString("IE", inscricaoDestinatario)
            xml.WriteEndElement()

            ' A Nothing result is replaced by an empty list, so no autXML is written instead of
            ' failing.
            For Each autorizado In If(BuscarCpfCnpjPessoasAutorizadas(codigoLancamento), New List(Of String))
                Grupo(xml, "autXML", If(autorizado.Length = 14, "CNPJ", "CPF"), autorizado)
            Next

            Dim numeroItem = 0
            For Each item In itens
                numeroItem += 1
                xml.WriteStartElement("det")
                xml.WriteAttributeString("nItem", numeroItem)
                ' Quantities and unit prices go out with four decimals and the line total with
                ' two, all through Valor so the decimal mark is a dot.
                Grupo(xml, "prod", "cProd", item.CD_MATERIAL, "cEAN", "SEM GTIN", "xProd", item.DS_MATERIAL, "NCM", item.NR_NCM, "CFOP", item.NR_CFOP, "uCom", item.DS_UNIDADE,
                      "qCom", Valor(item.NR_QUANTIDADE, 4), "vUnCom", Valor(item.VL_UNITARIO, 4), "vProd", Valor(item.VL_TOTAL, 2), "cEANTrib", "SEM GTIN", "uTrib", item.DS_UNIDADE,
                      "qTrib", Valor(item.NR_QUANTIDADE, 4), "vUnTrib", Valor(item.VL_UNITARIO, 4), "indTot", 1)
                xml.WriteStartElement("imposto")
                xml.WriteStartElement("ICMS")
                ' Every item gets the same ICMS00 group with orig 0, CST 00 and modBC 3; only the
                ' base, rate and amount come from the item.
                Grupo(xml, "ICMS00", "orig", 0, "CST", "00", "modBC", 3, "vBC", Valor(item.VL_BASE_ICMS, 2), "pICMS", Valor(item.AL_ICMS, 2), "vICMS", Valor(item.VL_ICMS, 2))
                xml.WriteEndElement()
                xml.WriteStartElement("PIS")
                ' The PIS and COFINS bases are the item's VL_TOTAL, and BuscarHierarquiaCst gets 1
                ' here and 2 for COFINS.
                Grupo(xml, "PISAliq", "CST", BuscarHierarquiaCst(item.CD_MATERIAL, item.CD_CST_PIS, 1), "vBC", Valor(item.VL_TOTAL, 2), "pPIS", Valor(item.AL_PIS, 2), "vPIS", Valor(item.VL_PIS, 2))
                xml.WriteEndElement()
                xml.WriteStartElement("COFINS")
                Grupo(xml, "COFINSAliq", "CST", BuscarHierarquiaCst(item.CD_MATERIAL, item.CD_CST_COFINS, 2), "vBC", Valor(item.VL_TOTAL, 2), "pCOFINS", Valor(item.AL_COFINS, 2), "vCOFINS", Valor(item.VL_COFINS, 2))
                xml.WriteEndElement()
                ' Closes imposto, then det.
                xml.WriteEndElement()
                xml.WriteEndElement()
            Next

            ' Sums one column over all items before formatting: VL_ICMS of 10.5 and 4.25 gives
            ' "14.75".
            Dim soma = Function(campo As String) Valor(itens.Sum(Function(item) CDec(CType(item, LinhaConsulta).Valores(campo))), 2)
            xml.WriteStartElement("total")
            ' Only the base, ICMS, products, PIS and COFINS totals are summed; the others are
            ' fixed at "0.00", and vNF is the note's own VL_TOTAL, not a sum of items.
            Grupo(xml, "ICMSTot", "vBC", soma("VL_BASE_ICMS"), "vICMS", soma("VL_ICMS"), "vICMSDeson", "0.00", "vFCP", "0.00", "vBCST", "0.00", "vST", "0.00",
                  "vFCPST", "0.00", "vFCPSTRet", "0.00", "vProd", soma("VL_TOTAL"), "vFrete", "0.00", "vSeg", "0.00", "vDesc", "0.00", "vII", "0.00", "vIPI", "0.00",
                  "vIPIDevol", "0.00", "vPIS", soma("VL_PIS"), "vCOFINS", soma("VL_COFINS"), "vOutro", "0.00", "vNF", Valor(nota.VL_TOTAL, 2))
            xml.WriteEndElement()
            Grupo(xml, "transp", "modFrete", 9)
            ' The writer emits elements in call order, so transp, pag, infIntermed and infAdic
            ' appear in the file in this sequence.
            GerarDadosPagamento(xml, codigoLancamento, OrigemPagamento.NotaFiscal)
            GerarDadosIntermediadorNotaFiscal(xml, codigoLancamento)
            If Not IsDBNull(nota.DS_OBS) AndAlso CStr(nota.DS_OBS).Trim() <> "" Then Grupo(xml, "infAdic", "infCpl", CStr(nota.DS_OBS).Trim())

            ' Closes infNFe and NFe; nothing here signs the file.
            xml.WriteEndElement()
            xml.WriteEndElement()
            xml.WriteEndDocument()
        Finally
            ' Close flushes the buffered output to the file.
            xml.Close()
        End Try
    End Sub

    ''' <summary>Writes the elements given as name and value pairs.</summary>
    Private Shared Sub Campos(xml As XmlTextWriter, ParamArray nomesEValores As Object())
        ' Values go through CStr, so decimals must arrive already formatted by Valor; an odd
        ' number of arguments fails at i + 1.
        For i = 0 To nomesEValores.Length - 1 Step 2
            xml.WriteElementString(CStr(nomesEValores(i)), CStr(nomesEValores(i + 1)))
        Next
    End Sub

    ''' <summary>
    ''' Wraps the pairs in one parent element, so an empty list still writes an empty element.
    ''' </summary>
    Private Shared Sub Grupo(xml As XmlTextWriter, nome As String, ParamArray nomesEValores As Object())
        xml.WriteStartElement(nome)
        Campos(xml, nomesEValores)
        xml.WriteEndElement()
    End Sub

    Private Shared Sub Endereco(xml As XmlTextWriter, nome As String, entidade As Object)
        ' Both issuer and client rows supply these columns through the city join; the CEP only
        ' loses its hyphen.
        Grupo(xml, nome, "xLgr", entidade.DS_ENDERECO, "nro", entidade.NR_ENDERECO, "xBairro", entidade.DS_BAIRRO, "cMun", entidade.CD_IBGE,
              "xMun", entidade.DS_CIDADE, "UF", entidade.DS_UF, "CEP", CStr(entidade.NR_CEP).Replace("-", ""))
    End Sub

    ''' <summary>A value with a dot and so many decimals, as the NF-e writes it.</summary>
    Private Shared Function Valor(numero As Object, casas As Integer) As String
        ' The invariant culture keeps the dot whatever the machine's culture is: 12.5 with 4
        ' places gives "12.5000".
        Return CDec(numero).ToString("F" & casas, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Sends the signed NF-e's batch to SEFAZ's NFeAutorizacao4 and records its receipt.</summary>
    Public Sub WS_EnviarNFE_3_10(nomeCertificado As String, url As String, chave As String)
        Try
            ' Writes the batch first; the load below expects it under Lotes, and for a
            ' 44-character key Mid from position 35 takes its last ten characters as the file
            ' name.
            XML_Lote_3_10(chave)
            Dim lote As New XmlDocument
            lote.Load(My.Application.Info.DirectoryPath & "\NFe\Lotes\" & Mid(chave, 35, 42) & "-env-lot.xml")
            Dim servico As New NfeAutorizacao4.NFeAutorizacao4 With {.Url = url}
            ' The client certificate from Busca_X509 authenticates the call.
            servico.ClientCertificates.Add(Busca_X509(nomeCertificado))
            ' The response's root element is passed as text with the name of the return it holds.
            Ler_XML_RetornoWS_3_10("retEnviNFe", servico.nfeAutorizacaoLote(lote.DocumentElement).OuterXml)
        Catch ex As Exception
            ' The failure is only logged, not rethrown, so the caller cannot tell from this call
            ' whether the batch was sent.
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try
    End Sub

    ''' <summary>Asks SEFAZ's NFeRetAutorizacao4 for the result of the note's batch receipt and records its protocol and status.</summary>
    Public Sub WS_Retorno_NFE_3_10(nomeCertificado As String, url As String, chave As String, nrTelaNFe As Long, atualizaHistorico As Boolean)
        Try
            ' The receipt comes from the note's row rather than from the send call, so
            ' NR_RECIBO_NFE must already hold it.
            Dim recibo = RepositorioBaseEmpresarial.ObterInstancia().BuscarPorQuery(Of Decimal)("SELECT NR_RECIBO_NFE FROM TBL_NOTAS_FATURAMENTO WHERE CD_LANCAMENTO = ?", _notaFiscal.Codigo)
            Dim consulta As New XmlDocument
            ' Versao_Dados ignores its argument, so consReciNFe carries the NF-e version.
            consulta.LoadXml("<consReciNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & Versao_Dados("consReciNFe") & """><tpAmb>" & Ambiente_NFE() & "</tpAmb><nRec>" & recibo & "</nRec></consReciNFe>")
            Dim servico As New NfeRetAutorizacao4.NFeRetAutorizacao4 With {.Url = url}
            servico.ClientCertificates.Add(Busca_X509(nomeCertificado))
            Ler_XML_RetornoWS_3_10("retConsReciNFe", servico.nfeRetAutorizacaoLote(consulta.DocumentElement).OuterXml)
        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message))
        End Try
    End Sub

    ''' <summary>The branch's NF-e environment: "1" production, "2" homologation (without settings).</summary>
    Public Function Ambiente_NFE() As String
        ' A missing configuration row returns Nothing, which the If turns into "2".
        Return If(RepositorioBaseEmpresarial.ObterInstancia().BuscarPorQuery(Of String)("SELECT NR_AMBIENTE FROM TBL_NFE_CONFIGURACOES WHERE CD_FILIAL = ?", _codigoFilial), "2")
    End Function

    ''' <summary>The access key's check digit: weights 2 to 9 from the right; a remainder of 0 or 1 gives 0.</summary>
    Public Function DigitoModulo11(chave As String) As String
        ' Weights cycle 2 to 9 from the rightmost digit: "123" gives 3×2 + 2×3 + 1×4 = 16,
        ' remainder 5, so "6"; a non-digit makes CInt throw.
        Dim soma = 0, peso = 2
        For i = chave.Length - 1 To 0 Step -1
            soma += CInt(chave(i).ToString()) * peso
            peso = If(peso = 9, 2, peso + 1)
        Next
        Dim resto = soma Mod 11
        Return If(resto < 2, "0", CStr(11 - resto))
    End Function

    ''' <summary>The layout version of a service's data: the NF-e's.</summary>
    Public Function Versao_Dados(servico As String) As String
        ' Every service gets the same value, the version given to the constructor.
        Return _versaoNfe
    End Function

End Class
