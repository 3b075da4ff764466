<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctrlPrintSetting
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
        Me.lstPrinter = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'lstPrinter
        '
        Me.lstPrinter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstPrinter.ItemHeight = 12
        Me.lstPrinter.Name = "lstPrinter"
        Me.lstPrinter.TabIndex = 0
        '
        'ctrlPrintSetting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lstPrinter)
        Me.Name = "ctrlPrintSetting"
        Me.Size = New System.Drawing.Size(357, 412)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lstPrinter As ListBox
End Class
