<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmConfirming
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmConfirming))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Tb_TpDoc = New System.Windows.Forms.TextBox()
        Me.lb_TpDoc = New System.Windows.Forms.Label()
        Me.Cb_Especial = New System.Windows.Forms.CheckBox()
        Me.Desc_Forn_2 = New System.Windows.Forms.Label()
        Me.Desc_Forn_1 = New System.Windows.Forms.Label()
        Me.Bt_Lista_Forn_2 = New System.Windows.Forms.Button()
        Me.Tb_Forn_2 = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Bt_Lista_Forn_1 = New System.Windows.Forms.Button()
        Me.Tb_Forn_1 = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lb_UltData = New System.Windows.Forms.Label()
        Me.lb_PrData = New System.Windows.Forms.Label()
        Me.dtp_UltData = New System.Windows.Forms.DateTimePicker()
        Me.dtp_PrData = New System.Windows.Forms.DateTimePicker()
        Me.bt_cancelar = New System.Windows.Forms.Button()
        Me.Bt_sair = New System.Windows.Forms.Button()
        Me.Bt_Conf = New System.Windows.Forms.Button()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Bt_Folder = New System.Windows.Forms.Button()
        Me.BtGerar = New System.Windows.Forms.Button()
        Me.btCancGerar = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GridBancos = New Syncfusion.Windows.Forms.Grid.Grouping.GridGroupingControl()
        Me.lb_Pasta = New System.Windows.Forms.Label()
        Me.Tb_Folder = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.GridBancos, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Tb_TpDoc)
        Me.GroupBox1.Controls.Add(Me.lb_TpDoc)
        Me.GroupBox1.Controls.Add(Me.Cb_Especial)
        Me.GroupBox1.Controls.Add(Me.Desc_Forn_2)
        Me.GroupBox1.Controls.Add(Me.Desc_Forn_1)
        Me.GroupBox1.Controls.Add(Me.Bt_Lista_Forn_2)
        Me.GroupBox1.Controls.Add(Me.Tb_Forn_2)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Bt_Lista_Forn_1)
        Me.GroupBox1.Controls.Add(Me.Tb_Forn_1)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.lb_UltData)
        Me.GroupBox1.Controls.Add(Me.lb_PrData)
        Me.GroupBox1.Controls.Add(Me.dtp_UltData)
        Me.GroupBox1.Controls.Add(Me.dtp_PrData)
        Me.GroupBox1.Location = New System.Drawing.Point(5, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(598, 221)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'Tb_TpDoc
        '
        Me.Tb_TpDoc.Location = New System.Drawing.Point(95, 194)
        Me.Tb_TpDoc.MaxLength = 3
        Me.Tb_TpDoc.Name = "Tb_TpDoc"
        Me.Tb_TpDoc.Size = New System.Drawing.Size(64, 20)
        Me.Tb_TpDoc.TabIndex = 782
        Me.ToolTip1.SetToolTip(Me.Tb_TpDoc, "Tipo de Documento.")
        '
        'lb_TpDoc
        '
        Me.lb_TpDoc.Location = New System.Drawing.Point(10, 194)
        Me.lb_TpDoc.Name = "lb_TpDoc"
        Me.lb_TpDoc.Size = New System.Drawing.Size(63, 20)
        Me.lb_TpDoc.TabIndex = 781
        Me.lb_TpDoc.Text = "Tipo Doc."
        '
        'Cb_Especial
        '
        Me.Cb_Especial.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Cb_Especial.Location = New System.Drawing.Point(10, 160)
        Me.Cb_Especial.MaximumSize = New System.Drawing.Size(200, 21)
        Me.Cb_Especial.Name = "Cb_Especial"
        Me.Cb_Especial.Size = New System.Drawing.Size(149, 18)
        Me.Cb_Especial.TabIndex = 780
        Me.Cb_Especial.Text = "Documentos já Enviados"
        Me.Cb_Especial.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.ToolTip1.SetToolTip(Me.Cb_Especial, "Documentos já Enviados.")
        Me.Cb_Especial.UseVisualStyleBackColor = True
        '
        'Desc_Forn_2
        '
        Me.Desc_Forn_2.Location = New System.Drawing.Point(257, 120)
        Me.Desc_Forn_2.Name = "Desc_Forn_2"
        Me.Desc_Forn_2.Size = New System.Drawing.Size(300, 20)
        Me.Desc_Forn_2.TabIndex = 779
        Me.Desc_Forn_2.Text = "Desc_Forn_2"
        Me.Desc_Forn_2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Desc_Forn_1
        '
        Me.Desc_Forn_1.Location = New System.Drawing.Point(257, 90)
        Me.Desc_Forn_1.Name = "Desc_Forn_1"
        Me.Desc_Forn_1.Size = New System.Drawing.Size(300, 20)
        Me.Desc_Forn_1.TabIndex = 778
        Me.Desc_Forn_1.Text = "Desc_Forn_1"
        Me.Desc_Forn_1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Bt_Lista_Forn_2
        '
        Me.Bt_Lista_Forn_2.CausesValidation = False
        Me.Bt_Lista_Forn_2.Location = New System.Drawing.Point(212, 120)
        Me.Bt_Lista_Forn_2.Name = "Bt_Lista_Forn_2"
        Me.Bt_Lista_Forn_2.Size = New System.Drawing.Size(21, 21)
        Me.Bt_Lista_Forn_2.TabIndex = 777
        Me.Bt_Lista_Forn_2.TabStop = False
        Me.Bt_Lista_Forn_2.Text = "..."
        Me.Bt_Lista_Forn_2.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.ToolTip1.SetToolTip(Me.Bt_Lista_Forn_2, "Lista de Fornecedores.")
        Me.Bt_Lista_Forn_2.UseVisualStyleBackColor = True
        '
        'Tb_Forn_2
        '
        Me.Tb_Forn_2.Location = New System.Drawing.Point(95, 120)
        Me.Tb_Forn_2.MaxLength = 15
        Me.Tb_Forn_2.Name = "Tb_Forn_2"
        Me.Tb_Forn_2.Size = New System.Drawing.Size(116, 20)
        Me.Tb_Forn_2.TabIndex = 776
        Me.ToolTip1.SetToolTip(Me.Tb_Forn_2, "Código Fornecedor Final.")
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(10, 120)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(63, 20)
        Me.Label2.TabIndex = 775
        Me.Label2.Text = "Ult. Fornec."
        '
        'Bt_Lista_Forn_1
        '
        Me.Bt_Lista_Forn_1.CausesValidation = False
        Me.Bt_Lista_Forn_1.Location = New System.Drawing.Point(212, 90)
        Me.Bt_Lista_Forn_1.Name = "Bt_Lista_Forn_1"
        Me.Bt_Lista_Forn_1.Size = New System.Drawing.Size(21, 21)
        Me.Bt_Lista_Forn_1.TabIndex = 774
        Me.Bt_Lista_Forn_1.TabStop = False
        Me.Bt_Lista_Forn_1.Text = "..."
        Me.Bt_Lista_Forn_1.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.ToolTip1.SetToolTip(Me.Bt_Lista_Forn_1, "Lista de Fornecedores.")
        Me.Bt_Lista_Forn_1.UseVisualStyleBackColor = True
        '
        'Tb_Forn_1
        '
        Me.Tb_Forn_1.Location = New System.Drawing.Point(95, 90)
        Me.Tb_Forn_1.MaxLength = 15
        Me.Tb_Forn_1.Name = "Tb_Forn_1"
        Me.Tb_Forn_1.Size = New System.Drawing.Size(116, 20)
        Me.Tb_Forn_1.TabIndex = 772
        Me.ToolTip1.SetToolTip(Me.Tb_Forn_1, "Código Fornecedor Inicial.")
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(10, 90)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(63, 20)
        Me.Label1.TabIndex = 773
        Me.Label1.Text = "1º Fornec."
        '
        'lb_UltData
        '
        Me.lb_UltData.Location = New System.Drawing.Point(10, 50)
        Me.lb_UltData.Name = "lb_UltData"
        Me.lb_UltData.Size = New System.Drawing.Size(69, 20)
        Me.lb_UltData.TabIndex = 747
        Me.lb_UltData.Text = "Data Final"
        '
        'lb_PrData
        '
        Me.lb_PrData.Location = New System.Drawing.Point(10, 20)
        Me.lb_PrData.Name = "lb_PrData"
        Me.lb_PrData.Size = New System.Drawing.Size(69, 20)
        Me.lb_PrData.TabIndex = 746
        Me.lb_PrData.Text = "Data Inicial"
        '
        'dtp_UltData
        '
        Me.dtp_UltData.Checked = False
        Me.dtp_UltData.CustomFormat = "dd-MM-yyyy"
        Me.dtp_UltData.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_UltData.Location = New System.Drawing.Point(95, 50)
        Me.dtp_UltData.MinDate = New Date(1900, 1, 1, 0, 0, 0, 0)
        Me.dtp_UltData.Name = "dtp_UltData"
        Me.dtp_UltData.Size = New System.Drawing.Size(100, 20)
        Me.dtp_UltData.TabIndex = 745
        Me.ToolTip1.SetToolTip(Me.dtp_UltData, "Data Final.")
        '
        'dtp_PrData
        '
        Me.dtp_PrData.Checked = False
        Me.dtp_PrData.CustomFormat = "dd-MM-yyyy"
        Me.dtp_PrData.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_PrData.Location = New System.Drawing.Point(95, 20)
        Me.dtp_PrData.MinDate = New Date(1900, 1, 1, 0, 0, 0, 0)
        Me.dtp_PrData.Name = "dtp_PrData"
        Me.dtp_PrData.Size = New System.Drawing.Size(100, 20)
        Me.dtp_PrData.TabIndex = 744
        Me.ToolTip1.SetToolTip(Me.dtp_PrData, "Data Inicial.")
        '
        'bt_cancelar
        '
        Me.bt_cancelar.Location = New System.Drawing.Point(89, 233)
        Me.bt_cancelar.Name = "bt_cancelar"
        Me.bt_cancelar.Size = New System.Drawing.Size(75, 23)
        Me.bt_cancelar.TabIndex = 791
        Me.bt_cancelar.Text = "Ca&ncelar"
        Me.ToolTip1.SetToolTip(Me.bt_cancelar, "Cancelar.")
        Me.bt_cancelar.UseVisualStyleBackColor = True
        '
        'Bt_sair
        '
        Me.Bt_sair.CausesValidation = False
        Me.Bt_sair.Location = New System.Drawing.Point(528, 233)
        Me.Bt_sair.Name = "Bt_sair"
        Me.Bt_sair.Size = New System.Drawing.Size(75, 23)
        Me.Bt_sair.TabIndex = 792
        Me.Bt_sair.Text = "&Sair"
        Me.ToolTip1.SetToolTip(Me.Bt_sair, "Abandonar.")
        Me.Bt_sair.UseVisualStyleBackColor = True
        '
        'Bt_Conf
        '
        Me.Bt_Conf.Location = New System.Drawing.Point(4, 233)
        Me.Bt_Conf.Name = "Bt_Conf"
        Me.Bt_Conf.Size = New System.Drawing.Size(75, 23)
        Me.Bt_Conf.TabIndex = 790
        Me.Bt_Conf.Text = "&Confirmar"
        Me.ToolTip1.SetToolTip(Me.Bt_Conf, "Confirmar.")
        Me.Bt_Conf.UseVisualStyleBackColor = True
        '
        'Bt_Folder
        '
        Me.Bt_Folder.CausesValidation = False
        Me.Bt_Folder.Location = New System.Drawing.Point(558, 187)
        Me.Bt_Folder.Name = "Bt_Folder"
        Me.Bt_Folder.Size = New System.Drawing.Size(21, 21)
        Me.Bt_Folder.TabIndex = 787
        Me.Bt_Folder.TabStop = False
        Me.Bt_Folder.Text = "..."
        Me.Bt_Folder.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.ToolTip1.SetToolTip(Me.Bt_Folder, "Seleção de pasta.")
        Me.Bt_Folder.UseVisualStyleBackColor = True
        '
        'BtGerar
        '
        Me.BtGerar.Location = New System.Drawing.Point(0, 228)
        Me.BtGerar.Name = "BtGerar"
        Me.BtGerar.Size = New System.Drawing.Size(75, 23)
        Me.BtGerar.TabIndex = 791
        Me.BtGerar.Text = "&Gerar"
        Me.ToolTip1.SetToolTip(Me.BtGerar, "Geração.")
        Me.BtGerar.UseVisualStyleBackColor = True
        '
        'btCancGerar
        '
        Me.btCancGerar.Location = New System.Drawing.Point(84, 228)
        Me.btCancGerar.Name = "btCancGerar"
        Me.btCancGerar.Size = New System.Drawing.Size(75, 23)
        Me.btCancGerar.TabIndex = 792
        Me.btCancGerar.Text = "Ca&ncelar"
        Me.ToolTip1.SetToolTip(Me.btCancGerar, "Cancelar.")
        Me.btCancGerar.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.GridBancos)
        Me.GroupBox2.Controls.Add(Me.btCancGerar)
        Me.GroupBox2.Controls.Add(Me.BtGerar)
        Me.GroupBox2.Controls.Add(Me.lb_Pasta)
        Me.GroupBox2.Controls.Add(Me.Bt_Folder)
        Me.GroupBox2.Controls.Add(Me.Tb_Folder)
        Me.GroupBox2.Location = New System.Drawing.Point(5, 262)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(597, 257)
        Me.GroupBox2.TabIndex = 793
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Visible = False
        '
        'GridBancos
        '
        Me.GridBancos.AlphaBlendSelectionColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(215, Byte), Integer))
        Me.GridBancos.BackColor = System.Drawing.SystemColors.Control
        Me.GridBancos.Location = New System.Drawing.Point(16, 22)
        Me.GridBancos.Name = "GridBancos"
        Me.GridBancos.ShowCurrentCellBorderBehavior = Syncfusion.Windows.Forms.Grid.GridShowCurrentCellBorder.GrayWhenLostFocus
        Me.GridBancos.Size = New System.Drawing.Size(563, 144)
        Me.GridBancos.TabIndex = 793
        Me.GridBancos.Text = "GridGroupingControl1"
        Me.GridBancos.UseRightToLeftCompatibleTextBox = True
        Me.GridBancos.VersionInfo = "16.4460.0.42"
        '
        'lb_Pasta
        '
        Me.lb_Pasta.Location = New System.Drawing.Point(15, 186)
        Me.lb_Pasta.Name = "lb_Pasta"
        Me.lb_Pasta.Size = New System.Drawing.Size(69, 20)
        Me.lb_Pasta.TabIndex = 788
        Me.lb_Pasta.Text = "Pasta"
        '
        'Tb_Folder
        '
        Me.Tb_Folder.Enabled = False
        Me.Tb_Folder.Location = New System.Drawing.Point(100, 187)
        Me.Tb_Folder.MaxLength = 0
        Me.Tb_Folder.Name = "Tb_Folder"
        Me.Tb_Folder.Size = New System.Drawing.Size(455, 20)
        Me.Tb_Folder.TabIndex = 786
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(476, 26)
        Me.Label3.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(103, 14)
        Me.Label3.TabIndex = 836
        Me.Label3.Text = "Pasta"
        '
        'FrmConfirming
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(612, 531)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.bt_cancelar)
        Me.Controls.Add(Me.Bt_sair)
        Me.Controls.Add(Me.Bt_Conf)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FrmConfirming"
        Me.Text = "Geração Confirming"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.GridBancos, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Tb_TpDoc As System.Windows.Forms.TextBox
    Friend WithEvents lb_TpDoc As System.Windows.Forms.Label
    Friend WithEvents Cb_Especial As System.Windows.Forms.CheckBox
    Friend WithEvents Desc_Forn_2 As System.Windows.Forms.Label
    Friend WithEvents Desc_Forn_1 As System.Windows.Forms.Label
    Friend WithEvents Bt_Lista_Forn_2 As System.Windows.Forms.Button
    Friend WithEvents Tb_Forn_2 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Bt_Lista_Forn_1 As System.Windows.Forms.Button
    Friend WithEvents Tb_Forn_1 As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lb_UltData As System.Windows.Forms.Label
    Friend WithEvents lb_PrData As System.Windows.Forms.Label
    Friend WithEvents dtp_UltData As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtp_PrData As System.Windows.Forms.DateTimePicker
    Friend WithEvents bt_cancelar As System.Windows.Forms.Button
    Friend WithEvents Bt_sair As System.Windows.Forms.Button
    Friend WithEvents Bt_Conf As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btCancGerar As System.Windows.Forms.Button
    Friend WithEvents BtGerar As System.Windows.Forms.Button
    Friend WithEvents lb_Pasta As System.Windows.Forms.Label
    Friend WithEvents Bt_Folder As System.Windows.Forms.Button
    Friend WithEvents Tb_Folder As System.Windows.Forms.TextBox
    Friend WithEvents GridBancos As Syncfusion.Windows.Forms.Grid.Grouping.GridGroupingControl
    Friend WithEvents Label3 As System.Windows.Forms.Label
End Class
