' Builds the NF-e pieces that depend on payment and lookup data. It resolves a web service address
' from webservices.xml and a schema path from the NF-e version, and stores a generated XML file's
' bytes in TBL_NOTAS_FATURAMENTO through an ADO transaction. It writes the pag/detPag, card and
' infIntermed elements into a caller's XmlTextWriter. GerarDadosPagamento,
' GerarDadosIntermediadorNotaFiscal and the card helper read the two repository fields. The
' fallback payment writer creates its own repositories instead.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Imports ADODB

Imports Mivorio.Empresarial.BD
Imports Mivorio.Empresarial.BD.Tabelas
Imports Mivorio.Empresarial.DBO
Imports Mivorio.Empresarial.Entities
Imports Mivorio.Empresarial.Entities.Entidades
Imports Mivorio.Empresarial.Entities.Faturamento
Imports Mivorio.Empresarial.Entities.Faturamento.NotaFiscal
Imports Mivorio.Empresarial.Entities.Financeiro
Imports Mivorio.Empresarial.Entities.Financeiro.Enumeradores
Imports Mivorio.Empresarial.Enumeradores
Imports Mivorio.Empresarial.IntegracaoTributario
Imports Mivorio.Empresarial.Negocios.Cadastros
Imports Mivorio.Empresarial.Repositorio.Faturamentos
Imports Mivorio.Empresarial.Repositorio.Financeiro

Imports NotaFiscalFaturamento = Mivorio.Empresarial.Entities.Faturamento.NotaFiscal.NotaFiscal
Imports NotaFiscalTabelas = Mivorio.Empresarial.BD.Tabelas.NotaFiscal
Imports Transportadora = Mivorio.Empresarial.Entities.Cadastros.Transportadora
Imports System.Data.SqlClient
Imports System.Xml.Linq

