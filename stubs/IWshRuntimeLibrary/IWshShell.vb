Namespace IWshRuntimeLibrary
    ''' <summary>
    ''' Stand-in for the Windows Script Host's shell object, with the members the suite calls.
    ''' </summary>
    Public Class IWshShell_Class
        Public Function CreateShortcut(ByVal pathLink As String) As Object
            Return New IWshShortcut(pathLink)
        End Function
    End Class

    Public Class IWshShell_ClassClass
        Inherits IWshShell_Class
    End Class

    ''' <summary>
    ''' A shortcut; Save writes a small text file at its path that holds its values.
    ''' </summary>
    Public Class IWshShortcut
        Private ReadOnly pathLink As String
        Public Property TargetPath As String
        Public Property Description As String
        Public Property WorkingDirectory As String

        Friend Sub New(ByVal pathLink As String)
            Me.pathLink = pathLink
        End Sub

        Public Sub Save()
            IO.File.WriteAllLines(pathLink, {"TargetPath=" & TargetPath, "WorkingDirectory=" & WorkingDirectory, "Description=" & Description})
        End Sub
    End Class
End Namespace
