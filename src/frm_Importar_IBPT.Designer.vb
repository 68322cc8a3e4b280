<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_Importar_IBPT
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_Importar_IBPT))
        Me.bar_Menu = New System.Windows.Forms.ToolStrip()
        Me.btn_Ajuda = New System.Windows.Forms.ToolStripButton()
        Me.btn_Executar = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btn_Sair = New System.Windows.Forms.ToolStripButton()
        Me.ProgressBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.fdb_DestinoArquivo = New System.Windows.Forms.FolderBrowserDialog()
        Me.Panel = New System.Windows.Forms.Panel()
        Me.TreeView = New System.Windows.Forms.TreeView()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txt_Caminho_Arquivo = New System.Windows.Forms.TextBox()
        Me.btn_PesqArquivo = New System.Windows.Forms.Button()
        Me.btnPesquisarDiretorio = New System.Windows.Forms.Button()
        Me.lblUF = New System.Windows.Forms.Label()
        Me.bar_Menu.SuspendLayout()
        Me.Panel.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'bar_Menu
        '
        Me.bar_Menu.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.bar_Menu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btn_Ajuda, Me.btn_Executar, Me.ToolStripSeparator1, Me.btn_Sair, Me.ProgressBar, Me.ToolStripSeparator2})
        Me.bar_Menu.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.bar_Menu.Location = New System.Drawing.Point(0, 0)
        Me.bar_Menu.Name = "bar_Menu"
        Me.bar_Menu.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.bar_Menu.Size = New System.Drawing.Size(934, 25)
        Me.bar_Menu.TabIndex = 0
        '
        'btn_Ajuda
        '
        Me.btn_Ajuda.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btn_Ajuda.Image = CType(resources.GetObject("btn_Ajuda.Image"), System.Drawing.Image)
        Me.btn_Ajuda.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btn_Ajuda.Name = "btn_Ajuda"
        Me.btn_Ajuda.Size = New System.Drawing.Size(23, 22)
        '
        'btn_Executar
        '
        Me.btn_Executar.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btn_Executar.Image = CType(resources.GetObject("btn_Executar.Image"), System.Drawing.Image)
        Me.btn_Executar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btn_Executar.Name = "btn_Executar"
        Me.btn_Executar.Size = New System.Drawing.Size(23, 22)
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'btn_Sair
        '
        Me.btn_Sair.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btn_Sair.Image = CType(resources.GetObject("btn_Sair.Image"), System.Drawing.Image)
        Me.btn_Sair.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btn_Sair.Name = "btn_Sair"
        Me.btn_Sair.Size = New System.Drawing.Size(23, 22)
        '
        'ProgressBar
        '
        Me.ProgressBar.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ProgressBar.AutoSize = False
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(300, 22)
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'Panel
        '
        Me.Panel.Controls.Add(Me.TreeView)
        Me.Panel.Controls.Add(Me.Panel1)
        Me.Panel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Panel.Location = New System.Drawing.Point(0, 25)
        Me.Panel.Name = "Panel"
        Me.Panel.Size = New System.Drawing.Size(934, 687)
        Me.Panel.TabIndex = 1
        '
        'TreeView
        '
        Me.TreeView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreeView.Location = New System.Drawing.Point(0, 45)
        Me.TreeView.Name = "TreeView"
        Me.TreeView.Size = New System.Drawing.Size(934, 642)
        Me.TreeView.TabIndex = 279
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnPesquisarDiretorio)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.txt_Caminho_Arquivo)
        Me.Panel1.Controls.Add(Me.btn_PesqArquivo)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(934, 45)
        Me.Panel1.TabIndex = 278
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(11, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(120, 13)
        Me.Label1.TabIndex = 239
        Me.Label1.Text = "Caminho do Arquivo"
        '
        'txt_Caminho_Arquivo
        '
        Me.txt_Caminho_Arquivo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_Caminho_Arquivo.Location = New System.Drawing.Point(139, 9)
        Me.txt_Caminho_Arquivo.Name = "txt_Caminho_Arquivo"
        Me.txt_Caminho_Arquivo.Size = New System.Drawing.Size(395, 21)
        Me.txt_Caminho_Arquivo.TabIndex = 3
        '
        'btn_PesqArquivo
        '
        Me.btn_PesqArquivo.Font = New System.Drawing.Font("Tahoma", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_PesqArquivo.Location = New System.Drawing.Point(536, 8)
        Me.btn_PesqArquivo.Name = "btn_PesqArquivo"
        Me.btn_PesqArquivo.Size = New System.Drawing.Size(25, 23)
        Me.btn_PesqArquivo.TabIndex = 10
        Me.btn_PesqArquivo.TabStop = False
        Me.btn_PesqArquivo.Text = "..."
        Me.btn_PesqArquivo.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btn_PesqArquivo.UseVisualStyleBackColor = True
        '
        'btnPesquisarDiretorio
        '
        Me.btnPesquisarDiretorio.Font = New System.Drawing.Font("Tahoma", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPesquisarDiretorio.Location = New System.Drawing.Point(562, 8)
        Me.btnPesquisarDiretorio.Name = "btnPesquisarDiretorio"
        Me.btnPesquisarDiretorio.Size = New System.Drawing.Size(25, 23)
        Me.btnPesquisarDiretorio.TabIndex = 270
        Me.btnPesquisarDiretorio.TabStop = False
        Me.btnPesquisarDiretorio.Text = "..."
        Me.btnPesquisarDiretorio.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnPesquisarDiretorio.UseVisualStyleBackColor = True
        '
        'lblUF
        '
        Me.lblUF.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblUF.AutoSize = True
        Me.lblUF.Location = New System.Drawing.Point(606, 6)
        Me.lblUF.Name = "lblUF"
        Me.lblUF.Size = New System.Drawing.Size(0, 13)
        Me.lblUF.TabIndex = 2
        Me.lblUF.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frm_Importar_IBPT
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(934, 712)
        Me.Controls.Add(Me.lblUF)
        Me.Controls.Add(Me.Panel)
        Me.Controls.Add(Me.bar_Menu)
        Me.KeyPreview = True
        Me.Name = "frm_Importar_IBPT"
        Me.Tag = "9"
        Me.Text = "Importar Dados"
        Me.bar_Menu.ResumeLayout(False)
        Me.bar_Menu.PerformLayout()
        Me.Panel.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents bar_Menu As ToolStrip
    Friend WithEvents btn_Ajuda As ToolStripButton
    Friend WithEvents btn_Executar As ToolStripButton
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents btn_Sair As ToolStripButton
    Friend WithEvents ProgressBar As ToolStripProgressBar
    Friend WithEvents fdb_DestinoArquivo As FolderBrowserDialog
    Friend WithEvents Panel As Panel
    Friend WithEvents btn_PesqArquivo As Button
    Friend WithEvents txt_Caminho_Arquivo As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents Panel1 As Panel
    Friend WithEvents TreeView As TreeView
    Friend WithEvents btnPesquisarDiretorio As Button
    Friend WithEvents lblUF As System.Windows.Forms.Label
End Class
