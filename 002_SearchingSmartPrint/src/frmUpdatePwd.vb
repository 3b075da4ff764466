Public Class frmUpdatePwd

    Private Sub txtPassword_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPassword.KeyPress
        ' Only the Enter key triggers the check, and the comparison ignores surrounding spaces and
        ' letter case: the SHA-256 of the upper-case entry is compared with the setting.
        If (e.KeyChar = ControlChars.Cr) Then
            Dim hash() As Byte = Security.Cryptography.SHA256.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(txtPassword.Text.Trim.ToUpper))
            If Not BitConverter.ToString(hash).Replace("-", "").Equals(New ApplicationConfig().SettingPassword, StringComparison.OrdinalIgnoreCase) Then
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
