''' <summary>
''' Settings panel: the settings of Application.config in a property grid. Save writes the file
''' only after frmUpdatePwd's password check has returned OK.
''' </summary>
Public Class ctrlSetting

    Private objSystem As New ApplicationConfig()

    Private Sub ctrlSetting_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        pgSetting.SelectedObject = objSystem
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Using frmPwd As New frmUpdatePwd
            If frmPwd.ShowDialog() = DialogResult.OK Then
                objSystem.SaveData()
                pgSetting.Refresh()
                MessageBox.Show("保存成功.")
            End If
        End Using
    End Sub
End Class
