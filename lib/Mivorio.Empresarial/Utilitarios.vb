Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography.X509Certificates

Namespace Mivorio.Empresarial.Utilitarios

    ''' <summary>Marks a class whose interfaces the program binds in its IoC kernel by itself.</summary>
    Public Interface IAutoInjecao
    End Interface

    Public Class UtilitarioLogger

        ''' <summary>Appends a timestamped line to LogDev.txt beside the program.</summary>
        Public Shared Sub GerarLogDev(mensagem As String)
            ' The file sits in the application's base directory, and AppendAllText creates it when
            ' absent. Each line starts with local time as dd/MM/yyyy HH:mm:ss. Nothing catches
            ' here, so an I/O error reaches the caller.
            File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LogDev.txt"), Format(Now, "dd/MM/yyyy HH:mm:ss") & " " & mensagem & Environment.NewLine)
        End Sub

    End Class

    Public Class UtilitarioTexto

        ''' <summary>The text with the value ("Standard" format) after the label: in place of the one there, or appended.</summary>
        Public Shared Function AtualizarValorEmTextoDeCampoEspecifico(valor As Double, texto As String, rotulo As String) As String
            ' Matches the escaped label followed by any run of digits, dots and commas, taking
            ' only the first occurrence. The run may be empty, so a label with no number after it
            ' still matches. For example, in "ICMS: 10,00 ok" with label "ICMS: ", the match is
            ' "ICMS: 10,00".
            Dim campo = Text.RegularExpressions.Regex.Match(texto, Text.RegularExpressions.Regex.Escape(rotulo) & "[\d.,]*")
            ' "Standard" gives two decimals with group separators in the current culture; for
            ' example, 1234.5 becomes 1.234,50 under pt-BR.
            Dim novo = rotulo & Format(valor, "Standard")
            ' The match is removed and the new text inserted at the same index, so the text around
            ' it is kept. Without a match, the label and value are appended at the very end with
            ' no separator.
            Return If(campo.Success, texto.Remove(campo.Index, campo.Length).Insert(campo.Index, novo), texto & novo)
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Utilitarios.DadosConexao

    ''' <summary>Where the reports connect: server, database and login.</summary>
    Public Class ConexaoDados
        Public Property Servidor As String
        Public Property BancoDados As String
        Public Property Usuario As String
        Public Property Senha As String
    End Class

End Namespace

Namespace Mivorio.Empresarial.Utilitarios.Enums.Faturamento

    ''' <summary>
    ''' Explicit values keep stored numbers stable if members are reordered. The value 4 has no
    ''' member, so converting a stored 4 gives an unnamed EStatusLancamento.
    ''' </summary>
    Public Enum EStatusLancamento
        Liberado = 1
        Faturado = 2
        FaturadoComErros = 3
        Importado = 5
    End Enum

End Namespace

Namespace Mivorio.Empresarial.Utilitarios.Seguranca

    Public Class UtilitarioCertificadoDigital

        ''' <summary>The certificates of the current user's store that have this serial number.</summary>
        Public Shared Function AcharCertificado(numeroSerie As String, loja As StoreName) As X509Certificate2Collection
            Dim repositorio As New X509Store(loja, StoreLocation.CurrentUser)
            repositorio.Open(OpenFlags.ReadOnly)
            Try
                ' Passing False for validOnly also returns expired or untrusted certificates with
                ' this serial. No match gives an empty collection, not Nothing.
                Return repositorio.Certificates.Find(X509FindType.FindBySerialNumber, numeroSerie, False)
            Finally
                ' Runs on every path, including when Find throws.
                repositorio.Close()
            End Try
        End Function

        ''' <summary>Lets the user pick a certificate of the current user's store; Nothing when cancelled.</summary>
        Public Shared Function ObterCertificado(ByRef erro As String, somenteValidos As Boolean) As X509Certificate2
            Dim loja As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            loja.Open(OpenFlags.ReadOnly)
            ' Reads only the personal (My) store. With somenteValidos, only NotAfter is checked,
            ' so a certificate whose NotBefore is still in the future passes. The list is built
            ' before the store closes.
            Dim certificados = loja.Certificates.Cast(Of X509Certificate2)().Where(Function(c) Not somenteValidos OrElse c.NotAfter >= Now).ToList()
            loja.Close()
            If certificados.Count = 0 Then
                ' erro is written only here. A cancelled or empty choice further down returns
                ' Nothing and leaves erro as the caller passed it.
                erro = "Nenhum certificado encontrado."
                Return Nothing
            End If
            Using escolha As New Windows.Forms.Form With {.Text = "Certificados Digitais", .Width = 520, .Height = 300, .StartPosition = Windows.Forms.FormStartPosition.CenterScreen}
                Dim lista As New Windows.Forms.ListBox With {.Dock = Windows.Forms.DockStyle.Fill}
                ' The list entries are display strings in the same order as certificados, which is
                ' what lets the selected index be used on certificados directly.
                lista.Items.AddRange(certificados.Select(Function(c) CObj(c.Subject & " (" & c.SerialNumber & ")")).ToArray())
                ' DialogResult.OK on the button closes the modal form with OK when clicked, and
                ' AcceptButton does the same on Enter.
                Dim ok As New Windows.Forms.Button With {.Text = "&OK", .Dock = Windows.Forms.DockStyle.Bottom, .DialogResult = Windows.Forms.DialogResult.OK}
                escolha.Controls.Add(lista)
                ' The Fill list is added before the Bottom button, so docking gives the button its
                ' strip first and the list fills the rest without covering it.
                escolha.Controls.Add(ok)
                escolha.AcceptButton = ok
                ' Closing the window, or pressing OK with nothing selected, returns Nothing.
                If escolha.ShowDialog() <> Windows.Forms.DialogResult.OK OrElse lista.SelectedIndex < 0 Then Return Nothing
                ' Returning inside Using still disposes the form.
                Return certificados(lista.SelectedIndex)
            End Using
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Bibliotecas.Geral.Utils

    Public Enum PeriodicidadeIntegracao
        Diaria = 1
        Horaria = 2
    End Enum

