''' <summary>
''' The program's name and version.
''' </summary>
Public Class ctrlAbout

    Private Sub ctrlAbout_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblName.Text = Application.ProductName
        lblVersion.Text = "Version " & Application.ProductVersion
    End Sub
End Class
