<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmCondComGerais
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmCondComGerais))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.imageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.btCmdImportar = New Syncfusion.Windows.Forms.ButtonAdv()
        Me.btCmdGravar = New Syncfusion.Windows.Forms.ButtonAdv()
        Me.btCmdRemover = New Syncfusion.Windows.Forms.ButtonAdv()
        Me.btCmdImprimir = New Syncfusion.Windows.Forms.ButtonAdv()
        Me.btCmdExportar = New Syncfusion.Windows.Forms.ButtonAdv()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.Panel9 = New System.Windows.Forms.Panel()
        Me.gridGroupingControl1 = New Syncfusion.Windows.Forms.Grid.Grouping.GridGroupingControl()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel5.SuspendLayout()
        CType(Me.gridGroupingControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1093, 36)
        Me.Panel1.TabIndex = 115
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label2.ImageIndex = 0
        Me.Label2.ImageList = Me.imageList1
        Me.Label2.Location = New System.Drawing.Point(21, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(207, 20)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "     Condições de venda gerais"
        '
        'imageList1
        '
        Me.imageList1.ImageStream = CType(resources.GetObject("imageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.imageList1.Images.SetKeyName(0, "information 16x16.png")
        Me.imageList1.Images.SetKeyName(1, "Aviso 16x16.png")
        Me.imageList1.Images.SetKeyName(2, "Erro 16x16.png")
        Me.imageList1.Images.SetKeyName(3, "if_Info_Circle_Symbol_Information_Letter_1396823 16x16.png")
        Me.imageList1.Images.SetKeyName(4, "if_Error_381599 16x16.png")
        Me.imageList1.Images.SetKeyName(5, "if_weather_48_2682803 16x16.png")
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.Panel2.Controls.Add(Me.Panel3)
        Me.Panel2.Controls.Add(Me.Panel4)
        Me.Panel2.Controls.Add(Me.Panel5)
        Me.Panel2.Controls.Add(Me.Panel6)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 36)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(1093, 36)
        Me.Panel2.TabIndex = 116
        '
        'Panel3
        '
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel3.Location = New System.Drawing.Point(22, 0)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(461, 36)
        Me.Panel3.TabIndex = 15
        '
        'Panel4
        '
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel4.Location = New System.Drawing.Point(0, 0)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(22, 36)
        Me.Panel4.TabIndex = 13
        '
        'Panel5
        '
        Me.Panel5.Controls.Add(Me.btCmdImportar)
        Me.Panel5.Controls.Add(Me.btCmdGravar)
        Me.Panel5.Controls.Add(Me.btCmdRemover)
        Me.Panel5.Controls.Add(Me.btCmdImprimir)
        Me.Panel5.Controls.Add(Me.btCmdExportar)
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel5.Location = New System.Drawing.Point(571, 0)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(500, 36)
        Me.Panel5.TabIndex = 11
        '
        'btCmdImportar
        '
        Me.btCmdImportar.BackColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(131, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.btCmdImportar.BeforeTouchSize = New System.Drawing.Size(90, 36)
        Me.btCmdImportar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btCmdImportar.ForeColor = System.Drawing.Color.White
        Me.btCmdImportar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btCmdImportar.Location = New System.Drawing.Point(407, 0)
        Me.btCmdImportar.Name = "btCmdImportar"
        Me.btCmdImportar.Size = New System.Drawing.Size(90, 36)
        Me.btCmdImportar.TabIndex = 125
        Me.btCmdImportar.Text = "Importar"
        '
        'btCmdGravar
        '
        Me.btCmdGravar.BackColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(131, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.btCmdGravar.BeforeTouchSize = New System.Drawing.Size(90, 36)
        Me.btCmdGravar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btCmdGravar.ForeColor = System.Drawing.Color.White
        Me.btCmdGravar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btCmdGravar.Location = New System.Drawing.Point(33, 0)
        Me.btCmdGravar.Name = "btCmdGravar"
        Me.btCmdGravar.Size = New System.Drawing.Size(90, 36)
        Me.btCmdGravar.TabIndex = 124
        Me.btCmdGravar.Text = "Gravar"
        '
        'btCmdRemover
        '
        Me.btCmdRemover.BackColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(131, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.btCmdRemover.BeforeTouchSize = New System.Drawing.Size(90, 36)
        Me.btCmdRemover.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btCmdRemover.ForeColor = System.Drawing.Color.White
        Me.btCmdRemover.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btCmdRemover.Location = New System.Drawing.Point(126, 0)
        Me.btCmdRemover.Name = "btCmdRemover"
        Me.btCmdRemover.Size = New System.Drawing.Size(90, 36)
        Me.btCmdRemover.TabIndex = 123
        Me.btCmdRemover.Text = "Remover"
        '
        'btCmdImprimir
        '
        Me.btCmdImprimir.BackColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(131, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.btCmdImprimir.BeforeTouchSize = New System.Drawing.Size(90, 36)
        Me.btCmdImprimir.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btCmdImprimir.ForeColor = System.Drawing.Color.White
        Me.btCmdImprimir.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btCmdImprimir.Location = New System.Drawing.Point(219, 0)
        Me.btCmdImprimir.Name = "btCmdImprimir"
        Me.btCmdImprimir.Size = New System.Drawing.Size(90, 36)
        Me.btCmdImprimir.TabIndex = 121
        Me.btCmdImprimir.Text = "Imprimir"
        '
        'btCmdExportar
        '
        Me.btCmdExportar.BackColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(131, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.btCmdExportar.BeforeTouchSize = New System.Drawing.Size(90, 36)
        Me.btCmdExportar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btCmdExportar.ForeColor = System.Drawing.Color.White
        Me.btCmdExportar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btCmdExportar.Location = New System.Drawing.Point(313, 0)
        Me.btCmdExportar.Name = "btCmdExportar"
        Me.btCmdExportar.Size = New System.Drawing.Size(90, 36)
        Me.btCmdExportar.TabIndex = 120
        Me.btCmdExportar.Text = "Exportar"
        '
        'Panel6
        '
        Me.Panel6.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel6.Location = New System.Drawing.Point(1071, 0)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(22, 36)
        Me.Panel6.TabIndex = 10
        '
        'Panel7
        '
        Me.Panel7.BackColor = System.Drawing.SystemColors.Control
        Me.Panel7.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel7.Location = New System.Drawing.Point(0, 521)
        Me.Panel7.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel7.Name = "Panel7"
        Me.Panel7.Size = New System.Drawing.Size(1093, 12)
        Me.Panel7.TabIndex = 118
        '
        'Panel8
        '
        Me.Panel8.BackColor = System.Drawing.SystemColors.Control
        Me.Panel8.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel8.Location = New System.Drawing.Point(0, 72)
        Me.Panel8.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel8.Name = "Panel8"
        Me.Panel8.Size = New System.Drawing.Size(10, 449)
        Me.Panel8.TabIndex = 120
        '
        'Panel9
        '
        Me.Panel9.BackColor = System.Drawing.SystemColors.Control
        Me.Panel9.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel9.Location = New System.Drawing.Point(1083, 72)
        Me.Panel9.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel9.Name = "Panel9"
        Me.Panel9.Size = New System.Drawing.Size(10, 449)
        Me.Panel9.TabIndex = 122
        '
        'gridGroupingControl1
        '
        Me.gridGroupingControl1.AlphaBlendSelectionColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(215, Byte), Integer))
        Me.gridGroupingControl1.BackColor = System.Drawing.SystemColors.Window
        Me.gridGroupingControl1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.gridGroupingControl1.ColorStyles = Syncfusion.Windows.Forms.ColorStyles.Metro
        Me.gridGroupingControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gridGroupingControl1.GridVisualStyles = Syncfusion.Windows.Forms.GridVisualStyles.Metro
        Me.gridGroupingControl1.Location = New System.Drawing.Point(10, 72)
        Me.gridGroupingControl1.Name = "gridGroupingControl1"
        Me.gridGroupingControl1.ShowCurrentCellBorderBehavior = Syncfusion.Windows.Forms.Grid.GridShowCurrentCellBorder.GrayWhenLostFocus
        Me.gridGroupingControl1.Size = New System.Drawing.Size(1073, 449)
        Me.gridGroupingControl1.TabIndex = 123
        Me.gridGroupingControl1.Text = "gridGroupingControl1"
        Me.gridGroupingControl1.UseRightToLeftCompatibleTextBox = True
        Me.gridGroupingControl1.VersionInfo = "15.2460.0.40"
        '
        'FrmCondComGerais
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1093, 533)
        Me.Controls.Add(Me.gridGroupingControl1)
        Me.Controls.Add(Me.Panel9)
        Me.Controls.Add(Me.Panel8)
        Me.Controls.Add(Me.Panel7)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FrmCondComGerais"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Condições de venda"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel5.ResumeLayout(False)
        CType(Me.gridGroupingControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents Panel1 As System.Windows.Forms.Panel
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents imageList1 As ImageList
    Private WithEvents Panel2 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Panel4 As Panel
    Friend WithEvents Panel5 As Panel
    Friend WithEvents btCmdImportar As Syncfusion.Windows.Forms.ButtonAdv
    Friend WithEvents btCmdGravar As Syncfusion.Windows.Forms.ButtonAdv
    Friend WithEvents btCmdRemover As Syncfusion.Windows.Forms.ButtonAdv
    Friend WithEvents btCmdImprimir As Syncfusion.Windows.Forms.ButtonAdv
    Friend WithEvents btCmdExportar As Syncfusion.Windows.Forms.ButtonAdv
    Friend WithEvents Panel6 As Panel
    Private WithEvents Panel7 As Panel
    Private WithEvents Panel8 As Panel
    Private WithEvents Panel9 As Panel
    Private WithEvents gridGroupingControl1 As Syncfusion.Windows.Forms.Grid.Grouping.GridGroupingControl
End Class
