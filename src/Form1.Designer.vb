<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        StatusStrip1 = New StatusStrip()
        ToolStripStatusLabel1 = New ToolStripStatusLabel()
        OpenFileDialog1 = New OpenFileDialog()
        MenuStrip1 = New MenuStrip()
        ファイルFToolStripMenuItem = New ToolStripMenuItem()
        読み込みRToolStripMenuItem = New ToolStripMenuItem()
        終了EToolStripMenuItem = New ToolStripMenuItem()
        解析AToolStripMenuItem = New ToolStripMenuItem()
        ＦＥＭ解析FToolStripMenuItem = New ToolStripMenuItem()
        表示PToolStripMenuItem = New ToolStripMenuItem()
        変形図DToolStripMenuItem = New ToolStripMenuItem()
        MomentToolStripMenuItem = New ToolStripMenuItem()
        ShearForceToolStripMenuItem = New ToolStripMenuItem()
        軸力ToolStripMenuItem = New ToolStripMenuItem()
        コピーToolStripMenuItem = New ToolStripMenuItem()
        VersionVToolStripMenuItem = New ToolStripMenuItem()
        Version表示VToolStripMenuItem = New ToolStripMenuItem()
        PictureBox1 = New PictureBox()
        StatusStrip1.SuspendLayout()
        MenuStrip1.SuspendLayout()
        CType(PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' StatusStrip1
        ' 
        StatusStrip1.Items.AddRange(New ToolStripItem() {ToolStripStatusLabel1})
        StatusStrip1.Location = New Point(0, 844)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.Padding = New Padding(1, 0, 16, 0)
        StatusStrip1.Size = New Size(902, 22)
        StatusStrip1.TabIndex = 0
        StatusStrip1.Text = "StatusStrip1"
        ' 
        ' ToolStripStatusLabel1
        ' 
        ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        ToolStripStatusLabel1.Size = New Size(119, 17)
        ToolStripStatusLabel1.Text = "ToolStripStatusLabel1"
        ' 
        ' OpenFileDialog1
        ' 
        OpenFileDialog1.FileName = "OpenFileDialog1"
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.BackColor = SystemColors.ActiveBorder
        MenuStrip1.Items.AddRange(New ToolStripItem() {ファイルFToolStripMenuItem, 解析AToolStripMenuItem, 表示PToolStripMenuItem, VersionVToolStripMenuItem})
        MenuStrip1.Location = New Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Padding = New Padding(7, 2, 0, 2)
        MenuStrip1.Size = New Size(902, 24)
        MenuStrip1.TabIndex = 3
        MenuStrip1.Text = "MenuStrip1"
        ' 
        ' ファイルFToolStripMenuItem
        ' 
        ファイルFToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {読み込みRToolStripMenuItem, 終了EToolStripMenuItem})
        ファイルFToolStripMenuItem.Font = New Font("MS UI Gothic", 11.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        ファイルFToolStripMenuItem.Name = "ファイルFToolStripMenuItem"
        ファイルFToolStripMenuItem.Size = New Size(79, 20)
        ファイルFToolStripMenuItem.Text = "ファイル(&F)"
        ' 
        ' 読み込みRToolStripMenuItem
        ' 
        読み込みRToolStripMenuItem.Name = "読み込みRToolStripMenuItem"
        読み込みRToolStripMenuItem.Size = New Size(149, 22)
        読み込みRToolStripMenuItem.Text = "読み込み(&R)"
        ' 
        ' 終了EToolStripMenuItem
        ' 
        終了EToolStripMenuItem.Name = "終了EToolStripMenuItem"
        終了EToolStripMenuItem.Size = New Size(149, 22)
        終了EToolStripMenuItem.Text = "終了(&E)"
        ' 
        ' 解析AToolStripMenuItem
        ' 
        解析AToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {ＦＥＭ解析FToolStripMenuItem})
        解析AToolStripMenuItem.Font = New Font("MS UI Gothic", 11.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        解析AToolStripMenuItem.Name = "解析AToolStripMenuItem"
        解析AToolStripMenuItem.Size = New Size(68, 20)
        解析AToolStripMenuItem.Text = "解析(&A)"
        ' 
        ' ＦＥＭ解析FToolStripMenuItem
        ' 
        ＦＥＭ解析FToolStripMenuItem.Name = "ＦＥＭ解析FToolStripMenuItem"
        ＦＥＭ解析FToolStripMenuItem.Size = New Size(180, 22)
        ＦＥＭ解析FToolStripMenuItem.Text = "ＦＥＭ解析(&F)"
        ' 
        ' 表示PToolStripMenuItem
        ' 
        表示PToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {変形図DToolStripMenuItem, MomentToolStripMenuItem, ShearForceToolStripMenuItem, 軸力ToolStripMenuItem, コピーToolStripMenuItem})
        表示PToolStripMenuItem.Font = New Font("MS UI Gothic", 11.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        表示PToolStripMenuItem.Name = "表示PToolStripMenuItem"
        表示PToolStripMenuItem.Size = New Size(68, 20)
        表示PToolStripMenuItem.Text = "表示(&P)"
        ' 
        ' 変形図DToolStripMenuItem
        ' 
        変形図DToolStripMenuItem.Name = "変形図DToolStripMenuItem"
        変形図DToolStripMenuItem.Size = New Size(167, 22)
        変形図DToolStripMenuItem.Text = "変形図(&D)"
        ' 
        ' MomentToolStripMenuItem
        ' 
        MomentToolStripMenuItem.Name = "MomentToolStripMenuItem"
        MomentToolStripMenuItem.Size = New Size(167, 22)
        MomentToolStripMenuItem.Text = "Moment(&M)"
        ' 
        ' ShearForceToolStripMenuItem
        ' 
        ShearForceToolStripMenuItem.Name = "ShearForceToolStripMenuItem"
        ShearForceToolStripMenuItem.Size = New Size(167, 22)
        ShearForceToolStripMenuItem.Text = "ShearForce(&S)"
        ' 
        ' 軸力ToolStripMenuItem
        ' 
        軸力ToolStripMenuItem.Name = "軸力ToolStripMenuItem"
        軸力ToolStripMenuItem.Size = New Size(167, 22)
        軸力ToolStripMenuItem.Text = "軸力(&F)"
        ' 
        ' コピーToolStripMenuItem
        ' 
        コピーToolStripMenuItem.Name = "コピーToolStripMenuItem"
        コピーToolStripMenuItem.Size = New Size(167, 22)
        コピーToolStripMenuItem.Text = "コピー(&C)"
        ' 
        ' VersionVToolStripMenuItem
        ' 
        VersionVToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Version表示VToolStripMenuItem})
        VersionVToolStripMenuItem.Font = New Font("MS UI Gothic", 11.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        VersionVToolStripMenuItem.Name = "VersionVToolStripMenuItem"
        VersionVToolStripMenuItem.Size = New Size(86, 20)
        VersionVToolStripMenuItem.Text = "Version(&V)"
        ' 
        ' Version表示VToolStripMenuItem
        ' 
        Version表示VToolStripMenuItem.Name = "Version表示VToolStripMenuItem"
        Version表示VToolStripMenuItem.Size = New Size(171, 22)
        Version表示VToolStripMenuItem.Text = "Version表示(&V)"
        ' 
        ' PictureBox1
        ' 
        PictureBox1.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PictureBox1.BackColor = Color.White
        PictureBox1.Location = New Point(69, 43)
        PictureBox1.Margin = New Padding(4)
        PictureBox1.Name = "PictureBox1"
        PictureBox1.Size = New Size(783, 756)
        PictureBox1.SizeMode = PictureBoxSizeMode.Zoom
        PictureBox1.TabIndex = 2
        PictureBox1.TabStop = False
        ' 
        ' Form1
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(902, 866)
        Controls.Add(PictureBox1)
        Controls.Add(StatusStrip1)
        Controls.Add(MenuStrip1)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MainMenuStrip = MenuStrip1
        Margin = New Padding(4)
        Name = "Form1"
        StartPosition = FormStartPosition.CenterScreen
        Text = "rm2d"
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        CType(PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents ファイルFToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 読み込みRToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 終了EToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 解析AToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ＦＥＭ解析FToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 表示PToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents VersionVToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripStatusLabel1 As ToolStripStatusLabel
    Friend WithEvents 変形図DToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MomentToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 軸力ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents コピーToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Version表示VToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ShearForceToolStripMenuItem As ToolStripMenuItem
End Class
