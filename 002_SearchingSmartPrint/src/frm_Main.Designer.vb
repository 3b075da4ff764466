<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_Main
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim TreeNode1 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("启动设置")
        Dim TreeNode2 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("设置")
        Dim TreeNode3 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("本地打印机")
        Dim TreeNode4 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("打印日志")
        Dim TreeNode5 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("关于")
        Dim TreeNode6 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("退出")
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_Main))
        Me.conMain = New System.Windows.Forms.SplitContainer
        Me.treeMain = New System.Windows.Forms.TreeView
        CType(Me.conMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.conMain.Panel1.SuspendLayout()
        Me.conMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'conMain
        '
        Me.conMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.conMain.Location = New System.Drawing.Point(0, 0)
        Me.conMain.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.conMain.Name = "conMain"
        '
        'conMain.Panel1
        '
        Me.conMain.Panel1.Controls.Add(Me.treeMain)
        Me.conMain.Size = New System.Drawing.Size(549, 432)
        Me.conMain.SplitterDistance = 181
        Me.conMain.SplitterWidth = 3
        Me.conMain.TabIndex = 0
        '
        'treeMain
        '
        Me.treeMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.treeMain.Location = New System.Drawing.Point(0, 0)
        Me.treeMain.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.treeMain.Name = "treeMain"
        TreeNode1.Name = "nodeStartSetting"
        TreeNode1.Text = "启动设置"
        TreeNode2.Name = "nodeDateBaseSetting"
        TreeNode2.Text = "设置"
        TreeNode3.Name = "notePrintSetting"
        TreeNode3.Text = "本地打印机"
        TreeNode4.Name = "nodeDailySetting"
        TreeNode4.Text = "打印日志"
        TreeNode5.Name = "noteAbout"
        TreeNode5.Text = "关于"
        TreeNode6.Name = "nodeExit"
        TreeNode6.Text = "退出"
        Me.treeMain.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode1, TreeNode2, TreeNode3, TreeNode4, TreeNode5, TreeNode6})
        Me.treeMain.Size = New System.Drawing.Size(181, 432)
        Me.treeMain.TabIndex = 0
        '
        'frm_Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(549, 432)
        Me.Controls.Add(Me.conMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frm_Main"
        Me.Text = "Fabrikam打印服务"
        Me.conMain.Panel1.ResumeLayout(False)
        CType(Me.conMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.conMain.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents conMain As System.Windows.Forms.SplitContainer
    Friend WithEvents treeMain As System.Windows.Forms.TreeView
End Class
