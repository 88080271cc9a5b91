<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_Licenciamento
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.X_Juridica = New System.Windows.Forms.RadioButton()
        Me.X_Fisica = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txt_NrCNPJ = New System.Windows.Forms.TextBox()
        Me.btn_Licenciar = New System.Windows.Forms.Button()
        Me.btn_Cancelar = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'X_Juridica
        '
        Me.X_Juridica.AutoSize = True
        Me.X_Juridica.Checked = True
        Me.X_Juridica.Location = New System.Drawing.Point(20, 16)
        Me.X_Juridica.Name = "X_Juridica"
        Me.X_Juridica.TabIndex = 0
        Me.X_Juridica.TabStop = True
        Me.X_Juridica.Text = "Pessoa &Jurídica"
        '
        'X_Fisica
        '
        Me.X_Fisica.AutoSize = True
        Me.X_Fisica.Location = New System.Drawing.Point(160, 16)
        Me.X_Fisica.Name = "X_Fisica"
        Me.X_Fisica.TabIndex = 1
        Me.X_Fisica.Text = "Pessoa &Física"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(17, 50)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "CNPJ/CPF :"
        '
        'txt_NrCNPJ
        '
        Me.txt_NrCNPJ.Location = New System.Drawing.Point(100, 47)
        Me.txt_NrCNPJ.MaxLength = 14
        Me.txt_NrCNPJ.Name = "txt_NrCNPJ"
        Me.txt_NrCNPJ.Size = New System.Drawing.Size(160, 21)
        Me.txt_NrCNPJ.TabIndex = 2
        '
        'btn_Licenciar
        '
        Me.btn_Licenciar.Location = New System.Drawing.Point(100, 84)
        Me.btn_Licenciar.Name = "btn_Licenciar"
        Me.btn_Licenciar.Size = New System.Drawing.Size(75, 23)
        Me.btn_Licenciar.TabIndex = 3
        Me.btn_Licenciar.Text = "&LICENCIAR"
        Me.btn_Licenciar.UseVisualStyleBackColor = True
        '
        'btn_Cancelar
        '
        Me.btn_Cancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btn_Cancelar.Location = New System.Drawing.Point(185, 84)
        Me.btn_Cancelar.Name = "btn_Cancelar"
        Me.btn_Cancelar.Size = New System.Drawing.Size(75, 23)
        Me.btn_Cancelar.TabIndex = 4
        Me.btn_Cancelar.Text = "&CANCELAR"
        Me.btn_Cancelar.UseVisualStyleBackColor = True
        '
        'frm_Licenciamento
        '
        Me.AcceptButton = Me.btn_Licenciar
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btn_Cancelar
        Me.ClientSize = New System.Drawing.Size(290, 122)
        Me.Controls.Add(Me.btn_Cancelar)
        Me.Controls.Add(Me.btn_Licenciar)
        Me.Controls.Add(Me.txt_NrCNPJ)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.X_Fisica)
        Me.Controls.Add(Me.X_Juridica)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frm_Licenciamento"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Licenciamento"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents X_Juridica As System.Windows.Forms.RadioButton
    Friend WithEvents X_Fisica As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txt_NrCNPJ As System.Windows.Forms.TextBox
    Friend WithEvents btn_Licenciar As System.Windows.Forms.Button
    Friend WithEvents btn_Cancelar As System.Windows.Forms.Button
End Class
