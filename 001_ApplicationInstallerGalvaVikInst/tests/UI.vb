''' <summary>
''' Answers the windows that the code under test opens modally: while the action runs, a timer hands
''' each step in turn the top-most open window. A window still open once the steps are used up fails the test.
''' </summary>
Module UI
    Public Sub Run(ByVal action As Action, ByVal ParamArray steps As Action(Of Form)())
        Dim pending As New Queue(Of Action(Of Form))(steps)
        Dim failure As Exception = Nothing
        Dim idleTicks As Integer = 0
        Dim timer As New Timer()
        timer.Interval = 300
        ' A step runs after its tick returns, so that the timer goes on ticking in the windows it opens.
        AddHandler timer.Tick,
            Sub()
                If Application.OpenForms.Count = 0 Then Return
                Dim form As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                If pending.Count = 0 Then
                    idleTicks += 1
                    If idleTicks < 20 Then Return
                    pending.Enqueue(Sub(f) Assert.Fail("Unexpected window: " + f.Text))
                End If
                Dim [step] As Action(Of Form) = pending.Dequeue()
                form.BeginInvoke(New MethodInvoker(
                    Sub()
                        Try
                            [step](form)
                        Catch ex As Exception
                            If failure Is Nothing Then failure = ex
                            pending.Clear()
                            For i As Integer = Application.OpenForms.Count - 1 To 0 Step -1
                                Application.OpenForms(i).Close()
                            Next
                        End Try
                    End Sub))
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        If failure IsNot Nothing Then Throw failure
        Assert.Empty(pending)
    End Sub

    ''' <summary>A control of the window by its name.</summary>
    Public Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return CType(form.Controls(name), T)
    End Function

    Public Sub Click(ByVal form As Form, ByVal name As String)
        Find(Of Button)(form, name).PerformClick()
    End Sub

    ''' <summary>A step that checks a message box's caption and closes it.</summary>
    Public Function Message(ByVal caption As String) As Action(Of Form)
        Return Sub(form)
                   Assert.Equal(caption, form.Text)
                   form.Close()
               End Sub
    End Function
End Module
