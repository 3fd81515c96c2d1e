<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the plug-ins on one Windows Forms thread with its own message loop, as the host does.
''' </summary>
Module Ui
    Private Pump As Form

    ''' <summary>
    ''' A file of this repository, from the test's output folder.
    ''' </summary>
    Function RepoFile(ByVal ParamArray parts() As String) As String
        Return IO.Path.GetFullPath(IO.Path.Combine({AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."}.Concat(parts).ToArray()))
    End Function

    Function OnUi(Of T)(ByVal work As Func(Of T)) As T
        If Pump Is Nothing Then
            Dim ready As New Threading.ManualResetEvent(False)
            Dim loopThread As New Threading.Thread(Sub()
                                                       Pump = New Form
                                                       Dim handle As IntPtr = Pump.Handle
                                                       ready.Set()
                                                       Application.Run()
                                                   End Sub)
            loopThread.IsBackground = True
            loopThread.Start()
            ready.WaitOne()
        End If
        Return CType(Pump.Invoke(work), T)
    End Function

    Sub OnUi(ByVal work As Action)
        OnUi(Function()
                 work()
                 Return True
             End Function)
    End Sub

    ''' <summary>
    ''' Answers the next dialog named formName: edit changes it, then its button named button is
    ''' clicked.
    ''' </summary>
    Sub AnswerDialog(ByVal formName As String, ByVal button As String, Optional ByVal edit As Action(Of Form) = Nothing)
        Dim poll As New Timer With {.Interval = 20}
        AddHandler poll.Tick, Sub()
                                  For Each open As Form In Application.OpenForms
                                      If open.Name = formName AndAlso open.Visible Then
                                          poll.Stop()
                                          If edit IsNot Nothing Then edit(open)
                                          CType(open.Controls(button), Button).PerformClick()
                                          Exit For
                                      End If
                                  Next
                              End Sub
        poll.Start()
    End Sub
End Module
