''' <summary>
''' Acts as a settings shell: choosing a tree node either confirms and exits the application or
''' swaps the right-hand panel's content for a new fill-docked control for that page. The load
''' handler disposes each control removed from that panel, so the Clear before each swap frees the
''' page being replaced.
''' </summary>
Public Class frm_Main

    Private Sub treeMain_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles treeMain.AfterSelect
        ' Cases match the tree's node Name values exactly; an unmatched name changes nothing but
        ' still clears the selection.
        Select Case e.Node.Name
            Case "nodeExit"
                If Windows.Forms.MessageBox.Show("是否要关闭?", "提示", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                    System.Windows.Forms.Application.Exit()
                End If
            Case "nodeDateBaseSetting"
                conMain.Panel2.Controls.Clear()
                Dim ctrlSetting As New ctrlSetting
                ctrlSetting.Dock = DockStyle.Fill
                conMain.Panel2.Controls.Add(ctrlSetting)
            Case "notePrintSetting"
                conMain.Panel2.Controls.Clear()
                Dim ctrlPrintSetting As New ctrlPrintSetting
                ctrlPrintSetting.Dock = DockStyle.Fill
                conMain.Panel2.Controls.Add(ctrlPrintSetting)
            Case "nodeDailySetting"
                conMain.Panel2.Controls.Clear()
                Dim ctrlDailySetting As New ctrlDailySetting
                ctrlDailySetting.Dock = DockStyle.Fill
                conMain.Panel2.Controls.Add(ctrlDailySetting)
            Case "nodeStartSetting"
                conMain.Panel2.Controls.Clear()
                Dim ctrlStartSetting As New ctrlStartSetting
                ctrlStartSetting.Dock = DockStyle.Fill
                conMain.Panel2.Controls.Add(ctrlStartSetting)
            Case "noteAbout"
                conMain.Panel2.Controls.Clear()
                Dim ctrlAbout As New ctrlAbout
                ctrlAbout.Dock = DockStyle.Fill
                conMain.Panel2.Controls.Add(ctrlAbout)
        End Select
        ' Clicking an already selected node raises no AfterSelect, so clearing the selection lets
        ' a page be reopened.
        treeMain.SelectedNode = Nothing
    End Sub

    ''' <summary>
    ''' Registered at load, before any node can be chosen, so every later Clear disposes what it
    ''' removes.
    ''' </summary>
    Private Sub frm_Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A panel that a visit replaces is disposed, so its handles are not kept.
        AddHandler conMain.Panel2.ControlRemoved, Sub(s, ev) ev.Control.Dispose()
    End Sub
End Class
