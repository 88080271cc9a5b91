<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFaturamentoAgrupado
    Inherits System.Windows.Forms.Form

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

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.btnCancelar = New System.Windows.Forms.Button()
        Me.btnGravar = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtCodigoSerieNota = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtSerieCertificado = New System.Windows.Forms.TextBox()
        Me.btnSerieCertificado = New System.Windows.Forms.Button()
        Me.btnPesquisarSerieNota = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblSerieNotaFiscal = New System.Windows.Forms.Label()
        Me.dgvNotas = New System.Windows.Forms.DataGridView()
        Me.colCodigoLancamento = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDataCadastro = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNomeCliente = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNumeroDocumento = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colValor = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colChaveAcesso = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colStatusRetornoNfe = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.gcNotas = New System.Windows.Forms.GroupBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        CType(Me.dgvNotas, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gcNotas.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnCancelar
        '
        Me.btnCancelar.Location = New System.Drawing.Point(214, 65)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(75, 23)
        Me.btnCancelar.TabIndex = 7
        Me.btnCancelar.Text = "&CANCELAR"
        Me.btnCancelar.UseVisualStyleBackColor = True
        '
        'btnGravar
        '
        Me.btnGravar.Location = New System.Drawing.Point(133, 65)
        Me.btnGravar.Name = "btnGravar"
        Me.btnGravar.Size = New System.Drawing.Size(75, 23)
        Me.btnGravar.TabIndex = 6
        Me.btnGravar.Text = "&OK"
        Me.btnGravar.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(14, 42)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(99, 13)
        Me.Label7.TabIndex = 3
        Me.Label7.Text = "Série Nota Fiscal"
        '
        'txtCodigoSerieNota
        '
        Me.txtCodigoSerieNota.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCodigoSerieNota.Location = New System.Drawing.Point(133, 37)
        Me.txtCodigoSerieNota.MaxLength = 100
        Me.txtCodigoSerieNota.Name = "txtCodigoSerieNota"
        Me.txtCodigoSerieNota.Size = New System.Drawing.Size(55, 21)
        Me.txtCodigoSerieNota.TabIndex = 4
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(13, 18)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(100, 13)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Série Certificado"
        '
        'txtSerieCertificado
        '
        Me.txtSerieCertificado.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSerieCertificado.Location = New System.Drawing.Point(133, 14)
        Me.txtSerieCertificado.MaxLength = 200
        Me.txtSerieCertificado.Name = "txtSerieCertificado"
        Me.txtSerieCertificado.Size = New System.Drawing.Size(300, 21)
        Me.txtSerieCertificado.TabIndex = 1
        '
        'btnSerieCertificado
        '
        Me.btnSerieCertificado.Font = New System.Drawing.Font("Tahoma", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSerieCertificado.Location = New System.Drawing.Point(434, 13)
        Me.btnSerieCertificado.Name = "btnSerieCertificado"
        Me.btnSerieCertificado.Size = New System.Drawing.Size(25, 23)
        Me.btnSerieCertificado.TabIndex = 2
        Me.btnSerieCertificado.TabStop = False
        Me.btnSerieCertificado.Text = "..."
        Me.btnSerieCertificado.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSerieCertificado.UseVisualStyleBackColor = True
        '
        'btnPesquisarSerieNota
        '
        Me.btnPesquisarSerieNota.Font = New System.Drawing.Font("Tahoma", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPesquisarSerieNota.Location = New System.Drawing.Point(189, 36)
        Me.btnPesquisarSerieNota.Name = "btnPesquisarSerieNota"
        Me.btnPesquisarSerieNota.Size = New System.Drawing.Size(25, 23)
        Me.btnPesquisarSerieNota.TabIndex = 5
        Me.btnPesquisarSerieNota.TabStop = False
        Me.btnPesquisarSerieNota.Text = "..."
        Me.btnPesquisarSerieNota.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnPesquisarSerieNota.UseVisualStyleBackColor = True
        '
        'lblSerieNotaFiscal
        '
        Me.lblSerieNotaFiscal.AutoSize = True
        Me.lblSerieNotaFiscal.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSerieNotaFiscal.Location = New System.Drawing.Point(217, 42)
        Me.lblSerieNotaFiscal.Name = "lblSerieNotaFiscal"
        Me.lblSerieNotaFiscal.Size = New System.Drawing.Size(39, 13)
        Me.lblSerieNotaFiscal.TabIndex = 8
        Me.lblSerieNotaFiscal.Text = "SÉRIE"
        '
        'dgvNotas
        '
        Me.dgvNotas.AllowUserToAddRows = False
        Me.dgvNotas.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.WhiteSmoke
        Me.dgvNotas.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvNotas.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvNotas.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colCodigoLancamento, Me.colDataCadastro, Me.colNomeCliente, Me.colStatus, Me.colNumeroDocumento, Me.colValor, Me.colChaveAcesso, Me.colStatusRetornoNfe})
        Me.dgvNotas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvNotas.Location = New System.Drawing.Point(3, 16)
        Me.dgvNotas.Name = "dgvNotas"
        Me.dgvNotas.ReadOnly = True
        Me.dgvNotas.RowHeadersWidth = 5
        Me.dgvNotas.Size = New System.Drawing.Size(1197, 587)
        Me.dgvNotas.TabIndex = 9
        '
        'colCodigoLancamento
        '
        DataGridViewCellStyle2.Format = "d"
        DataGridViewCellStyle2.NullValue = Nothing
        Me.colCodigoLancamento.DefaultCellStyle = DataGridViewCellStyle2
        Me.colCodigoLancamento.HeaderText = "Cod. Lançamento"
        Me.colCodigoLancamento.Name = "colCodigoLancamento"
        Me.colCodigoLancamento.ReadOnly = True
        Me.colCodigoLancamento.Width = 115
        '
        'colDataCadastro
        '
        Me.colDataCadastro.HeaderText = "Data Cadastro"
        Me.colDataCadastro.Name = "colDataCadastro"
        Me.colDataCadastro.ReadOnly = True
        Me.colDataCadastro.Width = 120
        '
        'colNomeCliente
        '
        Me.colNomeCliente.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colNomeCliente.HeaderText = "Cliente"
        Me.colNomeCliente.Name = "colNomeCliente"
        Me.colNomeCliente.ReadOnly = True
        '
        'colStatus
        '
        Me.colStatus.HeaderText = "Status"
        Me.colStatus.Name = "colStatus"
        Me.colStatus.ReadOnly = True
        Me.colStatus.Width = 60
        '
        'colNumeroDocumento
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colNumeroDocumento.DefaultCellStyle = DataGridViewCellStyle3
        Me.colNumeroDocumento.HeaderText = "Documento"
        Me.colNumeroDocumento.Name = "colNumeroDocumento"
        Me.colNumeroDocumento.ReadOnly = True
        Me.colNumeroDocumento.Width = 67
        '
        'colValor
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle4.Format = "c2"
        Me.colValor.DefaultCellStyle = DataGridViewCellStyle4
        Me.colValor.HeaderText = "Valor"
        Me.colValor.Name = "colValor"
        Me.colValor.ReadOnly = True
        Me.colValor.Width = 70
        '
        'colChaveAcesso
        '
        Me.colChaveAcesso.HeaderText = "Chave da Nota"
        Me.colChaveAcesso.Name = "colChaveAcesso"
        Me.colChaveAcesso.ReadOnly = True
        Me.colChaveAcesso.Width = 275
        '
        'colStatusRetornoNfe
        '
        Me.colStatusRetornoNfe.HeaderText = "Status Nfe"
        Me.colStatusRetornoNfe.Name = "colStatusRetornoNfe"
        Me.colStatusRetornoNfe.ReadOnly = True
        Me.colStatusRetornoNfe.Width = 170
        '
        'gcNotas
        '
        Me.gcNotas.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gcNotas.Controls.Add(Me.dgvNotas)
        Me.gcNotas.Location = New System.Drawing.Point(11, 94)
        Me.gcNotas.Name = "gcNotas"
        Me.gcNotas.Size = New System.Drawing.Size(1203, 606)
        Me.gcNotas.TabIndex = 10
        Me.gcNotas.TabStop = False
        Me.gcNotas.Text = "Notas do Dia"
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.Location = New System.Drawing.Point(1058, 65)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 11
        Me.Button1.Text = "&Faturar"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button2.Location = New System.Drawing.Point(1139, 65)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 12
        Me.Button2.Text = "&Atualizar"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'frmFaturamentoAgrupado
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1225, 712)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.gcNotas)
        Me.Controls.Add(Me.lblSerieNotaFiscal)
        Me.Controls.Add(Me.btnPesquisarSerieNota)
        Me.Controls.Add(Me.btnSerieCertificado)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.txtCodigoSerieNota)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.btnGravar)
        Me.Controls.Add(Me.txtSerieCertificado)
        Me.KeyPreview = True
        Me.MinimumSize = New System.Drawing.Size(492, 146)
        Me.Name = "frmFaturamentoAgrupado"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configuração de Faturamento Agrupado"
        CType(Me.dgvNotas, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gcNotas.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnCancelar As System.Windows.Forms.Button
    Friend WithEvents btnGravar As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtCodigoSerieNota As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtSerieCertificado As System.Windows.Forms.TextBox
    Friend WithEvents btnSerieCertificado As System.Windows.Forms.Button
    Friend WithEvents btnPesquisarSerieNota As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lblSerieNotaFiscal As System.Windows.Forms.Label
    Friend WithEvents dgvNotas As System.Windows.Forms.DataGridView
    Friend WithEvents gcNotas As System.Windows.Forms.GroupBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents colCodigoLancamento As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDataCadastro As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colNomeCliente As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colStatus As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colNumeroDocumento As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colValor As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colChaveAcesso As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colStatusRetornoNfe As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
