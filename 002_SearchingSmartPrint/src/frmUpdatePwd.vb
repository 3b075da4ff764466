Public Class frmUpdatePwd

    Private Sub txtPassword_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPassword.KeyPress
        ' Only the Enter key triggers the check, and the comparison ignores surrounding spaces and
        ' letter case.
        If (e.KeyChar = Microsoft.VisualBasic.ChrW(13)) Then
            If txtPassword.Text.Trim.ToUpper <> "FABRIKAM" Then
                MessageBox.Show("错误的密码，请重新输入!")
                txtPassword.Text = ""
            Else
                ' An OK result tells a ShowDialog caller the check passed.
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        End If
    End Sub
End Class
