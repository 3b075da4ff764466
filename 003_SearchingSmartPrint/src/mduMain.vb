''' <summary>
''' Creates a ProcessPrint and hands the program's run to its StartServer.
''' </summary>
Module mduMain
    Public Sub Main()
        Dim objProcess As New ProcessPrint
        objProcess.StartServer()
    End Sub
End Module