End Namespace

Namespace Mivorio.Empresarial.IntegracaoTributario

    ''' <summary>Writes the framework's messages to TBL_LOG.</summary>
    Public Class Log

        Public Shared Sub GravarLog(texto As String)
            ' Writes with user 0, key 0, form 0, form name 'ServerAPP' and the server's GETDATE().
            ' Only DS_DADOS_ATUAIS takes the given text, bound to the single placeholder.
            DBO.RepositorioBaseEmpresarial.ObterInstancia().ExecutarComando(
                "INSERT INTO TBL_LOG (CD_USUARIO, CD_CHAVE_TABELA, CD_FORMULARIO, DS_FORMULARIO, DS_NOMEFORM, DT_LOG, DS_CAMPO, DS_DADOS_ATUAIS, DS_DADOS_ANTERIORES, DS_TABELA) " &
                "VALUES (0, 0, 0, 'ServerAPP', '', GETDATE(), '', ?, '', '')", texto)
        End Sub

    End Class

    ''' <summary>
    ''' Sends the billing notes not yet integrated of each company whose automatic integration is on
    ''' to the tax integration partner (its DS_URL_INTEGRACAO), one POST of JSON per note, and marks
    ''' each note integrated once the partner took it. A failure is logged and stops the run; the
    ''' notes not sent stay waiting for the next one.
    ''' </summary>
    Public Class GerenciadorIntegracaoAutomatizada
        Private ReadOnly _codigoUsuario As Integer
        ''' <summary>
        ''' Sent as "origem" in every document this object posts.
        ''' </summary>
        Private ReadOnly _origem As String

        Public Sub New(codigoUsuario As Integer, origem As String)
            _codigoUsuario = codigoUsuario
            _origem = origem
        End Sub

        Public Sub IniciarIntegracao()
            Dim repositorio = DBO.RepositorioBaseEmpresarial.ObterInstancia()
            Try
                ' Only companies with X_INTEGRACAO_AUTOMATIZADA = 1 are read, in CD_ID order.
                ' ToList loads them before the inner queries and updates run.
                For Each configuracao In repositorio.BuscarTodosPorQuery("SELECT CD_EMPRESA, DS_URL_INTEGRACAO FROM TBL_EMPRESAS_CONFIGURACOES_INTEGRACAO WHERE X_INTEGRACAO_AUTOMATIZADA = 1 ORDER BY CD_ID").ToList()
                    ' Any trailing slashes are trimmed before the path is added, so a base with or
                    ' without a final slash gives the same address. A NULL URL makes CStr throw,
                    ' which ends the whole run in the Catch.
                    Dim endereco = CStr(configuracao.DS_URL_INTEGRACAO).TrimEnd("/"c) & "/integracao/documentos/"
                    ' Takes notes of this company that are neither integrated nor cancelled, in
                    ' CD_LANCAMENTO order. They are materialized first, so marking notes inside
                    ' the loop does not affect this list.
                    For Each nota In repositorio.BuscarTodosPorQuery("SELECT CD_LANCAMENTO, CD_EMPRESA, CD_FILIAL, DT_EMISSAO FROM TBL_NOTAS_FATURAMENTO WHERE X_INTEGRADO = 0 AND DT_CANCELAMENTO IS NULL AND CD_EMPRESA = ? ORDER BY CD_LANCAMENTO", configuracao.CD_EMPRESA).ToList()
                        ' Each item becomes a dictionary with the keys item, material and
                        ' quantidade, in CD_ID order. The serializer writes these as a JSON array
                        ' of objects.
                        Dim itens = repositorio.BuscarTodosPorQuery("SELECT CD_ID, CD_MATERIAL, NR_QUANTIDADE FROM TBL_NOTAS_FATURAMENTO_ITENS WHERE CD_LANCAMENTO = ? ORDER BY CD_ID", nota.CD_LANCAMENTO).
                            Select(Function(item) New Dictionary(Of String, Object) From {{"item", item.CD_ID}, {"material", item.CD_MATERIAL}, {"quantidade", item.NR_QUANTIDADE}}).ToList()
                        ' DT_EMISSAO is sent as yyyy-MM-dd text, with no time part.
                        Dim documento As New Dictionary(Of String, Object) From {
                            {"origem", _origem}, {"nota", nota.CD_LANCAMENTO}, {"empresa", nota.CD_EMPRESA}, {"filial", nota.CD_FILIAL},
                            {"emissao", Format(nota.DT_EMISSAO, "yyyy-MM-dd")}, {"itens", itens}}
                        Using cliente As New WebClient With {.Encoding = Text.Encoding.UTF8}
                            cliente.Headers(HttpRequestHeader.ContentType) = "application/json"
                            ' UploadString sends a POST by default. A failed request or an error
                            ' status throws, so the note is not marked, and no later note or
                            ' company is reached in this run.
                            cliente.UploadString(endereco, New JavaScriptSerializer().Serialize(documento))
                        End Using
                        ' Runs only after the partner accepted the post. If this update fails
                        ' after a successful post, the note stays unmarked and is sent again on
                        ' the next run.
                        repositorio.ExecutarComando("UPDATE TBL_NOTAS_FATURAMENTO SET X_INTEGRADO = 1, DT_INTEGRACAO = GETDATE() WHERE CD_LANCAMENTO = ?", nota.CD_LANCAMENTO)
                    Next
                Next
            Catch ex As Exception
                ' Only the exception message is logged, through Log.GravarLog.
                Log.GravarLog(String.Format("[SERVER APP(INTEGRACAO AUTOMATIZADA)] Erro: {0}", ex.Message))
            End Try
        End Sub

    End Class

