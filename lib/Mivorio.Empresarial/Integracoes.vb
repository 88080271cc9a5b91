Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization
Imports System.Windows.Forms
Imports Mivorio.Empresarial.DBO

Namespace nMivorio.IntegradorAccera

    ''' <summary>
    ''' The Accera sell-out integration (Bayer): yesterday's sales and the current stock, written as
    ''' the sell-out files Accera takes into the folder DS_DIRETORIO_INTEGRACAO_ACCERA names.
    ''' </summary>
    Public Class GeradorAccera

        ''' <summary>
        ''' Writes SELLOUT_ and ESTOQUE_ files named after yesterday in yyyyMMdd; WriteAllLines
        ''' replaces existing files, so a second run on the same day overwrites both with fresh
        ''' data.
        ''' </summary>
        Public Sub ExecutarIntegracaoAutomatica(repositorio As RepositorioBase)
            ' Takes the folder from the first configuration row by CD_ID; when it is Nothing or
            ' blank the method stops before any query runs or any file is written.
            Dim pasta = repositorio.BuscarPorQuery(Of String)("SELECT DS_DIRETORIO_INTEGRACAO_ACCERA FROM TBL_CONFIGURACOES_PADRAO_SISTEMA ORDER BY CD_ID")
            If String.IsNullOrWhiteSpace(pasta) Then Throw New InvalidOperationException("Diretório da integração Accera não configurado.")
            ' Today is midnight, so the range from dia up to, but not including, Today covers the
            ' whole previous calendar day whatever time the job runs.
            Dim dia = Today.AddDays(-1)
            ' Cancelled notes (DT_CANCELAMENTO set) are left out; there is one line per item,
            ' ordered by note then item.
            Dim vendas = repositorio.BuscarTodosPorQuery("SELECT N.CD_LANCAMENTO, N.CD_FILIAL, N.DT_EMISSAO, I.CD_MATERIAL, I.NR_QUANTIDADE FROM TBL_NOTAS_FATURAMENTO N " &
                                                         "JOIN TBL_NOTAS_FATURAMENTO_ITENS I ON I.CD_LANCAMENTO = N.CD_LANCAMENTO " &
                                                         "WHERE N.DT_CANCELAMENTO IS NULL AND N.DT_EMISSAO >= ? AND N.DT_EMISSAO < ? ORDER BY N.CD_LANCAMENTO, I.CD_ID", dia, Today)
            ' Stock of every branch and material with no date filter: the balance at the moment
            ' the job runs, not at the end of dia.
            Dim estoque = repositorio.BuscarTodosPorQuery("SELECT CD_FILIAL, CD_MATERIAL, NR_ESTOQUE_DISPONIVEL FROM TBL_MATERIAIS_ESTOQUE ORDER BY CD_FILIAL, CD_MATERIAL")
            ' The header line comes first, then one line per row joined with ";"; dates are
            ' written as yyyy-MM-dd, independent of the file name's format.
            File.WriteAllLines(Path.Combine(pasta, "SELLOUT_" & Format(dia, "yyyyMMdd") & ".csv"),
                               {"NOTA;FILIAL;DATA;MATERIAL;QUANTIDADE"}.Concat(vendas.Select(Function(venda) String.Join(";", venda.CD_LANCAMENTO, venda.CD_FILIAL, Format(venda.DT_EMISSAO, "yyyy-MM-dd"), venda.CD_MATERIAL, Numero(venda.NR_QUANTIDADE)))))
            File.WriteAllLines(Path.Combine(pasta, "ESTOQUE_" & Format(dia, "yyyyMMdd") & ".csv"),
                               {"FILIAL;MATERIAL;QUANTIDADE"}.Concat(estoque.Select(Function(item) String.Join(";", item.CD_FILIAL, item.CD_MATERIAL, Numero(item.NR_ESTOQUE_DISPONIVEL)))))
        End Sub

        ''' <summary>
        ''' Invariant culture so a quantity always prints with a "." decimal point whatever the
        ''' machine's regional settings; a value that is 2,5 under pt-BR is written as 2.5.
        ''' </summary>
        Private Shared Function Numero(valor As Object) As String
            Return CDec(valor).ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace

Namespace Mivorio.MercosMobile.Enumeradores

    Public Enum EnumTipoIntegracao
        TODAS
        PROMOCAO
        EXPORTANDO_CADASTRO_CLIENTE_MERCOS
        CLIENTE
        CONTAS_RECEBER
        ESTOQUE
        PEDIDO
        IMPORTAR_DIVERGENCIA_NOTA_FISCAL_MOBILE
    End Enum

End Namespace

Namespace Mivorio.MercosMobile

    ''' <summary>
    ''' The Mercos mobile integration of one company and branch: each type sends the ERP's data of its
    ''' kind to the Mercos API (products, promotions, clients, receivables, stock) or brings the API's
    ''' data in (clients, orders, note divergences). The API's address is the order settings'
    ''' DS_URL_MERCOS; a failed call is recorded in TBL_EMPRESAS_ECOMMERCE_LOG_ERROS.
    ''' </summary>
    Public Class MercosMobile
        ''' <summary>
        ''' Company and branch select the stock rows sent, the API address and the company and
        ''' branch recorded in error rows.
        ''' </summary>
        Private ReadOnly _codigoEmpresa As Integer
        Private ReadOnly _codigoFilial As Integer
        Private ReadOnly _dataInicial As Date
        Private ReadOnly _dataFinal As Date
        Private ReadOnly _codigoUsuario As Long
        ''' <summary>
        ''' Sent as the ApplicationToken and CompanyToken headers on every request.
        ''' </summary>
        Private ReadOnly _chaveAplicacao As String
        Private ReadOnly _chaveEmpresa As String
        Private ReadOnly _conexao As ADODB.Connection
        Private ReadOnly _automatizada As Boolean

        Public Sub New(codigoEmpresa As Integer, codigoFilial As Integer, dataInicial As Date, dataFinal As Date,
                       codigoUsuario As Long, chaveAplicacao As String, chaveEmpresa As String,
                       conexao As ADODB.Connection, automatizada As Boolean)
            _codigoEmpresa = codigoEmpresa
            _codigoFilial = codigoFilial
            _dataInicial = dataInicial
            _dataFinal = dataFinal
            _codigoUsuario = codigoUsuario
            _chaveAplicacao = chaveAplicacao
            _chaveEmpresa = chaveEmpresa
            _conexao = conexao
            _automatizada = automatizada
        End Sub

        ''' <summary>
        ''' Each type runs one export or import. Any exception, from the HTTP call or from SQL, is
        ''' caught and stored as an error row with the type's name in DS_TIPO_SERVICO, so the caller
        ''' does not see it. An exception thrown while writing that row does reach the caller.
        ''' </summary>
        Public Sub ExecutarIntegracao(tipo As Enumeradores.EnumTipoIntegracao)
            ' One repository for the run, but each of its commands opens and closes its own
            ' connection, so an import that fails midway keeps the rows already inserted.
            Dim repositorio = RepositorioBaseEmpresarial.ObterInstancia()
            Try
                Select Case tipo
                    Case Enumeradores.EnumTipoIntegracao.TODAS
                        ' The SELECT aliases become the JSON property names; TODAS posts the
                        ' material list to the produtos resource.
                        Enviar("produtos", repositorio.BuscarTodosPorQuery("SELECT CD_MATERIAL AS codigo, DS_MATERIAL AS nome FROM TBL_MATERIAIS ORDER BY CD_MATERIAL"))
                    Case Enumeradores.EnumTipoIntegracao.PROMOCAO
                        ' Only promotions whose period contains the database server's current time
                        ' (GETDATE()).
                        Enviar("promocoes", repositorio.BuscarTodosPorQuery("SELECT CD_MATERIAL AS produto, VL_PRECO AS preco FROM TBL_PROMOCOES WHERE GETDATE() BETWEEN DT_INICIO AND DT_FIM"))
                    Case Enumeradores.EnumTipoIntegracao.EXPORTANDO_CADASTRO_CLIENTE_MERCOS
                        ' Only clients not yet linked to Mercos, i.e. with CD_CLIENTE_MERCOS still
                        ' NULL.
                        Enviar("clientes", repositorio.BuscarTodosPorQuery("SELECT CD_CLIENTE AS codigo, DS_NOME AS nome, NR_CNPJCPF AS cnpj FROM TBL_CLIENTES WHERE CD_CLIENTE_MERCOS IS NULL ORDER BY CD_CLIENTE"))
                    Case Enumeradores.EnumTipoIntegracao.CLIENTE
                        For Each cliente In Receber("clientes")
                            ' The Mercos id is passed twice because each "?" binds its own
                            ' argument; the NOT EXISTS clause skips clients already imported, so
                            ' repeating the run adds no duplicates.
                            repositorio.ExecutarComando("INSERT INTO TBL_CLIENTES (DS_NOME, NR_CNPJCPF, CD_CLIENTE_MERCOS) SELECT ?, ?, ? WHERE NOT EXISTS (SELECT 1 FROM TBL_CLIENTES WHERE CD_CLIENTE_MERCOS = ?)",
                                                        cliente("nome"), cliente("cnpj"), cliente("id"), cliente("id"))
                        Next
                    Case Enumeradores.EnumTipoIntegracao.CONTAS_RECEBER
                        ' Only receivables whose balance is above zero are sent.
                        Enviar("contas_receber", repositorio.BuscarTodosPorQuery("SELECT CD_ID AS codigo, CD_CLIENTE AS cliente, VL_SALDO AS saldo FROM TBL_CONTAS_RECEBER WHERE VL_SALDO > 0 ORDER BY CD_ID"))
                    Case Enumeradores.EnumTipoIntegracao.ESTOQUE
                        ' Stock is the one export filtered by this instance's company and branch.
                        Enviar("estoque", repositorio.BuscarTodosPorQuery("SELECT CD_MATERIAL AS produto, NR_ESTOQUE_DISPONIVEL AS quantidade FROM TBL_MATERIAIS_ESTOQUE WHERE CD_EMPRESA = ? AND CD_FILIAL = ? ORDER BY CD_MATERIAL", _codigoEmpresa, _codigoFilial))
                    Case Enumeradores.EnumTipoIntegracao.PEDIDO
                        For Each pedido In Receber("pedidos")
                            ' An order whose Mercos id is already stored is skipped, so a repeated
                            ' import does not create a second copy.
                            If repositorio.BuscarPorQuery(Of Integer)("SELECT COUNT(*) FROM TBL_PEDIDOS WHERE CD_PEDIDO_MERCOS = ?", pedido("id")) > 0 Then Continue For
                            repositorio.ExecutarComando("INSERT INTO TBL_PEDIDOS (CD_EMPRESA, CD_FILIAL, CD_ENTIDADE, CD_PEDIDO_MERCOS) VALUES (?, ?, ?, ?)", _codigoEmpresa, _codigoFilial, pedido("cliente"), pedido("id"))
                            ' The new order's key is read back by its Mercos id, because the
                            ' INSERT returns nothing.
                            Dim codigo = repositorio.BuscarPorQuery(Of Integer)("SELECT CD_PEDIDO FROM TBL_PEDIDOS WHERE CD_PEDIDO_MERCOS = ?", pedido("id"))
                            Dim numero = 0
                            ' Items are numbered 1, 2, 3… in the order the API lists them;
                            ' VL_TOTAL is quantity times price, unrounded, e.g. 3 × 12.50 = 37.50.
                            For Each item As Dictionary(Of String, Object) In pedido("itens")
                                numero += 1
                                repositorio.ExecutarComando("INSERT INTO TBL_PEDIDOS_ITENS (CD_PEDIDO, CD_ITEM, CD_MATERIAL, NR_QUANTIDADE, VL_UNITARIO, VL_TOTAL) VALUES (?, ?, ?, ?, ?, ?)",
                                                            codigo, numero, item("produto"), CDec(item("quantidade")), CDec(item("preco")), CDec(item("quantidade")) * CDec(item("preco")))
                            Next
                        Next
                    Case Enumeradores.EnumTipoIntegracao.IMPORTAR_DIVERGENCIA_NOTA_FISCAL_MOBILE
                        For Each divergencia In Receber("divergencias")
                            ' Each divergence is stored exactly as received; there is no duplicate
                            ' check, so importing the same data twice stores it twice.
                            repositorio.ExecutarComando("INSERT INTO TBL_NOTAS_DIVERGENCIAS_MOBILE (CD_LANCAMENTO, DS_DIVERGENCIA) VALUES (?, ?)", divergencia("nota"), divergencia("descricao"))
                        Next
                End Select
            Catch ex As Exception
                ' Only the company, branch, message and type are written; the other columns of the
                ' error row get their table defaults.
                repositorio.ExecutarComando("INSERT INTO TBL_EMPRESAS_ECOMMERCE_LOG_ERROS (CD_EMPRESA, CD_FILIAL, DS_ERRO, DS_TIPO_SERVICO) VALUES (?, ?, ?, ?)",
                                            _codigoEmpresa, _codigoFilial, ex.Message, tipo.ToString())
            End Try
        End Sub

        ''' <summary>
        ''' Creates a new WebClient for each request. The base address comes from this company and
        ''' branch's order settings: a trailing "/" is trimmed before "/mercos/" is appended, so
        ''' "base" and "base/" both give "base/mercos/".
        ''' </summary>
        Private Function Conectar() As WebClient
            Dim web As New WebClient With {.Encoding = Text.Encoding.UTF8,
                .BaseAddress = CStr(RepositorioBaseEmpresarial.ObterInstancia().BuscarPorQuery(Of String)("SELECT DS_URL_MERCOS FROM TBL_PEDIDOS_CONFIGURACOES WHERE CD_EMPRESA = ? AND CD_FILIAL = ?", _codigoEmpresa, _codigoFilial)).TrimEnd("/"c) & "/mercos/"}
            web.Headers("ApplicationToken") = _chaveAplicacao
            web.Headers("CompanyToken") = _chaveEmpresa
            ' Declares the JSON body that Enviar uploads.
            web.Headers(HttpRequestHeader.ContentType) = "application/json"
            Return web
        End Function

        ''' <summary>
        ''' Posts the rows as one JSON array; UploadString uses POST by default and resolves the
        ''' resource relative to the base address.
        ''' </summary>
        Private Sub Enviar(recurso As String, linhas As IEnumerable(Of Object))
            ' Every row must be a LinhaConsulta, as BuscarTodosPorQuery without a type argument
            ' returns; its column dictionary is what gets serialized, so the keys are the SELECT
            ' aliases.
            Dim registros = linhas.Select(Function(linha) CType(linha, LinhaConsulta).Valores).ToList()
            Using web = Conectar()
                web.UploadString(recurso, New JavaScriptSerializer().Serialize(registros))
            End Using
        End Sub

        ''' <summary>
        ''' Expects the resource to return a JSON array of objects; each object becomes a dictionary
        ''' keyed by its property names, which the import cases then read by key.
        ''' </summary>
        Private Function Receber(recurso As String) As List(Of Dictionary(Of String, Object))
            Using web = Conectar()
                Return New JavaScriptSerializer().Deserialize(Of List(Of Dictionary(Of String, Object)))(web.DownloadString(recurso))
            End Using
        End Function

    End Class

