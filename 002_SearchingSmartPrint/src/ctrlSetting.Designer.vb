<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctrlSetting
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
        Me.pgSetting = New System.Windows.Forms.PropertyGrid()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'pgSetting
        '
        Me.pgSetting.Location = New System.Drawing.Point(3, 3)
        Me.pgSetting.Name = "pgSetting"
        Me.pgSetting.Size = New System.Drawing.Size(351, 372)
        Me.pgSetting.TabIndex = 0
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(279, 381)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.TabIndex = 1
        Me.btnSave.Text = "保 存"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'ctrlSetting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.pgSetting)
        Me.Name = "ctrlSetting"
        Me.Size = New System.Drawing.Size(357, 412)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pgSetting As PropertyGrid
    Friend WithEvents btnSave As Button
End Class
