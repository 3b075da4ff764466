<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_Tray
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_Tray))
        Me.menuMain = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.itmManager = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.itmStart = New System.Windows.Forms.ToolStripMenuItem()
        Me.itmStop = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.itmExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mainNotify = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.menuMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'menuMain
        '
        Me.menuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.itmManager, Me.ToolStripMenuItem1, Me.itmStart, Me.itmStop, Me.ToolStripMenuItem2, Me.itmExit})
        Me.menuMain.Name = "menuMain"
        Me.menuMain.Size = New System.Drawing.Size(173, 104)
        '
        'itmManager
        '
        Me.itmManager.Name = "itmManager"
        Me.itmManager.Size = New System.Drawing.Size(172, 22)
        Me.itmManager.Text = "Open Manager"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(169, 6)
        '
        'itmStart
        '
        Me.itmStart.Name = "itmStart"
        Me.itmStart.Size = New System.Drawing.Size(172, 22)
        Me.itmStart.Text = "Start"
        '
        'itmStop
        '
        Me.itmStop.Name = "itmStop"
        Me.itmStop.Size = New System.Drawing.Size(172, 22)
        Me.itmStop.Text = "Stop"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(169, 6)
        '
        'itmExit
        '
        Me.itmExit.Name = "itmExit"
        Me.itmExit.Size = New System.Drawing.Size(172, 22)
        Me.itmExit.Text = "Exit"
        '
        'mainNotify
        '
        Me.mainNotify.ContextMenuStrip = Me.menuMain
        Me.mainNotify.Icon = CType(resources.GetObject("mainNotify.Icon"), System.Drawing.Icon)
        Me.mainNotify.Text = "NotifyIcon1"
        Me.mainNotify.Visible = True
        '
        'frm_Tray
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(421, 357)
        Me.ControlBox = False
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frm_Tray"
        Me.ShowInTaskbar = False
        Me.Text = "Searching打印服务"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.menuMain.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents menuMain As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents itmManager As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents itmStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents itmStop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents itmExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mainNotify As System.Windows.Forms.NotifyIcon
End Class
