<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRelLivros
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRelLivros))
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.btNovo = New System.Windows.Forms.ToolStripButton()
        Me.btImprimir = New System.Windows.Forms.ToolStripButton()
        Me.btFechar = New System.Windows.Forms.ToolStripButton()
        Me.GbRotas = New System.Windows.Forms.GroupBox()
        Me.cmbRotaFim = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbRotaInicio = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.gbOutros = New System.Windows.Forms.GroupBox()
        Me.ChkDestaivados = New System.Windows.Forms.CheckBox()
        Me.chkNaoLigados = New System.Windows.Forms.CheckBox()
        Me.chkCortados = New System.Windows.Forms.CheckBox()
        Me.ChkLeitAnt = New System.Windows.Forms.CheckBox()
        Me.chkDesligados = New System.Windows.Forms.CheckBox()
        Me.ToolStrip1.SuspendLayout()
        Me.GbRotas.SuspendLayout()
        Me.gbOutros.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btNovo, Me.btImprimir, Me.btFechar})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(388, 54)
        Me.ToolStrip1.TabIndex = 1
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'btNovo
        '
        Me.btNovo.Image = CType(resources.GetObject("btNovo.Image"), System.Drawing.Image)
        Me.btNovo.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btNovo.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btNovo.Name = "btNovo"
        Me.btNovo.Size = New System.Drawing.Size(40, 51)
        Me.btNovo.Text = "&Novo"
        Me.btNovo.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'btImprimir
        '
        Me.btImprimir.Image = CType(resources.GetObject("btImprimir.Image"), System.Drawing.Image)
        Me.btImprimir.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btImprimir.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btImprimir.Name = "btImprimir"
        Me.btImprimir.Size = New System.Drawing.Size(57, 51)
        Me.btImprimir.Text = "&Imprimir"
        Me.btImprimir.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'btFechar
        '
        Me.btFechar.Image = CType(resources.GetObject("btFechar.Image"), System.Drawing.Image)
        Me.btFechar.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btFechar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btFechar.Name = "btFechar"
        Me.btFechar.Size = New System.Drawing.Size(46, 51)
        Me.btFechar.Text = "&Fechar"
        Me.btFechar.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'GbRotas
        '
        Me.GbRotas.Controls.Add(Me.cmbRotaFim)
        Me.GbRotas.Controls.Add(Me.Label2)
        Me.GbRotas.Controls.Add(Me.cmbRotaInicio)
        Me.GbRotas.Controls.Add(Me.Label1)
        Me.GbRotas.Location = New System.Drawing.Point(12, 66)
        Me.GbRotas.Name = "GbRotas"
        Me.GbRotas.Size = New System.Drawing.Size(370, 66)
        Me.GbRotas.TabIndex = 2
        Me.GbRotas.TabStop = False
        Me.GbRotas.Text = "Rotas:"
        '
        'cmbRotaFim
        '
        Me.cmbRotaFim.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRotaFim.FormattingEnabled = True
        Me.cmbRotaFim.Location = New System.Drawing.Point(237, 27)
        Me.cmbRotaFim.Name = "cmbRotaFim"
        Me.cmbRotaFim.Size = New System.Drawing.Size(121, 23)
        Me.cmbRotaFim.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(201, 30)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(30, 15)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Fim:"
        '
        'cmbRotaInicio
        '
        Me.cmbRotaInicio.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRotaInicio.FormattingEnabled = True
        Me.cmbRotaInicio.Location = New System.Drawing.Point(61, 27)
        Me.cmbRotaInicio.Name = "cmbRotaInicio"
        Me.cmbRotaInicio.Size = New System.Drawing.Size(121, 23)
        Me.cmbRotaInicio.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(39, 15)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Inicio:"
        '
        'gbOutros
        '
        Me.gbOutros.Controls.Add(Me.ChkDestaivados)
        Me.gbOutros.Controls.Add(Me.chkNaoLigados)
        Me.gbOutros.Controls.Add(Me.chkCortados)
        Me.gbOutros.Controls.Add(Me.ChkLeitAnt)
        Me.gbOutros.Controls.Add(Me.chkDesligados)
        Me.gbOutros.Location = New System.Drawing.Point(12, 138)
        Me.gbOutros.Name = "gbOutros"
        Me.gbOutros.Size = New System.Drawing.Size(370, 100)
        Me.gbOutros.TabIndex = 3
        Me.gbOutros.TabStop = False
        Me.gbOutros.Text = "Outros:"
        '
        'ChkDestaivados
        '
        Me.ChkDestaivados.AutoSize = True
        Me.ChkDestaivados.Location = New System.Drawing.Point(204, 47)
        Me.ChkDestaivados.Name = "ChkDestaivados"
        Me.ChkDestaivados.Size = New System.Drawing.Size(89, 19)
        Me.ChkDestaivados.TabIndex = 4
        Me.ChkDestaivados.Text = "Desativados"
        Me.ChkDestaivados.UseVisualStyleBackColor = True
        '
        'chkNaoLigados
        '
        Me.chkNaoLigados.AutoSize = True
        Me.chkNaoLigados.Location = New System.Drawing.Point(204, 22)
        Me.chkNaoLigados.Name = "chkNaoLigados"
        Me.chkNaoLigados.Size = New System.Drawing.Size(92, 19)
        Me.chkNaoLigados.TabIndex = 3
        Me.chkNaoLigados.Text = "Não Ligados"
        Me.chkNaoLigados.UseVisualStyleBackColor = True
        '
        'chkCortados
        '
        Me.chkCortados.AutoSize = True
        Me.chkCortados.Location = New System.Drawing.Point(19, 47)
        Me.chkCortados.Name = "chkCortados"
        Me.chkCortados.Size = New System.Drawing.Size(74, 19)
        Me.chkCortados.TabIndex = 2
        Me.chkCortados.Text = "Cortados"
        Me.chkCortados.UseVisualStyleBackColor = True
        '
        'ChkLeitAnt
        '
        Me.ChkLeitAnt.AutoSize = True
        Me.ChkLeitAnt.Location = New System.Drawing.Point(19, 72)
        Me.ChkLeitAnt.Name = "ChkLeitAnt"
        Me.ChkLeitAnt.Size = New System.Drawing.Size(108, 19)
        Me.ChkLeitAnt.TabIndex = 1
        Me.ChkLeitAnt.Text = "Leitura Anterior"
        Me.ChkLeitAnt.UseVisualStyleBackColor = True
        '
        'chkDesligados
        '
        Me.chkDesligados.AutoSize = True
        Me.chkDesligados.Location = New System.Drawing.Point(19, 22)
        Me.chkDesligados.Name = "chkDesligados"
        Me.chkDesligados.Size = New System.Drawing.Size(83, 19)
        Me.chkDesligados.TabIndex = 0
        Me.chkDesligados.Text = "Desligados"
        Me.chkDesligados.UseVisualStyleBackColor = True
        '
        'frmRelLivros
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(388, 256)
        Me.Controls.Add(Me.gbOutros)
        Me.Controls.Add(Me.GbRotas)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRelLivros"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Impressão dos Livros para Leitura"
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.GbRotas.ResumeLayout(False)
        Me.GbRotas.PerformLayout()
        Me.gbOutros.ResumeLayout(False)
        Me.gbOutros.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents btImprimir As System.Windows.Forms.ToolStripButton
    Friend WithEvents btFechar As System.Windows.Forms.ToolStripButton
    Friend WithEvents GbRotas As System.Windows.Forms.GroupBox
    Friend WithEvents cmbRotaFim As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbRotaInicio As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents gbOutros As System.Windows.Forms.GroupBox
    Friend WithEvents ChkDestaivados As System.Windows.Forms.CheckBox
    Friend WithEvents chkNaoLigados As System.Windows.Forms.CheckBox
    Friend WithEvents chkCortados As System.Windows.Forms.CheckBox
    Friend WithEvents ChkLeitAnt As System.Windows.Forms.CheckBox
    Friend WithEvents chkDesligados As System.Windows.Forms.CheckBox
    Friend WithEvents btNovo As System.Windows.Forms.ToolStripButton
End Class