End Namespace

Namespace Mivorio.Empresarial.IntegracaoTributario.Enumerador

    Public Enum TipoLancamentoImpostoServico
        Pedido = 1
        NotaFiscal = 2
    End Enum

End Namespace

Namespace Mivorio.Empresarial.IntegracaoTributario.Servico.RegrasImpostoServico

    ''' <summary>The tax base of the services of an order or note.</summary>
    Public Class LancamentoImpostoServico
        Private ReadOnly _tipo As Enumerador.TipoLancamentoImpostoServico

        Public Sub New(tipo As Enumerador.TipoLancamentoImpostoServico)
            _tipo = tipo
        End Sub

        ' The ISS base of the order's service items: their value.
        Public Sub GerarBaseCalculoImpostosServicos(codigoLancamento As Integer)
            ' For each item of the order, VL_BASE_ISS becomes VL_TOTAL when its material has
            ' X_SERVICO = 1, and 0 otherwise. A material with no row or a NULL flag makes the
            ' subquery yield NULL, which fails the comparison and gives 0. For example, an item of
            ' total 150 gets base 150 if a service, else 0. The code is matched against CD_PEDIDO.
            DBO.RepositorioBaseEmpresarial.ObterInstancia().ExecutarComando(
                "UPDATE TBL_PEDIDOS_ITENS SET VL_BASE_ISS = CASE WHEN (SELECT X_SERVICO FROM TBL_MATERIAIS M WHERE M.CD_MATERIAL = TBL_PEDIDOS_ITENS.CD_MATERIAL) = 1 THEN VL_TOTAL ELSE 0 END WHERE CD_PEDIDO = ?", codigoLancamento)
        End Sub

    End Class

End Namespace
