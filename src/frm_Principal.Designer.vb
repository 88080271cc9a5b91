Partial Class frm_Principal
    Inherits System.Windows.Forms.Form

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_Principal))
        Me.timEmpBIConnector = New System.Windows.Forms.Timer(Me.components)
        Me.txt_NrLicencas = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txt_NrConexoes = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.tim_Atualizacao = New System.Windows.Forms.Timer(Me.components)
        Me.tLicenca = New System.Windows.Forms.Timer(Me.components)
        Me.img_Gerenciador = New System.Windows.Forms.ImageList(Me.components)
        Me.ErrorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.txt_Servidor = New System.Windows.Forms.TextBox()
        Me.btn_Conexao = New System.Windows.Forms.Button()
        Me.TryIcone = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.popup_TryIcon = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnu_Exiber = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnu_Ocultar = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnu_Sobre = New System.Windows.Forms.ToolStripMenuItem()
        Me.btn_Licenca = New System.Windows.Forms.Button()
        Me.txt_Database = New System.Windows.Forms.TextBox()
        Me.txt_Empresa = New System.Windows.Forms.TextBox()
        Me.txt_Diretorio = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txt_DtExpiracao = New System.Windows.Forms.TextBox()
        Me.btn_Fechar = New System.Windows.Forms.Button()
        Me.lbl_Mensagens = New System.Windows.Forms.Label()
        Me.btn_Minimizar_ServerApp = New System.Windows.Forms.Button()
        Me.lbl_Versao = New System.Windows.Forms.Label()
        Me.lbl_DtVersao = New System.Windows.Forms.Label()
        Me.gb_Modulos = New System.Windows.Forms.GroupBox()
        Me.txt_QtdCaixas = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.cmb_PDVStandalone = New System.Windows.Forms.ComboBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label41 = New System.Windows.Forms.Label()
        Me.cmb_DDA = New System.Windows.Forms.ComboBox()
        Me.cmb_TEF_Dedicado = New System.Windows.Forms.ComboBox()
        Me.Label39 = New System.Windows.Forms.Label()
        Me.cmb_Pedidos_WEB = New System.Windows.Forms.ComboBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.cmb_Armazena_XML = New System.Windows.Forms.ComboBox()
        Me.Label37 = New System.Windows.Forms.Label()
        Me.cmb_Sped = New System.Windows.Forms.ComboBox()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.cmb_NFSE = New System.Windows.Forms.ComboBox()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.cmb_Exportar = New System.Windows.Forms.ComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cmb_Agricola = New System.Windows.Forms.ComboBox()
        Me.cmb_Pdv = New System.Windows.Forms.ComboBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.cmb_Faturamento = New System.Windows.Forms.ComboBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.cmb_Financeiro = New System.Windows.Forms.ComboBox()
        Me.cmb_Cte = New System.Windows.Forms.ComboBox()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.cmb_Estoque = New System.Windows.Forms.ComboBox()
        Me.cmb_Nfe = New System.Windows.Forms.ComboBox()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.cmb_Compras = New System.Windows.Forms.ComboBox()
        Me.btnFaturamento = New System.Windows.Forms.Button()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.btn_Atualizar_Usuarios = New System.Windows.Forms.Button()
        Me.Nr_PDV = New System.Windows.Forms.Label()
        Me.Nr_CTE = New System.Windows.Forms.Label()
        Me.Nr_Cereais = New System.Windows.Forms.Label()
        Me.Nr_ServerAPP = New System.Windows.Forms.Label()
        Me.Nr_Empresarial = New System.Windows.Forms.Label()
        Me.Label40 = New System.Windows.Forms.Label()
        Me.Label47 = New System.Windows.Forms.Label()
        Me.Label49 = New System.Windows.Forms.Label()
        Me.Label51 = New System.Windows.Forms.Label()
        Me.Label53 = New System.Windows.Forms.Label()
        Me.st_Produto = New System.Windows.Forms.TextBox()
        Me.st_Menu = New System.Windows.Forms.TextBox()
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.lbl_processo = New System.Windows.Forms.Label()
        Me.lbl_dt_auditoria = New System.Windows.Forms.Label()
        Me.timIntegracao = New System.Windows.Forms.Timer(Me.components)
        Me.timRemocaoDuplicados = New System.Windows.Forms.Timer(Me.components)
        Me.timCotacaoMoedas = New System.Windows.Forms.Timer(Me.components)
        Me.timProcessamentoEstoque = New System.Windows.Forms.Timer(Me.components)
        Me.timExportacaoArquivos = New System.Windows.Forms.Timer(Me.components)
        Me.timIntegracaoEcommerce = New System.Windows.Forms.Timer(Me.components)
        Me.lblProcessoMobile = New System.Windows.Forms.Label()
        Me.timIntegracaoMobile = New System.Windows.Forms.Timer(Me.components)
        Me.timFaturamentoAgrupado = New System.Windows.Forms.Timer(Me.components)
        Me.timCartaCobrancaAutomatica = New System.Windows.Forms.Timer(Me.components)
        Me.timProcessamentoCalculoImpostoPedidoApi = New System.Windows.Forms.Timer(Me.components)
        CType(Me.ErrorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.popup_TryIcon.SuspendLayout()
        Me.gb_Modulos.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'timEmpBIConnector
        '
        Me.timEmpBIConnector.Interval = 900000
        '
        'txt_NrLicencas
        '
        Me.txt_NrLicencas.Enabled = False
        Me.txt_NrLicencas.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_NrLicencas.Location = New System.Drawing.Point(357, 41)
        Me.txt_NrLicencas.Name = "txt_NrLicencas"
        Me.txt_NrLicencas.Size = New System.Drawing.Size(100, 21)
        Me.txt_NrLicencas.TabIndex = 0
        Me.txt_NrLicencas.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(17, 45)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(322, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Número de Empresas Liberadas pela sua Personalização"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(32, 72)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(307, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Número de Conexões Simultâneas ao banco de dados"
        '
        'txt_NrConexoes
        '
        Me.txt_NrConexoes.Enabled = False
        Me.txt_NrConexoes.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_NrConexoes.Location = New System.Drawing.Point(357, 68)
        Me.txt_NrConexoes.Name = "txt_NrConexoes"
        Me.txt_NrConexoes.Size = New System.Drawing.Size(100, 21)
        Me.txt_NrConexoes.TabIndex = 3
        Me.txt_NrConexoes.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(123, 125)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(216, 13)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "Nome do Servidor de Banco de Dados"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(221, 179)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(118, 13)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Empresa Licenciada"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(213, 152)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(126, 13)
        Me.Label6.TabIndex = 7
        Me.Label6.Text = "Database Registrada"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(202, 206)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(137, 13)
        Me.Label8.TabIndex = 9
        Me.Label8.Text = "Diretório de Instalação"
        '
        'tim_Atualizacao
        '
        Me.tim_Atualizacao.Interval = 180000
        '
        'img_Gerenciador
        '
        Me.img_Gerenciador.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.img_Gerenciador.ImageSize = New System.Drawing.Size(16, 16)
        Me.img_Gerenciador.TransparentColor = System.Drawing.Color.Transparent
        '
        'ErrorProvider
        '
        Me.ErrorProvider.ContainerControl = Me
        '
        'txt_Servidor
        '
        Me.txt_Servidor.Enabled = False
        Me.txt_Servidor.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_Servidor.Location = New System.Drawing.Point(357, 121)
        Me.txt_Servidor.Name = "txt_Servidor"
        Me.txt_Servidor.Size = New System.Drawing.Size(100, 21)
        Me.txt_Servidor.TabIndex = 12
        '
        'btn_Conexao
        '
        Me.btn_Conexao.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_Conexao.Location = New System.Drawing.Point(167, 428)
        Me.btn_Conexao.Name = "btn_Conexao"
        Me.btn_Conexao.Size = New System.Drawing.Size(141, 64)
        Me.btn_Conexao.TabIndex = 13
        Me.btn_Conexao.Text = "&Parâmetros da Conexão"
        Me.btn_Conexao.UseVisualStyleBackColor = True
        '
        'TryIcone
        '
        Me.TryIcone.ContextMenuStrip = Me.popup_TryIcon
        Me.TryIcone.Icon = CType(resources.GetObject("TryIcone.Icon"), System.Drawing.Icon)
        Me.TryIcone.Text = "Servidor de Aplicação"
        Me.TryIcone.Visible = True
        '
        'popup_TryIcon
        '
        Me.popup_TryIcon.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.popup_TryIcon.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnu_Exiber, Me.mnu_Ocultar, Me.mnu_Sobre})
        Me.popup_TryIcon.Name = "popup_TryIcon"
        Me.popup_TryIcon.Size = New System.Drawing.Size(245, 70)
        '
        'mnu_Exiber
        '
        Me.mnu_Exiber.Name = "mnu_Exiber"
        Me.mnu_Exiber.Size = New System.Drawing.Size(244, 22)
        Me.mnu_Exiber.Text = "Abrir Servidor de Aplicação"
        '
        'mnu_Ocultar
        '
        Me.mnu_Ocultar.Name = "mnu_Ocultar"
        Me.mnu_Ocultar.Size = New System.Drawing.Size(244, 22)
        Me.mnu_Ocultar.Text = "Minimizar Servidor de Aplicação"
        '
        'mnu_Sobre
        '
        Me.mnu_Sobre.Name = "mnu_Sobre"
        Me.mnu_Sobre.Size = New System.Drawing.Size(244, 22)
        Me.mnu_Sobre.Text = "Ajuda"
        '
        'btn_Licenca
        '
        Me.btn_Licenca.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_Licenca.Location = New System.Drawing.Point(3, 428)
        Me.btn_Licenca.Name = "btn_Licenca"
        Me.btn_Licenca.Size = New System.Drawing.Size(156, 64)
        Me.btn_Licenca.TabIndex = 15
        Me.btn_Licenca.Text = "&Atualizar ou Obter Licença de Uso"
        Me.btn_Licenca.UseVisualStyleBackColor = True
        '
        'txt_Database
        '
        Me.txt_Database.Enabled = False
        Me.txt_Database.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_Database.Location = New System.Drawing.Point(357, 148)
        Me.txt_Database.Name = "txt_Database"
        Me.txt_Database.Size = New System.Drawing.Size(100, 21)
        Me.txt_Database.TabIndex = 16
        '
        'txt_Empresa
        '
        Me.txt_Empresa.Enabled = False
        Me.txt_Empresa.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_Empresa.Location = New System.Drawing.Point(357, 175)
        Me.txt_Empresa.Name = "txt_Empresa"
        Me.txt_Empresa.Size = New System.Drawing.Size(156, 21)
        Me.txt_Empresa.TabIndex = 17
        '
        'txt_Diretorio
        '
        Me.txt_Diretorio.Enabled = False
        Me.txt_Diretorio.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_Diretorio.Location = New System.Drawing.Point(357, 202)
        Me.txt_Diretorio.Name = "txt_Diretorio"
        Me.txt_Diretorio.Size = New System.Drawing.Size(415, 21)
        Me.txt_Diretorio.TabIndex = 18
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(127, 98)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(212, 13)
        Me.Label3.TabIndex = 21
        Me.Label3.Text = "Data de Expiração da Licenca de Uso"
        '
        'txt_DtExpiracao
        '
        Me.txt_DtExpiracao.Enabled = False
        Me.txt_DtExpiracao.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_DtExpiracao.Location = New System.Drawing.Point(357, 94)
        Me.txt_DtExpiracao.Name = "txt_DtExpiracao"
        Me.txt_DtExpiracao.Size = New System.Drawing.Size(100, 21)
        Me.txt_DtExpiracao.TabIndex = 20
        Me.txt_DtExpiracao.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btn_Fechar
        '
        Me.btn_Fechar.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_Fechar.ForeColor = System.Drawing.Color.Red
        Me.btn_Fechar.Location = New System.Drawing.Point(630, 428)
        Me.btn_Fechar.Name = "btn_Fechar"
        Me.btn_Fechar.Size = New System.Drawing.Size(149, 64)
        Me.btn_Fechar.TabIndex = 22
        Me.btn_Fechar.Text = "&Finalizar Servidor de Aplicação"
        Me.btn_Fechar.UseVisualStyleBackColor = True
        '
        'lbl_Mensagens
        '
        Me.lbl_Mensagens.AutoSize = True
        Me.lbl_Mensagens.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbl_Mensagens.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_Mensagens.Location = New System.Drawing.Point(0, 0)
        Me.lbl_Mensagens.Name = "lbl_Mensagens"
        Me.lbl_Mensagens.Size = New System.Drawing.Size(131, 25)
        Me.lbl_Mensagens.TabIndex = 25
        Me.lbl_Mensagens.Text = "MENSAGENS"
        '
        'btn_Minimizar_ServerApp
        '
        Me.btn_Minimizar_ServerApp.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_Minimizar_ServerApp.Location = New System.Drawing.Point(473, 428)
        Me.btn_Minimizar_ServerApp.Name = "btn_Minimizar_ServerApp"
        Me.btn_Minimizar_ServerApp.Size = New System.Drawing.Size(149, 64)
        Me.btn_Minimizar_ServerApp.TabIndex = 27
        Me.btn_Minimizar_ServerApp.Text = "&Minimizar Servidor de Aplicação"
        Me.btn_Minimizar_ServerApp.UseVisualStyleBackColor = True
        '
        'lbl_Versao
        '
        Me.lbl_Versao.AutoSize = True
        Me.lbl_Versao.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_Versao.Location = New System.Drawing.Point(17, 396)
        Me.lbl_Versao.Name = "lbl_Versao"
        Me.lbl_Versao.Size = New System.Drawing.Size(51, 13)
        Me.lbl_Versao.TabIndex = 28
        Me.lbl_Versao.Text = "VERSAO"
        '
        'lbl_DtVersao
        '
        Me.lbl_DtVersao.AutoSize = True
        Me.lbl_DtVersao.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_DtVersao.Location = New System.Drawing.Point(142, 396)
        Me.lbl_DtVersao.Name = "lbl_DtVersao"
        Me.lbl_DtVersao.Size = New System.Drawing.Size(69, 13)
        Me.lbl_DtVersao.TabIndex = 29
        Me.lbl_DtVersao.Text = "20.08.2026"
        '
        'gb_Modulos
        '
        Me.gb_Modulos.Controls.Add(Me.txt_QtdCaixas)
        Me.gb_Modulos.Controls.Add(Me.Label13)
        Me.gb_Modulos.Controls.Add(Me.cmb_PDVStandalone)
        Me.gb_Modulos.Controls.Add(Me.Label9)
        Me.gb_Modulos.Controls.Add(Me.Label41)
        Me.gb_Modulos.Controls.Add(Me.cmb_DDA)
        Me.gb_Modulos.Controls.Add(Me.cmb_TEF_Dedicado)
        Me.gb_Modulos.Controls.Add(Me.Label39)
        Me.gb_Modulos.Controls.Add(Me.cmb_Pedidos_WEB)
        Me.gb_Modulos.Controls.Add(Me.Label12)
        Me.gb_Modulos.Controls.Add(Me.cmb_Armazena_XML)
        Me.gb_Modulos.Controls.Add(Me.Label37)
        Me.gb_Modulos.Controls.Add(Me.cmb_Sped)
        Me.gb_Modulos.Controls.Add(Me.Label36)
        Me.gb_Modulos.Controls.Add(Me.cmb_NFSE)
        Me.gb_Modulos.Controls.Add(Me.Label34)
        Me.gb_Modulos.Controls.Add(Me.cmb_Exportar)
        Me.gb_Modulos.Controls.Add(Me.Label10)
        Me.gb_Modulos.Controls.Add(Me.cmb_Agricola)
        Me.gb_Modulos.Controls.Add(Me.cmb_Pdv)
        Me.gb_Modulos.Controls.Add(Me.Label25)
        Me.gb_Modulos.Controls.Add(Me.Label32)
        Me.gb_Modulos.Controls.Add(Me.cmb_Faturamento)
        Me.gb_Modulos.Controls.Add(Me.Label26)
        Me.gb_Modulos.Controls.Add(Me.Label31)
        Me.gb_Modulos.Controls.Add(Me.cmb_Financeiro)
        Me.gb_Modulos.Controls.Add(Me.cmb_Cte)
        Me.gb_Modulos.Controls.Add(Me.Label27)
        Me.gb_Modulos.Controls.Add(Me.Label30)
        Me.gb_Modulos.Controls.Add(Me.cmb_Estoque)
        Me.gb_Modulos.Controls.Add(Me.cmb_Nfe)
        Me.gb_Modulos.Controls.Add(Me.Label28)
        Me.gb_Modulos.Controls.Add(Me.Label29)
        Me.gb_Modulos.Controls.Add(Me.cmb_Compras)
        Me.gb_Modulos.Location = New System.Drawing.Point(20, 244)
        Me.gb_Modulos.Name = "gb_Modulos"
        Me.gb_Modulos.Size = New System.Drawing.Size(752, 145)
        Me.gb_Modulos.TabIndex = 30
        Me.gb_Modulos.TabStop = False
        '
        'txt_QtdCaixas
        '
        Me.txt_QtdCaixas.Enabled = False
        Me.txt_QtdCaixas.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_QtdCaixas.Location = New System.Drawing.Point(289, 109)
        Me.txt_QtdCaixas.Name = "txt_QtdCaixas"
        Me.txt_QtdCaixas.ReadOnly = True
        Me.txt_QtdCaixas.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.txt_QtdCaixas.Size = New System.Drawing.Size(62, 21)
        Me.txt_QtdCaixas.TabIndex = 78
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.Location = New System.Drawing.Point(204, 113)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(67, 13)
        Me.Label13.TabIndex = 77
        Me.Label13.Text = "Qtd Caixas"
        '
        'cmb_PDVStandalone
        '
        Me.cmb_PDVStandalone.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_PDVStandalone.Enabled = False
        Me.cmb_PDVStandalone.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_PDVStandalone.FormattingEnabled = True
        Me.cmb_PDVStandalone.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_PDVStandalone.Location = New System.Drawing.Point(116, 109)
        Me.cmb_PDVStandalone.Name = "cmb_PDVStandalone"
        Me.cmb_PDVStandalone.Size = New System.Drawing.Size(60, 21)
        Me.cmb_PDVStandalone.TabIndex = 75
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(2, 113)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(96, 13)
        Me.Label9.TabIndex = 76
        Me.Label9.Text = "PDV Standalone"
        '
        'Label41
        '
        Me.Label41.AutoSize = True
        Me.Label41.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label41.Location = New System.Drawing.Point(360, 17)
        Me.Label41.Name = "Label41"
        Me.Label41.Size = New System.Drawing.Size(92, 13)
        Me.Label41.TabIndex = 74
        Me.Label41.Text = "Financeiro DDA"
        '
        'cmb_DDA
        '
        Me.cmb_DDA.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_DDA.Enabled = False
        Me.cmb_DDA.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_DDA.FormattingEnabled = True
        Me.cmb_DDA.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_DDA.Location = New System.Drawing.Point(460, 14)
        Me.cmb_DDA.Name = "cmb_DDA"
        Me.cmb_DDA.Size = New System.Drawing.Size(60, 21)
        Me.cmb_DDA.TabIndex = 13
        '
        'cmb_TEF_Dedicado
        '
        Me.cmb_TEF_Dedicado.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_TEF_Dedicado.Enabled = False
        Me.cmb_TEF_Dedicado.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_TEF_Dedicado.FormattingEnabled = True
        Me.cmb_TEF_Dedicado.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_TEF_Dedicado.Location = New System.Drawing.Point(460, 37)
        Me.cmb_TEF_Dedicado.Name = "cmb_TEF_Dedicado"
        Me.cmb_TEF_Dedicado.Size = New System.Drawing.Size(60, 21)
        Me.cmb_TEF_Dedicado.TabIndex = 71
        '
        'Label39
        '
        Me.Label39.AutoSize = True
        Me.Label39.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label39.Location = New System.Drawing.Point(361, 41)
        Me.Label39.Name = "Label39"
        Me.Label39.Size = New System.Drawing.Size(81, 13)
        Me.Label39.TabIndex = 72
        Me.Label39.Text = "TEF Dedicado"
        '
        'cmb_Pedidos_WEB
        '
        Me.cmb_Pedidos_WEB.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Pedidos_WEB.Enabled = False
        Me.cmb_Pedidos_WEB.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_Pedidos_WEB.FormattingEnabled = True
        Me.cmb_Pedidos_WEB.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_Pedidos_WEB.Location = New System.Drawing.Point(630, 62)
        Me.cmb_Pedidos_WEB.Name = "cmb_Pedidos_WEB"
        Me.cmb_Pedidos_WEB.Size = New System.Drawing.Size(60, 21)
        Me.cmb_Pedidos_WEB.TabIndex = 69
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(534, 66)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(78, 13)
        Me.Label12.TabIndex = 70
        Me.Label12.Text = "Pedidos WEB"
        '
        'cmb_Armazena_XML
        '
        Me.cmb_Armazena_XML.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Armazena_XML.Enabled = False
        Me.cmb_Armazena_XML.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_Armazena_XML.FormattingEnabled = True
        Me.cmb_Armazena_XML.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_Armazena_XML.Location = New System.Drawing.Point(460, 85)
        Me.cmb_Armazena_XML.Name = "cmb_Armazena_XML"
        Me.cmb_Armazena_XML.Size = New System.Drawing.Size(60, 21)
        Me.cmb_Armazena_XML.TabIndex = 12
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label37.Location = New System.Drawing.Point(351, 89)
        Me.Label37.Name = "Label37"
        Me.Label37.Size = New System.Drawing.Size(91, 13)
        Me.Label37.TabIndex = 68
        Me.Label37.Text = "Armazena XML"
        '
        'cmb_Sped
        '
        Me.cmb_Sped.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Sped.Enabled = False
        Me.cmb_Sped.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_Sped.FormattingEnabled = True
        Me.cmb_Sped.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_Sped.Location = New System.Drawing.Point(630, 13)
        Me.cmb_Sped.Name = "cmb_Sped"
        Me.cmb_Sped.Size = New System.Drawing.Size(60, 21)
        Me.cmb_Sped.TabIndex = 65
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label36.Location = New System.Drawing.Point(577, 17)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(35, 13)
        Me.Label36.TabIndex = 66
        Me.Label36.Text = "SPED"
        '
        'cmb_NFSE
        '
        Me.cmb_NFSE.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_NFSE.Enabled = False
        Me.cmb_NFSE.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_NFSE.FormattingEnabled = True
        Me.cmb_NFSE.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_NFSE.Location = New System.Drawing.Point(460, 61)
        Me.cmb_NFSE.Name = "cmb_NFSE"
        Me.cmb_NFSE.Size = New System.Drawing.Size(60, 21)
        Me.cmb_NFSE.TabIndex = 11
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label34.Location = New System.Drawing.Point(403, 65)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(39, 13)
        Me.Label34.TabIndex = 64
        Me.Label34.Text = "NFS-e"
        '
        'cmb_Exportar
        '
        Me.cmb_Exportar.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Exportar.Enabled = False
        Me.cmb_Exportar.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_Exportar.FormattingEnabled = True
        Me.cmb_Exportar.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_Exportar.Location = New System.Drawing.Point(289, 61)
        Me.cmb_Exportar.Name = "cmb_Exportar"
        Me.cmb_Exportar.Size = New System.Drawing.Size(60, 21)
        Me.cmb_Exportar.TabIndex = 8
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(215, 65)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(56, 13)
        Me.Label10.TabIndex = 58
        Me.Label10.Text = "Exportar"
        '
        'cmb_Agricola
        '
        Me.cmb_Agricola.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Agricola.Enabled = False
        Me.cmb_Agricola.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_Agricola.FormattingEnabled = True
        Me.cmb_Agricola.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_Agricola.Location = New System.Drawing.Point(289, 37)
        Me.cmb_Agricola.Name = "cmb_Agricola"
        Me.cmb_Agricola.Size = New System.Drawing.Size(60, 21)
        Me.cmb_Agricola.TabIndex = 7
        '
        'cmb_Pdv
        '
        Me.cmb_Pdv.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Pdv.Enabled = False
        Me.cmb_Pdv.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_Pdv.FormattingEnabled = True
        Me.cmb_Pdv.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_Pdv.Location = New System.Drawing.Point(116, 13)
        Me.cmb_Pdv.Name = "cmb_Pdv"
        Me.cmb_Pdv.Size = New System.Drawing.Size(60, 21)
        Me.cmb_Pdv.TabIndex = 0
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label25.Location = New System.Drawing.Point(69, 17)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(29, 13)
        Me.Label25.TabIndex = 42
        Me.Label25.Text = "PDV"
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label32.Location = New System.Drawing.Point(218, 41)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(53, 13)
        Me.Label32.TabIndex = 56
        Me.Label32.Text = "Agricola"
        '
        'cmb_Faturamento
        '
        Me.cmb_Faturamento.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Faturamento.Enabled = False
        Me.cmb_Faturamento.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_Faturamento.FormattingEnabled = True
        Me.cmb_Faturamento.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_Faturamento.Location = New System.Drawing.Point(116, 37)
        Me.cmb_Faturamento.Name = "cmb_Faturamento"
        Me.cmb_Faturamento.Size = New System.Drawing.Size(60, 21)
        Me.cmb_Faturamento.TabIndex = 1
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label26.Location = New System.Drawing.Point(17, 41)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(81, 13)
        Me.Label26.TabIndex = 44
        Me.Label26.Text = "Faturamento"
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label31.Location = New System.Drawing.Point(238, 17)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(33, 13)
        Me.Label31.TabIndex = 54
        Me.Label31.Text = "CT-e"
        '
        'cmb_Financeiro
        '
        Me.cmb_Financeiro.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Financeiro.Enabled = False
        Me.cmb_Financeiro.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_Financeiro.FormattingEnabled = True
        Me.cmb_Financeiro.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_Financeiro.Location = New System.Drawing.Point(116, 61)
        Me.cmb_Financeiro.Name = "cmb_Financeiro"
        Me.cmb_Financeiro.Size = New System.Drawing.Size(60, 21)
        Me.cmb_Financeiro.TabIndex = 2
        '
        'cmb_Cte
        '
        Me.cmb_Cte.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Cte.Enabled = False
        Me.cmb_Cte.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_Cte.FormattingEnabled = True
        Me.cmb_Cte.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_Cte.Location = New System.Drawing.Point(289, 13)
        Me.cmb_Cte.Name = "cmb_Cte"
        Me.cmb_Cte.Size = New System.Drawing.Size(60, 21)
        Me.cmb_Cte.TabIndex = 6
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label27.Location = New System.Drawing.Point(33, 65)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(65, 13)
        Me.Label27.TabIndex = 46
        Me.Label27.Text = "Financeiro"
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label30.Location = New System.Drawing.Point(580, 41)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(32, 13)
        Me.Label30.TabIndex = 52
        Me.Label30.Text = "NF-e"
        '
        'cmb_Estoque
        '
        Me.cmb_Estoque.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Estoque.Enabled = False
        Me.cmb_Estoque.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_Estoque.FormattingEnabled = True
        Me.cmb_Estoque.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_Estoque.Location = New System.Drawing.Point(116, 85)
        Me.cmb_Estoque.Name = "cmb_Estoque"
        Me.cmb_Estoque.Size = New System.Drawing.Size(60, 21)
        Me.cmb_Estoque.TabIndex = 3
        '
        'cmb_Nfe
        '
        Me.cmb_Nfe.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Nfe.Enabled = False
        Me.cmb_Nfe.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_Nfe.FormattingEnabled = True
        Me.cmb_Nfe.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_Nfe.Location = New System.Drawing.Point(630, 37)
        Me.cmb_Nfe.Name = "cmb_Nfe"
        Me.cmb_Nfe.Size = New System.Drawing.Size(60, 21)
        Me.cmb_Nfe.TabIndex = 5
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label28.Location = New System.Drawing.Point(46, 89)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(52, 13)
        Me.Label28.TabIndex = 48
        Me.Label28.Text = "Estoque"
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label29.Location = New System.Drawing.Point(214, 89)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(57, 13)
        Me.Label29.TabIndex = 50
        Me.Label29.Text = "Compras"
        '
        'cmb_Compras
        '
        Me.cmb_Compras.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Compras.Enabled = False
        Me.cmb_Compras.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmb_Compras.FormattingEnabled = True
        Me.cmb_Compras.Items.AddRange(New Object() {"Não", "Sim"})
        Me.cmb_Compras.Location = New System.Drawing.Point(289, 85)
        Me.cmb_Compras.Name = "cmb_Compras"
        Me.cmb_Compras.Size = New System.Drawing.Size(60, 21)
        Me.cmb_Compras.TabIndex = 4
        '
        'btnFaturamento
        '
        Me.btnFaturamento.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnFaturamento.Location = New System.Drawing.Point(316, 428)
        Me.btnFaturamento.Name = "btnFaturamento"
        Me.btnFaturamento.Size = New System.Drawing.Size(149, 64)
        Me.btnFaturamento.TabIndex = 79
        Me.btnFaturamento.Text = "&Faturamento Agrupado"
        Me.btnFaturamento.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(23, 233)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(120, 13)
        Me.Label11.TabIndex = 31
        Me.Label11.Text = "Módulos Habilitados"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btn_Atualizar_Usuarios)
        Me.GroupBox2.Controls.Add(Me.Nr_PDV)
        Me.GroupBox2.Controls.Add(Me.Nr_CTE)
        Me.GroupBox2.Controls.Add(Me.Nr_Cereais)
        Me.GroupBox2.Controls.Add(Me.Nr_ServerAPP)
        Me.GroupBox2.Controls.Add(Me.Nr_Empresarial)
        Me.GroupBox2.Controls.Add(Me.Label40)
        Me.GroupBox2.Controls.Add(Me.Label47)
        Me.GroupBox2.Controls.Add(Me.Label49)
        Me.GroupBox2.Controls.Add(Me.Label51)
        Me.GroupBox2.Controls.Add(Me.Label53)
        Me.GroupBox2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.Location = New System.Drawing.Point(571, 38)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(199, 159)
        Me.GroupBox2.TabIndex = 33
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = " Usuário Logados "
        '
        'btn_Atualizar_Usuarios
        '
        Me.btn_Atualizar_Usuarios.Location = New System.Drawing.Point(117, 131)
        Me.btn_Atualizar_Usuarios.Name = "btn_Atualizar_Usuarios"
        Me.btn_Atualizar_Usuarios.Size = New System.Drawing.Size(75, 23)
        Me.btn_Atualizar_Usuarios.TabIndex = 55
        Me.btn_Atualizar_Usuarios.Text = "Atualizar"
        Me.btn_Atualizar_Usuarios.UseVisualStyleBackColor = True
        '
        'Nr_PDV
        '
        Me.Nr_PDV.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Nr_PDV.Location = New System.Drawing.Point(147, 43)
        Me.Nr_PDV.Name = "Nr_PDV"
        Me.Nr_PDV.Size = New System.Drawing.Size(45, 13)
        Me.Nr_PDV.TabIndex = 54
        Me.Nr_PDV.Text = "0"
        Me.Nr_PDV.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Nr_CTE
        '
        Me.Nr_CTE.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Nr_CTE.Location = New System.Drawing.Point(147, 66)
        Me.Nr_CTE.Name = "Nr_CTE"
        Me.Nr_CTE.Size = New System.Drawing.Size(45, 13)
        Me.Nr_CTE.TabIndex = 53
        Me.Nr_CTE.Text = "0"
        Me.Nr_CTE.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Nr_Cereais
        '
        Me.Nr_Cereais.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Nr_Cereais.Location = New System.Drawing.Point(147, 89)
        Me.Nr_Cereais.Name = "Nr_Cereais"
        Me.Nr_Cereais.Size = New System.Drawing.Size(45, 13)
        Me.Nr_Cereais.TabIndex = 52
        Me.Nr_Cereais.Text = "0"
        Me.Nr_Cereais.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Nr_ServerAPP
        '
        Me.Nr_ServerAPP.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Nr_ServerAPP.Location = New System.Drawing.Point(147, 112)
        Me.Nr_ServerAPP.Name = "Nr_ServerAPP"
        Me.Nr_ServerAPP.Size = New System.Drawing.Size(45, 13)
        Me.Nr_ServerAPP.TabIndex = 51
        Me.Nr_ServerAPP.Text = "0"
        Me.Nr_ServerAPP.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Nr_Empresarial
        '
        Me.Nr_Empresarial.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Nr_Empresarial.Location = New System.Drawing.Point(147, 20)
        Me.Nr_Empresarial.Name = "Nr_Empresarial"
        Me.Nr_Empresarial.Size = New System.Drawing.Size(45, 13)
        Me.Nr_Empresarial.TabIndex = 50
        Me.Nr_Empresarial.Text = "0"
        Me.Nr_Empresarial.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label40
        '
        Me.Label40.AutoSize = True
        Me.Label40.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label40.Location = New System.Drawing.Point(22, 112)
        Me.Label40.Name = "Label40"
        Me.Label40.Size = New System.Drawing.Size(117, 13)
        Me.Label40.TabIndex = 49
        Me.Label40.Text = "Servidor de Aplicação :"
        '
        'Label47
        '
        Me.Label47.AutoSize = True
        Me.Label47.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label47.Location = New System.Drawing.Point(28, 20)
        Me.Label47.Name = "Label47"
        Me.Label47.Size = New System.Drawing.Size(111, 13)
        Me.Label47.TabIndex = 42
        Me.Label47.Text = "Mivorio Empresarial :"
        '
        'Label49
        '
        Me.Label49.AutoSize = True
        Me.Label49.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label49.Location = New System.Drawing.Point(106, 43)
        Me.Label49.Name = "Label49"
        Me.Label49.Size = New System.Drawing.Size(33, 13)
        Me.Label49.TabIndex = 44
        Me.Label49.Text = "PDV :"
        '
        'Label51
        '
        Me.Label51.AutoSize = True
        Me.Label51.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label51.Location = New System.Drawing.Point(102, 66)
        Me.Label51.Name = "Label51"
        Me.Label51.Size = New System.Drawing.Size(37, 13)
        Me.Label51.TabIndex = 46
        Me.Label51.Text = "CT-e :"
        '
        'Label53
        '
        Me.Label53.AutoSize = True
        Me.Label53.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label53.Location = New System.Drawing.Point(89, 89)
        Me.Label53.Name = "Label53"
        Me.Label53.Size = New System.Drawing.Size(50, 13)
        Me.Label53.TabIndex = 48
        Me.Label53.Text = "Cereais :"
        '
        'st_Produto
        '
        Me.st_Produto.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.st_Produto.Enabled = False
        Me.st_Produto.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.st_Produto.Location = New System.Drawing.Point(0, 563)
        Me.st_Produto.Name = "st_Produto"
        Me.st_Produto.Size = New System.Drawing.Size(782, 27)
        Me.st_Produto.TabIndex = 34
        '
        'st_Menu
        '
        Me.st_Menu.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.st_Menu.Enabled = False
        Me.st_Menu.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.st_Menu.Location = New System.Drawing.Point(0, 536)
        Me.st_Menu.Name = "st_Menu"
        Me.st_Menu.Size = New System.Drawing.Size(782, 27)
        Me.st_Menu.TabIndex = 36
        '
        'ProgressBar
        '
        Me.ProgressBar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ProgressBar.Location = New System.Drawing.Point(0, 498)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(782, 38)
        Me.ProgressBar.TabIndex = 37
        '
        'lbl_processo
        '
        Me.lbl_processo.AutoSize = True
        Me.lbl_processo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lbl_processo.Location = New System.Drawing.Point(306, 396)
        Me.lbl_processo.Name = "lbl_processo"
        Me.lbl_processo.Size = New System.Drawing.Size(65, 13)
        Me.lbl_processo.TabIndex = 38
        Me.lbl_processo.Text = "PROCESSO"
        '
        'lbl_dt_auditoria
        '
        Me.lbl_dt_auditoria.AutoSize = True
        Me.lbl_dt_auditoria.Location = New System.Drawing.Point(712, 396)
        Me.lbl_dt_auditoria.Name = "lbl_dt_auditoria"
        Me.lbl_dt_auditoria.Size = New System.Drawing.Size(65, 13)
        Me.lbl_dt_auditoria.TabIndex = 39
        Me.lbl_dt_auditoria.Text = "DT_AUDITO"
        '
        'timIntegracao
        '
        Me.timIntegracao.Interval = 5000
        '
        'timRemocaoDuplicados
        '
        Me.timRemocaoDuplicados.Interval = 900000
        '
        'timCotacaoMoedas
        '
        Me.timCotacaoMoedas.Enabled = True
        Me.timCotacaoMoedas.Interval = 900000
        '
        'timProcessamentoEstoque
        '
        Me.timProcessamentoEstoque.Interval = 3000
        '
        'timExportacaoArquivos
        '
        Me.timExportacaoArquivos.Interval = 5000
        '
        'timIntegracaoEcommerce
        '
        Me.timIntegracaoEcommerce.Interval = 300000
        '
        'lblProcessoMobile
        '
        Me.lblProcessoMobile.AutoSize = True
        Me.lblProcessoMobile.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblProcessoMobile.Location = New System.Drawing.Point(306, 411)
        Me.lblProcessoMobile.Name = "lblProcessoMobile"
        Me.lblProcessoMobile.Size = New System.Drawing.Size(110, 13)
        Me.lblProcessoMobile.TabIndex = 40
        Me.lblProcessoMobile.Text = "PROCESSO MOBILE"
        '
        'timIntegracaoMobile
        '
        Me.timIntegracaoMobile.Interval = 30000
        '
        'timFaturamentoAgrupado
        '
        Me.timFaturamentoAgrupado.Interval = 300000
        '
        'timCartaCobrancaAutomatica
        '
        Me.timCartaCobrancaAutomatica.Interval = 5000
        '
        'timProcessamentoCalculoImpostoPedidoApi
        '
        Me.timProcessamentoCalculoImpostoPedidoApi.Interval = 7000
        '
        'frm_Principal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(782, 590)
        Me.Controls.Add(Me.btnFaturamento)
        Me.Controls.Add(Me.lblProcessoMobile)
        Me.Controls.Add(Me.lbl_dt_auditoria)
        Me.Controls.Add(Me.lbl_processo)
        Me.Controls.Add(Me.ProgressBar)
        Me.Controls.Add(Me.st_Menu)
        Me.Controls.Add(Me.st_Produto)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.gb_Modulos)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.btn_Minimizar_ServerApp)
        Me.Controls.Add(Me.lbl_DtVersao)
        Me.Controls.Add(Me.lbl_Mensagens)
        Me.Controls.Add(Me.lbl_Versao)
        Me.Controls.Add(Me.txt_NrLicencas)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txt_Diretorio)
        Me.Controls.Add(Me.txt_DtExpiracao)
        Me.Controls.Add(Me.btn_Fechar)
        Me.Controls.Add(Me.txt_Empresa)
        Me.Controls.Add(Me.txt_Database)
        Me.Controls.Add(Me.btn_Licenca)
        Me.Controls.Add(Me.txt_Servidor)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btn_Conexao)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txt_NrConexoes)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frm_Principal"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Servidor de Aplicação."
        CType(Me.ErrorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.popup_TryIcon.ResumeLayout(False)
        Me.gb_Modulos.ResumeLayout(False)
        Me.gb_Modulos.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
