Imports System.Reflection
Imports System.Threading

''' <summary>
''' Drives the forms as a user would: clicks, keys, and the answers to the dialogs and message
''' boxes that open meanwhile.
''' </summary>
Friend Module FormDriver

    ''' <summary>
    ''' Under Mono, xunit's test domain has no separator at the end of its base directory, to
    ''' which the programs append their file names; a program's own domain has one.
    ''' </summary>
    Sub UseProgramFolder()
        Dim setup As AppDomainSetup = GetType(AppDomain).GetProperty("SetupInformationNoCopy", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(AppDomain.CurrentDomain)
        setup.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"
    End Sub

    Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return DirectCast(parent.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>
    ''' Runs action; each window that opens meanwhile is handed to answer once, posted to the
    ''' message loop, so that a window which answer opens in turn is answered too.
    ''' </summary>
    Sub WhileModal(ByVal action As Action, ByVal answer As Action(Of Form))
        Dim seen As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        Using timer As New Windows.Forms.Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           If f.Visible AndAlso seen.Add(f) Then f.BeginInvoke(answer, f)
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
    End Sub

    Sub PressKey(ByVal target As Control, ByVal key As Char)
        GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {New KeyPressEventArgs(key)})
    End Sub

    ''' <summary>
    ''' Runs body on a thread of its own, as the program's UI thread, and rethrows its failure.
    ''' </summary>
    Sub OnUiThread(ByVal body As Action)
        Dim failure As Exception = Nothing
        Dim ui As New Thread(Sub()
                                 Try
                                     body()
                                 Catch ex As Exception
                                     failure = ex
                                 End Try
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub
End Module
