' Wires the main form's background work: timer handlers that start file exports, automated
' integration, duplicate handling and tax-calculation checks, plus the Ninject setup those
' services come from. InjetarDependencias binds the database context from a connection string,
' then registers the concrete IAutoInjecao classes found in loadable DLLs carrying the business
' and repository prefixes. ResolverDependencias must run afterwards to pull the context and
' services into form fields. The export and integration handlers keep their Task in a field and
' start a new one only when the previous one is absent or, for exports, not in the Running state.
Imports Mivorio.Empresarial.BD
Imports Mivorio.Empresarial.DBO
Imports Mivorio.Empresarial.Entities
Imports Mivorio.Empresarial.Negocios
Imports Mivorio.Empresarial.Negocios.Cte
Imports Mivorio.Empresarial.Negocios.Danfe
Imports Mivorio.Empresarial.Negocios.Estoque.Interfaces
Imports Mivorio.Empresarial.Negocios.Servicos.Interfaces
Imports Mivorio.Empresarial.Repositorio
Imports Mivorio.Empresarial.Utilitarios.Recursos
Imports Mivorio.Empresarial.Utilitarios
Imports System.IO
Imports System.Reflection
Imports Ninject

Partial Public Class frm_Principal
    Inherits System.Windows.Forms.Form

    'Exigido pelo Windows Form Designer

    Private Sub timExportacaoArquivos_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timExportacaoArquivos.Tick
        ' String comparison with Nothing treats Nothing as an empty string, so exports are skipped
        ' while no connection address is set.
        If ConexaoBd.Endereco_Conexao <> Nothing Then
            Dim conexaoDados As DadosConexao.ConexaoDados = ObterConexaoRelatorio()

            Dim danfeServico As New DanfeServico(RepositorioBaseEmpresarial.ObterInstancia, Variaveis.Codigo_Usuario, conexaoDados)
            Dim exportarXmlCteServico As New ExportarXmlCteServico(_InstanciaBancoContexto.ObterNovaConexao())

            ' When no task exists yet, the null-propagating Status test yields Nothing, which If
            ' treats as not true, so the Is Nothing test is what lets the first export start;
            ' afterwards any status other than Running allows a new task.
            If _processoDownloadArquivos?.Status <> TaskStatus.Running OrElse _processoDownloadArquivos Is Nothing Then

                Dim diretorioGeracaoArquivosDanfe As String = Procedures.Busca_Campo_Tabela("DS_DIRETORIO_GERACAO_ARQUIVOS_DANFE", "TBL_CONFIGURACOES_PADRAO_SISTEMA", "")
                Dim diretorioXmlCte As String = Procedures.Busca_Campo_Tabela("DS_DIRETORIO_PADRAO_EXPORTACAO_XML", "TBL_CTE_CONFIGURACOES", "")

                ' The directory pair picks the job: both set exports CTe XML, only the DANFE
                ' directory exports NFe XML, only the CTe directory exports authorized CTe XML,
                ' and neither set starts nothing. For example, a filled DANFE directory with an
                ' empty CTe directory takes the second branch.
                If _integrarArquivosXmlIntervaloVariavel Then
                    If diretorioGeracaoArquivosDanfe <> "" And diretorioXmlCte <> "" Then
                        _processoDownloadArquivos = New Task(Sub() exportarXmlCteServico.ExportarXmlCte(exportarXmlCteServico))
                        _processoDownloadArquivos.Start()
                    ElseIf diretorioGeracaoArquivosDanfe <> "" And diretorioXmlCte = "" Then
                        _processoDownloadArquivos = New Task(Sub() danfeServico.ExportarXmlNFe(danfeServico))
                        _processoDownloadArquivos.Start()
                    ElseIf diretorioXmlCte <> "" Then
                        _processoDownloadArquivos = New Task(Sub() exportarXmlCteServico.ExportarXmlCteAutorizada(exportarXmlCteServico))
                        _processoDownloadArquivos.Start()
                    End If
                Else
                    ' Without the variable-interval mode, exports run only when
                    ' ValidarConfiguracaoHoraExportacao returns True, and the same directory rules
                    ' choose the combined XML and DANFE jobs.
                    If ValidarConfiguracaoHoraExportacao() = True Then
                        If diretorioGeracaoArquivosDanfe <> "" And diretorioXmlCte <> "" Then
                            _processoDownloadArquivos = New Task(Sub() exportarXmlCteServico.ExportarXmlEDanfeCteAutorizadas(exportarXmlCteServico, danfeServico))
                            _processoDownloadArquivos.Start()
                        ElseIf diretorioGeracaoArquivosDanfe <> "" And diretorioXmlCte = "" Then
                            _processoDownloadArquivos = New Task(Sub() danfeServico.ExportarXmlDanfeNFe(danfeServico))
                            _processoDownloadArquivos.Start()
                        ElseIf diretorioXmlCte <> "" Then
                            _processoDownloadArquivos = New Task(Sub() exportarXmlCteServico.ExportarXmlCteAutorizadas(exportarXmlCteServico))
                            _processoDownloadArquivos.Start()
                        End If

                    End If
                End If
            End If
        End If
    End Sub

    Private Sub timIntegracao_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timIntegracao.Tick
        ' IsCompleted is also true for faulted and canceled tasks, so a failed integration run is
        ' replaced on the next tick rather than blocking further runs.
        If _processoIntegracao Is Nothing OrElse _processoIntegracao.IsCompleted OrElse _processoIntegracao.IsCanceled Then
            _processoIntegracao = New Task(
                Sub()
                    IniciarIntegracaoAutomatizada()
                End Sub)
            _processoIntegracao.Start()
        End If
    End Sub

    Private Sub timRemocaoDuplicados_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timRemocaoDuplicados.Tick
        ' Runs directly in the tick handler instead of through a Task like the export and
        ' integration jobs.
        _tratamentoRegistrosDuplicados.Tratar(st_Menu)
    End Sub

    Private Sub timProcessamentoCalculoImpostoPedidoApi_Tick(ByVal sender As System.Object, ByVal e As EventArgs) Handles timProcessamentoCalculoImpostoPedidoApi.Tick
        VerificarSolicitacaoFechamento()
        VerificarThreadCalculoImpostoPedidoApiEmpresarial()
    End Sub

    Private Function CarregarAssemblies(prefixo As String) As IEnumerable(Of Assembly)

        ' Matching uses the file name only and is case-sensitive; because the prefixes end in a
        ' dot, 'Mivorio.Empresarial.Negocios.dll' matches through its extension dot while
        ' 'Mivorio.Empresarial.NegociosX.dll' does not.
        Dim caminhos = IO.Directory _
            .GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll") _
            .Where(Function(caminho) IO.Path.GetFileName(caminho).StartsWith(prefixo))

        Dim assemblyList As New List(Of Assembly)

        For Each caminho In caminhos
            Try
                Dim assemblyCarregado = Assembly.LoadFrom(caminho)
                assemblyList.Add(assemblyCarregado)
            Catch ex As Exception
                GravarLog($"Falha ao carregar assembly '{caminho}': {ex.Message}")
            End Try
        Next

        Return assemblyList
    End Function

    Private Sub InjetarDependencias(connectionString As String)

        Dim dataOptions = New LinqToDB.Configuration.LinqToDbConnectionOptionsBuilder().
            UseSqlServer(connectionString).
            Build()

        ' BancoContexto is bound to one instance created here, which ResolverDependencias stores
        ' in _InstanciaBancoContexto.
        IoC.Kernel _
            .Rebind(Of BancoContexto)().ToConstant(New BancoContexto(dataOptions))

        ' IBancoContexto gets its own singleton built on first resolution, so it is a different
        ' object from the BancoContexto constant, though both share the same options.
        IoC.Kernel.Rebind(Of IBancoContexto)().ToMethod(Function(contexto)
                                                            Return New BancoContexto(dataOptions)
                                                        End Function).InSingletonScope()

        ' Services are registered before repositories; since every registration uses Rebind, an
        ' interface implemented in both sets of assemblies ends up bound to the repository class.
        InjetarServicos()
        InjetarRepositorios()

    End Sub

    Private Sub InjetarPorPrefixo(prefixo As String)

        Dim assemblies = CarregarAssemblies(prefixo)

        ' Seleciona cada tipo concreto que implemente IAutoInjecao
        Dim tiposConcretos = assemblies _
                                .SelectMany(Function(a) a.GetTypes()) _
                                .Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso
                                           GetType(IAutoInjecao).IsAssignableFrom(t))

        For Each tipoImpl In tiposConcretos
            ' interfaces diretamente implementadas por este tipo (fora das que vêm do base class)
            Dim baseInterfaces = If(tipoImpl.BaseType IsNot Nothing,
                                    tipoImpl.BaseType.GetInterfaces(),
                                    New Type() {})
            Dim implInterfaces = tipoImpl.GetInterfaces().Except(baseInterfaces)

            ' filtra para deixar de fora o marcador IAutoInjecao
            Dim interfacesParaRegistrar = implInterfaces.Where(Function(i) Not i Is GetType(IAutoInjecao))

            ' registra cada interface restante
            For Each iface In interfacesParaRegistrar
                ' Rebind replaces earlier bindings, so when two classes implement the same
                ' interface the last one enumerated wins; transient scope builds a new instance on
                ' each resolution.
                IoC.Kernel.Rebind(iface).To(tipoImpl).InTransientScope()
            Next
        Next
    End Sub

    Private Sub InjetarRepositorios()
        InjetarPorPrefixo("Mivorio.Empresarial.Repositorio.")
    End Sub

    Private Sub InjetarServicos()
        InjetarPorPrefixo("Mivorio.Empresarial.Negocios.")
    End Sub

    Private Sub ResolverDependencias()
        ' Requires InjetarDependencias to have run first; the context fetched here is the one the
        ' export timer asks for new connections.
        _InstanciaBancoContexto = IoC.Kernel.Get(Of BancoContexto)()

        _recalculoEstoqueOrquestradorServico = IoC.Kernel.Get(Of IRecalculoEstoqueOrquestradorServico)()

        _processamentoPedidosApiEmpresarialServico = IoC.Kernel.Get(Of IProcessamentoPedidosApiEmpresarialServico)()

        _novoPedidoServico = IoC.Kernel.Get(Of INovoPedidoServico)()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
