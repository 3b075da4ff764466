Imports System.Reflection
Imports System.Threading

''' <summary>
''' Drives the forms as a user would: clicks, keys, and the answers to the dialogs and message
''' boxes that open meanwhile.
''' </summary>
Friend Module FormDriver
    Private AnswerFailure As Exception

    ''' <summary>
    ''' The tests run in the test host's own domain (xunit.runner.json: an unloaded test domain
    ''' can hang under Mono), whose base directory is the host's: the programs find their files in
    ''' their base directory, so it is pointed at this folder, with the separator at its end that a
    ''' program's own base directory has.
    ''' </summary>
    Sub UseProgramFolder()
        Dim setup As AppDomainSetup = GetType(AppDomain).GetProperty("SetupInformationNoCopy", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(AppDomain.CurrentDomain)
        setup.ApplicationBase = IO.Path.GetDirectoryName(GetType(FormDriver).Assembly.Location) & "/"
    End Sub

    Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return DirectCast(parent.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>
    ''' Runs action; each window that opens meanwhile is handed to answer once, posted to the
    ''' message loop, so that a window which answer opens in turn is answered too. A window is
    ''' answered from the tick after the one that first sees it, once its Load has ended. When answer
    ''' fails, the windows opened meanwhile are closed, and its failure is thrown by OnUiThread.
    ''' </summary>
    Sub WhileModal(ByVal action As Action, ByVal answer As Action(Of Form))
        Dim seen As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        Dim pending As New HashSet(Of Form)
        Dim opened As New List(Of Form)
        Using timer As New Windows.Forms.Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           If f.Visible AndAlso Not seen.Contains(f) AndAlso Not pending.Add(f) Then
                                               seen.Add(f)
                                               opened.Insert(0, f)
                                               f.BeginInvoke(New Action(Sub()
                                                                            Try
                                                                                answer(f)
                                                                            Catch ex As Exception
                                                                                AnswerFailure = If(AnswerFailure, ex)
                                                                                opened.ForEach(Sub(o) o.Close())
                                                                                Application.ExitThread()
                                                                            End Try
                                                                        End Sub))
                                           End If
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
    ''' Runs body on a thread of its own, as the program's UI thread, and rethrows its failure or
    ''' that of an answer. After an answer has failed the thread is given a few seconds to end and
    ''' is then aborted: under Mono a message loop can miss its end when a closing window calls
    ''' DoEvents.
    ''' </summary>
    Sub OnUiThread(ByVal body As Action)
        Dim failure As Exception = Nothing
        AnswerFailure = Nothing
        Dim ui As New Thread(Sub()
                                 Try
                                     body()
                                 Catch ex As Exception
                                     failure = ex
                                 End Try
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Dim waits As Integer = 0
        While Not ui.Join(500)
            If AnswerFailure IsNot Nothing Then waits += 1
            If waits = 6 Then ui.Abort()
        End While
        failure = If(AnswerFailure, failure)
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub
End Module
