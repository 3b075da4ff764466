<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctrlStartSetting
    Inherits System.Windows.Forms.UserControl

    'UserControl 重写 Dispose，以清理组件列表。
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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.rbtService = New System.Windows.Forms.RadioButton()
        Me.rbtForm = New System.Windows.Forms.RadioButton()
        Me.rbtTray = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chbStart = New System.Windows.Forms.CheckBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rbtService)
        Me.GroupBox1.Controls.Add(Me.rbtForm)
        Me.GroupBox1.Controls.Add(Me.rbtTray)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(314, 116)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "启动模式"
        '
        'rbtService
        '
        Me.rbtService.AutoSize = True
        Me.rbtService.Location = New System.Drawing.Point(20, 20)
        Me.rbtService.Name = "rbtService"
        Me.rbtService.Size = New System.Drawing.Size(65, 16)
        Me.rbtService.TabIndex = 2
        Me.rbtService.TabStop = True
        Me.rbtService.Text = "Service"
        Me.rbtService.UseVisualStyleBackColor = True
        '
        'rbtForm
        '
        Me.rbtForm.AutoSize = True
        Me.rbtForm.Location = New System.Drawing.Point(20, 94)
        Me.rbtForm.Name = "rbtForm"
        Me.rbtForm.Size = New System.Drawing.Size(47, 16)
        Me.rbtForm.TabIndex = 1
        Me.rbtForm.TabStop = True
        Me.rbtForm.Text = "Form"
        Me.rbtForm.UseVisualStyleBackColor = True
        '
        'rbtTray
        '
        Me.rbtTray.AutoSize = True
        Me.rbtTray.Location = New System.Drawing.Point(20, 54)
        Me.rbtTray.Name = "rbtTray"
        Me.rbtTray.Size = New System.Drawing.Size(47, 16)
        Me.rbtTray.TabIndex = 0
        Me.rbtTray.TabStop = True
        Me.rbtTray.Text = "Tray"
        Me.rbtTray.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(30, 133)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(119, 12)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "是否Windows自动启动"
        '
        'chbStart
        '
        Me.chbStart.AutoSize = True
        Me.chbStart.Location = New System.Drawing.Point(155, 133)
        Me.chbStart.Name = "chbStart"
        Me.chbStart.Size = New System.Drawing.Size(15, 14)
        Me.chbStart.TabIndex = 2
        Me.chbStart.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(251, 183)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "保 存"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'ctrlStartSetting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.chbStart)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "ctrlStartSetting"
        Me.Size = New System.Drawing.Size(357, 412)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents rbtService As RadioButton
    Friend WithEvents rbtForm As RadioButton
    Friend WithEvents rbtTray As RadioButton
    Friend WithEvents Label1 As Label
    Friend WithEvents chbStart As CheckBox
    Friend WithEvents btnSave As Button
End Class