Partial Public Class NfeInvoiceProcessor

    ''' <summary>
    ''' Dereferenced without a null check by the payment, intermediary and card generators, so both
    ''' need an instance before those run.
    ''' </summary>
    Private _financeiroRepositorio As FinanceiroRepositorio
    Private _faturamentoRepositorio As FaturamentoRepositorio

    ''' <summary>
    ''' Walks WebServices, then the environment element (Homologacao when Ambiente_NFE returns "2",
    ''' otherwise Producao), then UF, then metodo, and returns the first match's text. It returns an
    ''' empty string when the file is absent or any level has no match.
    ''' </summary>
    Public Function GetWebServiceNFe4(ByVal metodo As String, ByVal UF As String) As String
        Dim ret As String

        Dim tipoAmbiente As String = Ambiente_NFE()

        Dim nomeAmbiente As String =
            If(tipoAmbiente = "2", "Homologacao", "Producao")

        If (File.Exists(My.Application.Info.DirectoryPath & "\webservices.xml")) Then
            ' Descendants finds WebServices at any depth, and each Where compares the element's
            ' XName against a plain string, so only names without a namespace match.
            Dim Ws As XElement = XDocument.Load(My.Application.Info.DirectoryPath & "\webservices.xml").Descendants("WebServices") _
                .Elements _
                .Where(Function(x) x.Name = nomeAmbiente) _
                .Elements _
                .Where(Function(x) x.Name = UF) _
                .Elements _
                .Where(Function(x) x.Name = metodo) _
                .FirstOrDefault()

            If (Ws IsNot Nothing) Then
                ret = Ws.Value
            Else
                ret = ""
            End If
        Else
            ret = ""
        End If
        Return ret
    End Function

    Public Function GetSchemaNFe(ByVal metodo As String) As String
        ' Right keeps the last four characters, so _versaoNfe "4.00" with metodo "nfe" gives
        ' ...\NFe\Schemas\nfe_v4.00.xsd. A shorter version string is used whole.
        Dim versao As String = Right(_versaoNfe, 4)
        Return (My.Application.Info.DirectoryPath & String.Format("\NFe\Schemas\{0}_v{1}.xsd", metodo, versao))
    End Function

    ''' <summary>
    ''' Ira gravar o XML da NF-e no data base, utilizando ADO 
    ''' </summary>
    ''' <param name="Cd_Lancamento"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Sub Grava_XML_DataBase(ByVal Cd_Lancamento As Long, ByVal Nr_ChaveNFE As String, ByVal nomeArquivo As String, ByVal Nr_Tela_NFe As Long)

        ' Returns silently when the file is missing. Otherwise it opens a client-side pessimistic
        ' recordset on the launch's row and replaces IM_XML with the file bytes. It commits only
        ' after Update succeeds. Any error skips the commit, closes the connection and is logged
        ' rather than rethrown.
        Dim Cn As ADODB.Connection = New ADODB.Connection
        Try
            If File.Exists(nomeArquivo) = False Then : Exit Sub : End If
            Cn.ConnectionString = ConexaoBd.CnBanco.ConnectionString
            Cn.Open()
            Cn.BeginTrans()

            Dim Rs As Recordset = New ADODB.Recordset()
            Dim sSQL As String = ""

            With Rs
                .ActiveConnection = Cn
                .CursorLocation = CursorLocationEnum.adUseClient
                sSQL = " SELECT IM_XML FROM DBO.TBL_NOTAS_FATURAMENTO  " &
                          "              WHERE (CD_LANCAMENTO = " & Cd_Lancamento & ")"
                .Open(sSQL, Missing.Value, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)
                sSQL = String.Empty
                If Trim(nomeArquivo) <> "" Then

                    Dim fs As FileStream = New FileStream(nomeArquivo, FileMode.Open, FileAccess.Read)
                    ' The upper bound is Length - 1, so the array holds exactly Length bytes,
                    ' filled by a single Read call.
                    Dim buffer(fs.Length - 1) As Byte
                    fs.Read(buffer, 0, buffer.Length)
                    fs.Close()
                    .Fields("IM_XML").Value = buffer
                End If
                .Update()
                .Close()
            End With
            Rs = Nothing

            Cn.CommitTrans()
            Cn.Close()
            Cn = Nothing
        Catch ex As Exception
            Try
                Cn.Close()
                Cn = Nothing
            Catch

            End Try

            ' The log line is prefixed with this method's name and tagged with the current
            ' _notaFiscal code.
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, _
                                        String.Format("{0}: {1}", System.Reflection.MethodBase.GetCurrentMethod().Name(), ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Strips dots, slashes and hyphens, e.g. "123.456/789-0" becomes "1234567890". Null or empty
    ''' input yields Nothing rather than an empty string.
    ''' </summary>
    Private Function RemoverCaracteresInvalidosInscricaoEstadual(valor As String) As String
        If Not String.IsNullOrEmpty(valor) Then
            Return valor.Replace(".", "").Replace("/", "").Replace("-", "")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns CD_OPERACAO of the document type linked to the emitted note. codigoNota is
    ''' interpolated directly into the SQL text.
    ''' </summary>
    Public Function ObterOperacaoNota(codigoNota As Integer) As Integer
        Dim query As New StringBuilder
        query.AppendLine("SELECT TBL_TIPO_DOCUMENTOS.CD_OPERACAO")
        query.AppendLine("FROM TBL_NOTAS_EMITIDAS")
        query.AppendLine("JOIN TBL_TIPO_DOCUMENTOS ON TBL_TIPO_DOCUMENTOS.CD_TIPODOCUMENTO = TBL_NOTAS_EMITIDAS.CD_TIPODOCUMENTO")
        query.AppendLine($"WHERE TBL_NOTAS_EMITIDAS.CD_NOTA = {codigoNota}")
        Return RepositorioBaseEmpresarial.ObterInstancia().BuscarPorQuery(Of Integer)(query.ToString())
    End Function

    ''' <summary>
    ''' Used when a note has no active payments. It writes a single detPag from the launch's own
    ''' payment method and total, with indPag fixed at 1. It creates its own repositories rather
    ''' than using the class fields.
    ''' </summary>
    Private Sub GerarDadosPagamentoOutrosPagamentos(ByRef xml As XmlTextWriter, codigoNota As Integer, origemPagamento As OrigemPagamento, codigoIntermediadorPagamento As Integer)
        Dim faturamentoRepositorio As New FaturamentoRepositorio()
        Dim lancamentoFiscal As ILancamentoFiscal = faturamentoRepositorio.ObterLancamento(origemPagamento, codigoNota)
        Dim financeiroRepositorio As New FinanceiroRepositorio(RepositorioBaseEmpresarial.ObterInstancia())
        Dim formaPagamento = financeiroRepositorio.ObterFormaPagamento(lancamentoFiscal.CodigoFormaPagamento)

        xml.WriteStartElement("pag")
        xml.WriteStartElement("detPag")
        xml.WriteElementString("indPag", 1)
        ' The enum's integer is zero-padded to two digits, e.g. 3 becomes "03".
        xml.WriteElementString("tPag", CInt(formaPagamento.FormaPagamentoNfe).ToString("00"))
        xml.WriteElementString("vPag", RetornarValorPagamentoAjustado(formaPagamento.FormaPagamentoNfe, lancamentoFiscal.Valor))

        'Dados do Cartão - NT 2015/002
        GerarTagCardEntidadeIntermediadoraPagador(xml, codigoIntermediadorPagamento)

        xml.WriteEndElement()
        xml.WriteEndElement()
    End Sub

    Private Function RetornarValorPagamentoAjustado(CodigoFormaPagamentoNfe As Integer, valor As Decimal) As String
        Dim valorPagamento As String
        ' SemPagamento always reports a zero payment value, whatever the launch total is.
        If CodigoFormaPagamentoNfe = ETipoPagamentoTefNfe.SemPagamento Then
            valorPagamento = "0.00"
        Else
            ' N2 formats with the current culture. Under pt-BR, 1234.5 becomes "1.234,50", then
            ' "1234,50" after dropping dots, then "1234.50".
            valorPagamento = valor.ToString("N2").Replace(".", "").Replace(",", ".")
        End If
        Return valorPagamento
    End Function

    Private Sub GerarDadosIntermediadorNotaFiscal(ByRef xml As XmlTextWriter, codigoNota As Integer)

        ' When IntermediadorMarketPlace is set, CodigoEntidadeIntermediador must hold a value,
        ' because .Value is read without a check.
        Dim notaFiscal As NotaFiscalFaturamento = _faturamentoRepositorio.ObterLancamento(Of NotaFiscalFaturamento)(codigoNota)

        If notaFiscal.IntermediadorMarketPlace Then
            Dim entidadeIntermediadora = _faturamentoRepositorio.BuscarEntidadeLancamento(notaFiscal.CodigoEntidadeIntermediador.Value)
            ' The block is written only on or after a fixed cutoff date. The literal is parsed
            ' with the current culture.
            If DateTime.Now.Date >= Convert.ToDateTime("05/04/2021") Then
                xml.WriteStartElement("infIntermed")
                ' The CNPJ is written digits-only, and idCadIntTran receives the entity's name.
                xml.WriteElementString("CNPJ", entidadeIntermediadora.NumeroCPFCNPJ.Replace(".", "").Replace("/", "").Replace("-", ""))
                xml.WriteElementString("idCadIntTran", entidadeIntermediadora.Nome)
                xml.WriteEndElement()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Writes one pag element with a detPag per active payment. An empty list delegates entirely to
    ''' the single-entry fallback, so pag is never written twice.
    ''' </summary>
    Private Sub GerarDadosPagamento(ByRef xml As XmlTextWriter, codigoNota As Integer, origemPagamento As OrigemPagamento, Optional codigoIntermediadorPagamento As Integer = 0)
        Dim pagamentos As List(Of Pagamento) = _faturamentoRepositorio.BuscarPagamentosAtivos(origemPagamento, codigoNota)

        If pagamentos.Count = 0 Then
            GerarDadosPagamentoOutrosPagamentos(xml, codigoNota, origemPagamento, codigoIntermediadorPagamento)
            Return
        End If

        xml.WriteStartElement("pag")

        For Each pagamento In pagamentos
            Dim formaPagamento As FormaPagamento = _financeiroRepositorio.ObterFormaPagamento(pagamento.CodigoFormaPagamento)

            ' Forms whose type is Outros are reported as Vista in indPag. Every other type passes
            ' through unchanged.
            Dim tipoPagamento As Integer = If(formaPagamento.TipoPagamento = Mivorio.Empresarial.Entities.Faturamento.Enumeradores.TipoPagamento.Outros, Mivorio.Empresarial.Entities.Faturamento.Enumeradores.TipoPagamento.Vista, formaPagamento.TipoPagamento)
            Dim formaPagamentoNfe As ETipoPagamentoTefNfe = formaPagamento.FormaPagamentoNfe

            xml.WriteStartElement("detPag")
            xml.WriteElementString("indPag", tipoPagamento)
            xml.WriteElementString("tPag", CInt(formaPagamentoNfe).ToString("00"))

            If (formaPagamentoNfe = ETipoPagamentoTefNfe.Outros) Then
                ' xPag is written only for the Outros payment form, truncated to its first 60
                ' characters.
                xml.WriteElementString("xPag", If(formaPagamento.Descricao.Length > 60, formaPagamento.Descricao.Substring(0, 60), formaPagamento.Descricao))
            End If

            If (formaPagamentoNfe = ETipoPagamentoTefNfe.SemPagamento) Then
                xml.WriteElementString("vPag", "0.00")
            Else
                ' Format "0.00" has no grouping, so only a comma decimal needs swapping, e.g.
                ' 1234.5 gives "1234,50" and then "1234.50".
                xml.WriteElementString("vPag", Format(pagamento.Valor, "0.00").Replace(",", "."))
            End If


            'Dados do Cartão - NT 2015/002
            GerarTagCardEntidadeIntermediadoraPagador(xml, codigoIntermediadorPagamento)

            xml.WriteEndElement()
        Next

        xml.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Cria a tag Card se caso haja entidade a intermediar pelo pagamento do cartao
    ''' </summary>
    ''' <param name="xml"></param>
    ''' <param name="codigoEntidadeIntermediadorPagamento">Codigo da entidade intermediadora do pagamento do cartao</param>
    ''' <remarks>Nota Técnica 2015/002</remarks>
    Private Function GerarTagCardEntidadeIntermediadoraPagador(ByRef xml As XmlTextWriter, codigoEntidadeIntermediadorPagamento As Integer) As Object
        ' A zero code writes nothing. Any other code writes a card with tpIntegra 1 and the
        ' entity's digits-only CNPJ. The same card is repeated inside every detPag, and the
        ' function returns Nothing.
        If codigoEntidadeIntermediadorPagamento <> 0 Then

            Dim entidadeIntermediadoraPagamento As Entidade = _faturamentoRepositorio.BuscarEntidadeLancamento(codigoEntidadeIntermediadorPagamento)

            xml.WriteStartElement("card")
            xml.WriteElementString("tpIntegra", 1)
            xml.WriteElementString("CNPJ", entidadeIntermediadoraPagamento.NumeroCPFCNPJ.Replace(".", "").Replace("/", "").Replace("-", ""))
            xml.WriteEndElement()
        End If
    End Function

End Class
