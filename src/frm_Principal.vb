' Main application form: it holds the state used by the background work started from it, including
' licence values, scheduled execution hours and dates, Task references for each job, and several
' WithEvents timers. Construction builds the designer controls first and then starts the default
' IoC instances. Busca_Versao_Sql shows a status message, reads the SQL Server version text over
' the shared ADODB connection ConexaoBd.CnBanco, and returns it. On failure it shows the error in
' the same status label and logs it.
Imports System.Threading
Imports Mivorio.Empresarial.BD
Imports Mivorio.Empresarial.BD.Tabelas.Faturamento.Pedidos
Imports Mivorio.Empresarial.Negocios
Imports Mivorio.Empresarial.Negocios.Estoque.Interfaces
Imports Mivorio.Empresarial.Negocios.Financeiro.CartaCobranca
Imports Mivorio.Empresarial.Negocios.ServerApp
Imports Mivorio.Empresarial.Negocios.Servicos.Interfaces

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frm_Principal

    Inherits System.Windows.Forms.Form
    'Declarando estas variaveis como public, serao acessados por outras telas.
    Public Cd_Contador_Aux As Long = 0
    Public Ds_Filial_Nao_Utiliza_PDV As String = ""
    Private _cartaCobrancaService As CartaCobrancaService
    Private _codigoEmpresaSistemaEmpresarial As Integer
    Private _codigoFilialSistemaEmpresarial As Integer
    Private _configuracaoPedido As ConfiguracaoPedido
    Private _encryptedTaxId As String
    Private _dataExecucaoAjustes As DateTime
    Private _dataExecucaoBackup As DateTime
    Private _dataExecucaoBasf As DateTime
    Private _dataExecucaoBayer As DateTime
    Private _dataLoginFinalSistemaEmpresarial As DateTime
    Private _dataLoginInicialSistemaEmpresarial As DateTime
    Private _diaAtual As Integer
    Private _empBIConnectorServico As EmpBIConnectorServico
    Private _InstanciaBancoContexto As BancoContexto
    Private _integracaoAutomatizadaMobile As Integer
    ''' <summary>
    ''' Starts False, so variable-interval XML integration is off until something in the class sets
    ''' it.
    ''' </summary>
    Private _integrarArquivosXmlIntervaloVariavel As Boolean = False
    ''' <summary>
    ''' Starts True, so mobile integration is permitted by default until this flag is cleared.
    ''' </summary>
    Private _permissaoIntegracaoAutomatizadaMobile As Boolean = True
    Private _processoAtualizacaoEstoque As Task
    Private _processoAtualizaMoeda As Task
    Private _processoBackupAutomatico As Task
    Private _processoBuscaCotacao As Task
    ''' <summary>
    ''' Unlike the other process fields, this Task carries an Integer result, which can be read once
    ''' the task completes.
    ''' </summary>
    Private _processoCartaCobranca As Task(Of Integer)
    Private _processoDownloadArquivos As Task
    Private _processoFaturamentoAgrupado As Task
    Private _processoIntegracao As Task
    Private _processoIntegracaoAutomatizadaMobile As Task
    ''' <summary>
    ''' Initial and maximum count are both 1, so at most one caller holds it at a time, and a second
    ''' Wait blocks until Release is called.
    ''' </summary>
    Private _semaforoEstoque As New SemaphoreSlim(1, 1)
    Private _processoCalculoImpostoPedidoApi As Task
    ''' <summary>
    ''' Created together with the form, so it is never Nothing while the form instance exists.
    ''' </summary>
    Private _tratamentoRegistrosDuplicados As New TratamentoRegistrosDuplicados()
    ''' <summary>
    ''' Date.MinValue is earlier than any real date, so any actual extraction date compares as later
    ''' than this starting value.
    ''' </summary>
    Private _ultimoDiaExtracao As Date = Date.MinValue
    Private cnBancoLiberacoes As System.Data.SqlClient.SqlConnection
    Private CnServidor As String = ""
    Private Cod_Origem As Long = 0
    Private CodigoIdLicenca As Integer = 0
    Private Ds_Database As String
    Private Ds_Database_Auto As String = ""
    Private Ds_DateFormat As String = String.Empty
    Private _diskId As String = ""
    Private Ds_HD_local As String = ""
    Private Ds_Licenca As String
    Private Ds_Licenca_Auto As String = ""
    Private Ds_Revenda As String = ""
    Private Dt_Expiracao As String = ""
    Private Dt_Expiracao_Descriptografada As String = ""
    Private Dt_Servidor As String = ""
    Private Executou As Boolean = False
    Private Nr_Acessos As String = ""
    Private Nr_Computador As String
    Private Nr_Empresas As String = ""
    Private Nr_Hora_Executar_AjusteIdentity As Integer = 0
    Private Nr_Hora_Executar_Ajustes As Integer = 0
    Private Nr_Hora_Executar_Auditoria As Integer = 0
    Private Nr_Hora_Executar_Backup As Integer = 0
    Private Nr_Hora_Executar_Integracao_BASF As Integer = 0
    Private Nr_Hora_Executar_Integracao_BAYER As Integer = 0
    Private Nr_Id_Mivorio As String = ""
    Private Nr_Id_Revenda As String = ""
    Private Nr_Linhas_Processamento_Nulo As Long = 0
    Private Nr_Qtd_Empresarial As Integer = 0
    Private _posQuantity As Integer = 0
    Private Nr_QtdStandalone As String = ""
    Private Nr_Tentativas As Long = 0
    Private Nr_Tentativas_Licenciar As Long = 0
    Private Nr_Tentativas_Total As Long = 0
    Private Nr_Tipo_Empresa As String = ""
    Private X_Agricola As String = ""
    Private X_AjusteIdentity As Boolean = False
    Private X_Armazena_XML As String = ""
    Private X_Compras As String = ""
    Private X_Conferir_Estoque As Boolean = True
    Private X_Contador_Nulos As Boolean = False
    ''' <summary>
    ''' Starts False, while X_Empresa_Licenciada below starts True.
    ''' </summary>
    Private X_Controla_Apenas_Licenca As Boolean = False
    Private _crmOption As String = ""
    Private _cteOption As String = ""
    Private _ddaOption As String = ""
    Private X_Empresa_Licenciada As Boolean = True
    Private X_Encontrado As Long
    Private X_Estoque As String = ""
    Private X_Estoque_Importacao As Boolean = False
    Private X_Estoque_Importacao_Dados As Boolean = False
    Private X_Exportar As String = ""
    Private X_Faturamento As String = ""
    Private X_Fechar As Boolean
    Private X_Financeiro As String = ""
    Private X_Licenciou_Auto As Boolean = False
    Private _nfeOption As String = ""
    Private X_Nfse As String = ""
    Private _posOption As String = ""
    Private X_PDVStandalone As String = ""
    Private X_Pedido_WEB As String = ""
    Private X_Recalcula_Custo_Contagem As Boolean = True
    Private X_Reprocessar As Boolean = False
    Private X_Servidor_Standalone As String = String.Empty
    Private X_Sped As String = ""
    Private X_Versao_Diferente As Boolean
    Private X_WebService_Personalizacao As String = ""
    Private _recalculoEstoqueOrquestradorServico As IRecalculoEstoqueOrquestradorServico
    Private _processamentoPedidosApiEmpresarialServico As IProcessamentoPedidosApiEmpresarialServico
    Private _novoPedidoServico As INovoPedidoServico

    ''' <summary>
    ''' Designer container for components that need disposal alongside the form.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Label51 As System.Windows.Forms.Label
    Friend WithEvents Label53 As System.Windows.Forms.Label
    Friend WithEvents st_Produto As System.Windows.Forms.TextBox
    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents st_Menu As System.Windows.Forms.TextBox
    Friend WithEvents cmb_TEF_Dedicado As System.Windows.Forms.ComboBox
    Friend WithEvents Label39 As System.Windows.Forms.Label
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents cmb_DDA As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_processo As System.Windows.Forms.Label
    Friend WithEvents lbl_dt_auditoria As Label
    Friend WithEvents txt_QtdCaixas As TextBox
    Friend WithEvents Label13 As Label
    Friend WithEvents cmb_PDVStandalone As ComboBox
    Friend WithEvents Label9 As Label
    ''' <summary>
    ''' Declared WithEvents so Handles clauses can bind to each timer's Tick event; the intervals
    ''' and Enabled state come from the designer setup.
    ''' </summary>
    Friend WithEvents timIntegracao As System.Windows.Forms.Timer
    Friend WithEvents timRemocaoDuplicados As System.Windows.Forms.Timer
    Friend WithEvents timCotacaoMoedas As System.Windows.Forms.Timer
    Friend WithEvents timProcessamentoEstoque As System.Windows.Forms.Timer
    Friend WithEvents timExportacaoArquivos As System.Windows.Forms.Timer
    Friend WithEvents timIntegracaoEcommerce As System.Windows.Forms.Timer
    Friend WithEvents lblProcessoMobile As Label
    Friend WithEvents timIntegracaoMobile As System.Windows.Forms.Timer
    Friend WithEvents btnFaturamento As Button
    Friend WithEvents timFaturamentoAgrupado As System.Windows.Forms.Timer
    Friend WithEvents timEmpBIConnector As System.Windows.Forms.Timer
    Friend WithEvents timCartaCobrancaAutomatica As System.Windows.Forms.Timer
    Friend WithEvents timProcessamentoCalculoImpostoPedidoApi As System.Windows.Forms.Timer

    ''' <summary>
    ''' InitializeComponent runs first so every control and timer exists before the IoC defaults are
    ''' started.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        IoC.IniciarInstanciasPadroes()
    End Sub

    Public Function Busca_Versao_Sql() As String

        Try
            MudarLabeMenu("Aguarde... Buscando Versão Banco de Dados.")
            ' DoEvents lets the status label repaint before the synchronous query blocks the UI
            ' thread.
            Application.DoEvents()
            Dim Rst As New ADODB.Recordset
            Dim Ds_Sql As String
            Dim Vl_Versao As String = ""

            With Rst
                ' ConexaoBd.CnBanco must already be open; if it is not, Open throws and control
                ' goes to the Catch block.
                .ActiveConnection = ConexaoBd.CnBanco
                ' With a client-side cursor, ADO fetches the whole result to the client and
                ' supplies a static cursor, so the dynamic cursor type requested below is not what
                ' is actually used.
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient

                ' @@VERSION yields one row with one text column, so reading the current row right
                ' after Open is enough.
                Ds_Sql = "SELECT @@VERSION AS VERSAO"

                .Open(Ds_Sql, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)

                Ds_Sql = String.Empty

                ' The field value is assigned straight to a String through an implicit conversion,
                ' so the multi-line server description is returned unchanged.
                Vl_Versao = .Fields("VERSAO").Value

                .Close()
            End With

            ' Replacing the waiting message with "Pronto." only happens on the success path.
            MudarLabeMenu("Pronto.")

            Return Vl_Versao
        Catch ex As Exception
            MudarLabeMenu(ex.Message)
            GravarLog(ex.Message)
        End Try

    End Function

End Class
