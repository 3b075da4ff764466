Module mduMain
    ''' <summary>
    ''' Handlers are attached before Application.Run so errors raised while the main form is built
    ''' also reach them.
    ''' </summary>
    <STAThread()> _
    Public Sub Main(ByVal args() As String)
        ' Add the event handler for handling non-UI thread exceptions to the event. 
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException

        ' Add the event handler for handling UI thread exceptions to the event. 
        AddHandler Application.ThreadException, AddressOf Application_ThreadException

        ' Visual styles must be enabled before the first window is created.
        Application.EnableVisualStyles()
        Application.Run(New frm_Main)
    End Sub


    Private Sub CurrentDomain_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        MessageBox.Show(e.ExceptionObject.ToString)
    End Sub

    Private Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        MessageBox.Show("Error: " & e.Exception.ToString, "Error:", MessageBoxButtons.OK, MessageBoxIcon.Stop)
    End Sub
End Module