End Namespace

Namespace nMivorioEmpresarial

    Public Module Funcoes

        ''' <summary>Computes the taxes of one order item from the rates of its CME, material and company.</summary>
        ''' <summary>
        ''' The taxes of one order item (tipo 3): its value, IPI at the item's rate, ICMS at its CME's
        ''' rate, PIS and COFINS at the company's.
        ''' </summary>
        Public Sub Regra_Calculo_Impostos_ServerApp(formulario As Form, codigoPedido As Integer, codigoItem As Integer, tipo As Integer, connectionString As String)
            ' Only tipo 3 has a rule; any other value throws before anything is read.
            If tipo <> 3 Then Throw New ArgumentException("Tipo de lançamento sem regra de impostos: " & tipo)
            Dim repositorio As New RepositorioBase(connectionString)
            ' The total is computed in SQL as quantity times unit price. The LEFT JOINs keep the
            ' item when its CME or company row is missing, so those rates come back as DBNull
            ' instead of the whole row vanishing.
            Dim item = repositorio.BuscarPorQuery("SELECT I.NR_QUANTIDADE * I.VL_UNITARIO AS VL_TOTAL, I.AL_IPI, C.AL_ICMS, E.AL_PIS, E.AL_COFINS " &
                                                  "FROM TBL_PEDIDOS_ITENS I JOIN TBL_PEDIDOS P ON P.CD_PEDIDO = I.CD_PEDIDO " &
                                                  "LEFT JOIN TBL_CME C ON C.CD_CME = I.CD_CME LEFT JOIN TBL_EMPRESAS E ON E.CD_EMPRESA = P.CD_EMPRESA " &
                                                  "WHERE I.CD_PEDIDO = ? AND I.CD_ITEM = ?", codigoPedido, codigoItem)
            If item Is Nothing Then Throw New InvalidOperationException("Item " & codigoItem & " do pedido " & codigoPedido & " não encontrado.")
            ' A missing CME shows up as a NULL AL_ICMS and stops the calculation, whereas missing
            ' PIS or COFINS rates fall back to 0 on the next lines.
            If IsDBNull(item.AL_ICMS) Then Throw New InvalidOperationException("CME do item " & codigoItem & " do pedido " & codigoPedido & " não encontrada.")
            Dim total = CDec(item.VL_TOTAL)
            Dim aliquotaPis = If(IsDBNull(item.AL_PIS), 0D, CDec(item.AL_PIS)), aliquotaCofins = If(IsDBNull(item.AL_COFINS), 0D, CDec(item.AL_COFINS))
            ' Each tax is total × rate / 100, rounded to two places, and the ICMS base is the
            ' whole total. For example, a total of 200 with IPI 5 and ICMS 18 gives 10.00 and
            ' 36.00.
            repositorio.ExecutarComando("UPDATE TBL_PEDIDOS_ITENS SET VL_TOTAL = ?, VL_IPI = ?, VL_BASE_ICMS = ?, AL_ICMS = ?, VL_ICMS = ?, AL_PIS = ?, VL_PIS = ?, AL_COFINS = ?, VL_COFINS = ? WHERE CD_PEDIDO = ? AND CD_ITEM = ?",
                                        total, Math.Round(total * CDec(item.AL_IPI) / 100, 2), total, CDec(item.AL_ICMS), Math.Round(total * CDec(item.AL_ICMS) / 100, 2),
                                        aliquotaPis, Math.Round(total * aliquotaPis / 100, 2), aliquotaCofins, Math.Round(total * aliquotaCofins / 100, 2), codigoPedido, codigoItem)
        End Sub

    End Module

End Namespace

Namespace nMivorioEmpresarial_Arquivos.Contabilizacao

    Public Enum OrigemContabilizacao
        NotaFiscalDeVenda = 1
    End Enum

    ''' <summary>The accounting entries of one document.</summary>
    Public Class Contabilizacao
        ''' <summary>
        ''' The connection comes from the caller, already open and owned by it; commands run on it,
        ''' so they take part in whatever transaction the caller has open there.
        ''' </summary>
        Private ReadOnly _conexao As ADODB.Connection
        Private ReadOnly _origem As OrigemContabilizacao
        ''' <summary>
        ''' Kept as text and converted with CInt at each use, so a non-numeric code fails at the
        ''' first command that uses it.
        ''' </summary>
        Private ReadOnly _codigoLancamento As String

        Public Sub New(conexao As ADODB.Connection, origem As OrigemContabilizacao, codigoLancamento As String)
            _conexao = conexao
            _origem = origem
            _codigoLancamento = codigoLancamento
        End Sub

        ' The document's entry anew: its total, debited and credited to the accounts its origin is configured with.
        Public Sub ProcessarLancamento()
            ' Only the recordset's current record, the first configured row, supplies the
            ' accounts.
            Dim contas = Comando("SELECT DS_CONTA_DEBITO, DS_CONTA_CREDITO FROM TBL_CONTABILIZACAO_CONFIGURACOES WHERE CD_ORIGEM = ?", CInt(_origem)).Execute()
            ' When no accounts are configured it throws before deleting anything, so the
            ' document's existing entry survives.
            If contas.EOF Then Throw New InvalidOperationException("Contas contábeis da origem " & _origem.ToString() & " não configuradas.")
            ' Deleting before inserting makes reprocessing the same document replace its entry
            ' instead of adding a second one.
            Comando("DELETE FROM TBL_CONTABILIZACAO_LANCAMENTOS WHERE CD_ORIGEM = ? AND CD_LANCAMENTO = ?", CInt(_origem), CInt(_codigoLancamento)).Execute()
            ' Total and date are copied from the note; if no note has this code the INSERT adds no
            ' row, and the earlier entry is already deleted.
            Comando("INSERT INTO TBL_CONTABILIZACAO_LANCAMENTOS (CD_ORIGEM, CD_LANCAMENTO, DS_CONTA_DEBITO, DS_CONTA_CREDITO, VL_LANCAMENTO, DT_LANCAMENTO) " &
                    "SELECT ?, CD_LANCAMENTO, ?, ?, VL_TOTAL, DT_EMISSAO FROM TBL_NOTAS_FATURAMENTO WHERE CD_LANCAMENTO = ?",
                    CInt(_origem), contas.Fields("DS_CONTA_DEBITO").Value, contas.Fields("DS_CONTA_CREDITO").Value, CInt(_codigoLancamento)).Execute()
        End Sub

        ''' <summary>
        ''' Binds parameters by position through the shared helper, on this instance's connection
        ''' rather than a new one.
        ''' </summary>
        Private Function Comando(sql As String, ParamArray parametros As Object()) As ADODB.Command
            Return Mivorio.Empresarial.DBO.RepositorioBase.Comando(_conexao, sql, parametros)
        End Function

    End Class

