''' <summary>
''' The locally installed printers, the ones the print worker serves.
''' </summary>
Public Class ctrlPrintSetting

    Private Sub ctrlPrintSetting_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        For Each strPrinterName As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters()
            lstPrinter.Items.Add(strPrinterName)
        Next
    End Sub
End Class
