<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_Login_Configuracao
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_Login_Configuracao))
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txt_Conexao = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txt_IP = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txt_Database = New System.Windows.Forms.TextBox()
        Me.cmd_Gravar = New System.Windows.Forms.Button()
        Me.cmd_Cancelar = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txt_Senha = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txt_Usuario = New System.Windows.Forms.TextBox()
        Me.btn_Testar = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(50, 35)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(91, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Nome Conexão"
        '
        'txt_Conexao
        '
        Me.txt_Conexao.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_Conexao.Location = New System.Drawing.Point(155, 31)
        Me.txt_Conexao.Name = "txt_Conexao"
        Me.txt_Conexao.Size = New System.Drawing.Size(250, 21)
        Me.txt_Conexao.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(70, 59)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(71, 13)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "IP Conexão"
        '
        'txt_IP
        '
        Me.txt_IP.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_IP.Location = New System.Drawing.Point(155, 55)
        Me.txt_IP.Name = "txt_IP"
        Me.txt_IP.Size = New System.Drawing.Size(250, 21)
        Me.txt_IP.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(10, 83)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(131, 13)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Nome Banco de Dados"
        '
        'txt_Database
        '
        Me.txt_Database.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_Database.Location = New System.Drawing.Point(155, 79)
        Me.txt_Database.Name = "txt_Database"
        Me.txt_Database.Size = New System.Drawing.Size(250, 21)
        Me.txt_Database.TabIndex = 2
        Me.txt_Database.Text = "nGestao"
        '
        'cmd_Gravar
        '
        Me.cmd_Gravar.Location = New System.Drawing.Point(249, 192)
        Me.cmd_Gravar.Name = "cmd_Gravar"
        Me.cmd_Gravar.Size = New System.Drawing.Size(75, 23)
        Me.cmd_Gravar.TabIndex = 3
        Me.cmd_Gravar.Text = "&Gravar"
        Me.cmd_Gravar.UseVisualStyleBackColor = True
        '
        'cmd_Cancelar
        '
        Me.cmd_Cancelar.Location = New System.Drawing.Point(330, 192)
        Me.cmd_Cancelar.Name = "cmd_Cancelar"
        Me.cmd_Cancelar.Size = New System.Drawing.Size(75, 23)
        Me.cmd_Cancelar.TabIndex = 4
        Me.cmd_Cancelar.Text = "&Cancelar"
        Me.cmd_Cancelar.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(24, 131)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(117, 13)
        Me.Label4.TabIndex = 16
        Me.Label4.Text = "Senha Banco Dados"
        '
        'txt_Senha
        '
        Me.txt_Senha.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_Senha.Location = New System.Drawing.Point(155, 127)
        Me.txt_Senha.Name = "txt_Senha"
        Me.txt_Senha.Size = New System.Drawing.Size(143, 21)
        Me.txt_Senha.TabIndex = 14
        Me.txt_Senha.Text = "SENHA_PADRAO"
        Me.txt_Senha.UseSystemPasswordChar = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(16, 107)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(125, 13)
        Me.Label5.TabIndex = 15
        Me.Label5.Text = "Usuário Banco Dados"
        '
        'txt_Usuario
        '
        Me.txt_Usuario.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_Usuario.Location = New System.Drawing.Point(155, 103)
        Me.txt_Usuario.Name = "txt_Usuario"
        Me.txt_Usuario.Size = New System.Drawing.Size(143, 21)
        Me.txt_Usuario.TabIndex = 13
        Me.txt_Usuario.Text = "sa"
        '
        'btn_Testar
        '
        Me.btn_Testar.Location = New System.Drawing.Point(155, 151)
        Me.btn_Testar.Name = "btn_Testar"
        Me.btn_Testar.Size = New System.Drawing.Size(98, 23)
        Me.btn_Testar.TabIndex = 20
        Me.btn_Testar.Text = "&Testar Conexão"
        Me.btn_Testar.UseVisualStyleBackColor = True
        '
        'frm_Login_Configuracao
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(408, 221)
        Me.Controls.Add(Me.btn_Testar)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txt_Senha)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txt_Usuario)
        Me.Controls.Add(Me.cmd_Cancelar)
        Me.Controls.Add(Me.cmd_Gravar)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txt_Database)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txt_IP)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txt_Conexao)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frm_Login_Configuracao"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configuração de Conexões"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txt_Conexao As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txt_IP As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txt_Database As System.Windows.Forms.TextBox
    Friend WithEvents cmd_Gravar As System.Windows.Forms.Button
    Friend WithEvents cmd_Cancelar As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txt_Senha As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txt_Usuario As System.Windows.Forms.TextBox
    Friend WithEvents btn_Testar As System.Windows.Forms.Button
End Class