End Namespace

Namespace ExportBoleto

    ''' <summary>The bank slip of a billing note.</summary>
    Public Class Boleto
        Private ReadOnly _notaFiscal As Mivorio.Empresarial.Entities.Faturamento.NotaFiscal.NotaFiscal

        Public Sub New(notaFiscal As Mivorio.Empresarial.Entities.Faturamento.NotaFiscal.NotaFiscal)
            _notaFiscal = notaFiscal
        End Sub

        ''' <summary>
        ''' Returns True whenever it completes; any failure surfaces as an exception.
        ''' </summary>
        Public Function Gerar_Boleto_Bancario(codigoConvenio As String, nossoNumero As String, quantidadeVias As Integer,
                                              gravarBanco As Boolean, visualizar As Boolean, codigoLancamento As Integer,
                                              codigoParcela As Integer, enviarEmail As Boolean, reimpressao As Boolean) As Boolean
            ' One slip for each receivable of the note (or of the parcel asked for), numbered on from the
            ' agreement's first nosso número.
            Dim repositorio = Mivorio.Empresarial.DBO.RepositorioBaseEmpresarial.ObterInstancia()
            ' A codigoParcela of 0 selects every receivable of the note, any other value only that
            ' parcel; it is passed twice because it fills two "?".
            For Each titulo In repositorio.BuscarTodosPorQuery("SELECT CD_LANCAMENTO, DT_VENCIMENTO, VL_TITULO FROM TBL_FINANCEIRO_TITULOS_ARECEBER WHERE CD_NOTA_FATURAMENTO = ? AND (? = 0 OR NR_PARCELA = ?) ORDER BY NR_PARCELA",
                                                               codigoLancamento, codigoParcela, codigoParcela).ToList()
                ' Recounted for each receivable, so every insert advances the next number: with a
                ' first nosso número of 1000 and 3 slips already issued, the next slip gets 1003
                ' and the one after it 1004.
                Dim emitidos = repositorio.BuscarPorQuery(Of Integer)("SELECT COUNT(*) FROM TBL_BOLETOS WHERE CD_CONVENIO = ?", CInt(codigoConvenio))
                ' nossoNumero must be numeric text for CLng; the sum is stored without padding.
                repositorio.ExecutarComando("INSERT INTO TBL_BOLETOS (CD_CONVENIO, CD_LANCAMENTO, CD_TITULO, NR_NOSSO_NUMERO, DT_VENCIMENTO, VL_BOLETO) VALUES (?, ?, ?, ?, ?, ?)",
                                            CInt(codigoConvenio), codigoLancamento, titulo.CD_LANCAMENTO, CStr(CLng(nossoNumero) + emitidos), titulo.DT_VENCIMENTO, titulo.VL_TITULO)
            Next
            ' The slips' PDF (report Boleto.rpt) is kept with the note.
            If gravarBanco Then
                ' The temporary file holds the PDF only until its bytes are stored in IM_BOLETO,
                ' after which it is deleted.
                Dim arquivo = IO.Path.GetTempFileName()
                Using relatorio As New CrystalDecisions.CrystalReports.Engine.ReportDocument With {.FileName = "Boleto.rpt"}
                    ' The filter matches every slip of this note, so the PDF contains all of them,
                    ' not only the slips just inserted.
                    relatorio.DataDefinition.RecordSelectionFormula = "{TBL_BOLETOS.CD_LANCAMENTO} = " & codigoLancamento
                    relatorio.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, arquivo)
                End Using
                repositorio.ExecutarComando("UPDATE TBL_NOTAS_FATURAMENTO SET IM_BOLETO = ? WHERE CD_LANCAMENTO = ?", IO.File.ReadAllBytes(arquivo), codigoLancamento)
                IO.File.Delete(arquivo)
            End If
            Return True
        End Function

    End Class

End Namespace
