<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Config
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GConfig = New System.Windows.Forms.GroupBox()
        Me.ckScript = New System.Windows.Forms.CheckBox()
        Me.BtnSalva = New System.Windows.Forms.Button()
        Me.BtnTest = New System.Windows.Forms.Button()
        Me.lblPorta = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ConfigPorta = New System.Windows.Forms.NumericUpDown()
        Me.ConfigIP = New System.Windows.Forms.TextBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.ckEnergy = New System.Windows.Forms.CheckBox()
        Me.GConfig.SuspendLayout()
        CType(Me.ConfigPorta, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GConfig
        '
        Me.GConfig.Controls.Add(Me.ckEnergy)
        Me.GConfig.Controls.Add(Me.ckScript)
        Me.GConfig.Controls.Add(Me.BtnSalva)
        Me.GConfig.Controls.Add(Me.BtnTest)
        Me.GConfig.Controls.Add(Me.lblPorta)
        Me.GConfig.Controls.Add(Me.Label1)
        Me.GConfig.Controls.Add(Me.ConfigPorta)
        Me.GConfig.Controls.Add(Me.ConfigIP)
        Me.GConfig.Location = New System.Drawing.Point(211, 12)
        Me.GConfig.Name = "GConfig"
        Me.GConfig.Size = New System.Drawing.Size(234, 227)
        Me.GConfig.TabIndex = 0
        Me.GConfig.TabStop = False
        Me.GConfig.Text = "Configurazione"
        '
        'ckScript
        '
        Me.ckScript.AutoSize = True
        Me.ckScript.Checked = True
        Me.ckScript.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ckScript.Location = New System.Drawing.Point(34, 129)
        Me.ckScript.Name = "ckScript"
        Me.ckScript.Size = New System.Drawing.Size(127, 17)
        Me.ckScript.TabIndex = 6
        Me.ckScript.Text = "Applica criteri di Audit"
        Me.ckScript.UseVisualStyleBackColor = True
        '
        'BtnSalva
        '
        Me.BtnSalva.Location = New System.Drawing.Point(143, 189)
        Me.BtnSalva.Name = "BtnSalva"
        Me.BtnSalva.Size = New System.Drawing.Size(75, 23)
        Me.BtnSalva.TabIndex = 5
        Me.BtnSalva.Text = "Salva"
        Me.BtnSalva.UseVisualStyleBackColor = True
        '
        'BtnTest
        '
        Me.BtnTest.Location = New System.Drawing.Point(9, 189)
        Me.BtnTest.Name = "BtnTest"
        Me.BtnTest.Size = New System.Drawing.Size(75, 23)
        Me.BtnTest.TabIndex = 4
        Me.BtnTest.Text = "Test"
        Me.BtnTest.UseVisualStyleBackColor = True
        '
        'lblPorta
        '
        Me.lblPorta.AutoSize = True
        Me.lblPorta.Location = New System.Drawing.Point(31, 91)
        Me.lblPorta.Name = "lblPorta"
        Me.lblPorta.Size = New System.Drawing.Size(35, 13)
        Me.lblPorta.TabIndex = 3
        Me.lblPorta.Text = "Porta:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(31, 49)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(52, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "IP server:"
        '
        'ConfigPorta
        '
        Me.ConfigPorta.Location = New System.Drawing.Point(103, 89)
        Me.ConfigPorta.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.ConfigPorta.Name = "ConfigPorta"
        Me.ConfigPorta.Size = New System.Drawing.Size(86, 20)
        Me.ConfigPorta.TabIndex = 1
        Me.ConfigPorta.Value = New Decimal(New Integer() {22422, 0, 0, 0})
        '
        'ConfigIP
        '
        Me.ConfigIP.Location = New System.Drawing.Point(103, 49)
        Me.ConfigIP.Name = "ConfigIP"
        Me.ConfigIP.Size = New System.Drawing.Size(86, 20)
        Me.ConfigIP.TabIndex = 0
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.servizio_di_configurazione_configurazione_servizio_dedicato_alla_configurazione_del_vostro_impianto_effettuata_prima_della_spedi_jpg
        Me.PictureBox1.Location = New System.Drawing.Point(13, 13)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(192, 226)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 1
        Me.PictureBox1.TabStop = False
        '
        'ckEnergy
        '
        Me.ckEnergy.AutoSize = True
        Me.ckEnergy.Location = New System.Drawing.Point(34, 152)
        Me.ckEnergy.Name = "ckEnergy"
        Me.ckEnergy.Size = New System.Drawing.Size(90, 17)
        Me.ckEnergy.TabIndex = 7
        Me.ckEnergy.Text = "Abilita Energy"
        Me.ckEnergy.UseVisualStyleBackColor = True
        '
        'Config
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(457, 254)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.GConfig)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Config"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configurazione Blog RT"
        Me.GConfig.ResumeLayout(False)
        Me.GConfig.PerformLayout()
        CType(Me.ConfigPorta, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GConfig As System.Windows.Forms.GroupBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ConfigPorta As System.Windows.Forms.NumericUpDown
    Friend WithEvents ConfigIP As System.Windows.Forms.TextBox
    Friend WithEvents lblPorta As System.Windows.Forms.Label
    Friend WithEvents BtnTest As System.Windows.Forms.Button
    Friend WithEvents BtnSalva As System.Windows.Forms.Button
    Friend WithEvents ckScript As System.Windows.Forms.CheckBox
    Friend WithEvents ckEnergy As CheckBox
End Class
