''' <summary>
''' Runs whole experiments over a two-item list, with a timer playing the subject, and checks what
''' is stored and returned. RunExperiment resets the program, applies the settings, builds the items
''' and shows the experiment screen before it starts. The timer then takes a step only when the
''' screen is ready for that kind of step.
''' </summary>
Public Class ExperimentTests

    ' Shows the experiment over two items and runs it; the subject's steps are taken one after the
    ' other, each once the screen takes it: (True) a response key, (False) a button.
    Private Function RunExperiment(ByVal ParamArray varSteps() As Object) As String
        Dim lStep As Integer
        Dim tmrSubject As New Timer With {.Interval = 20}
        Dim rectPos As New RECT With {.Width = 800, .Height = 600}

        StartProgram()
        ApplySettings("Condition", "C", "Target ITD", "0;300")
        OnCreateItemList()
        OnExpShow(0, rectPos)
        AddHandler tmrSubject.Tick, Sub()
                                        ' A step waits while the run is not accepted, or while its
                                        ' kind does not match whether responses are accepted: an
                                        ' Integer is a key, anything else a button.
                                        If lStep > UBound(varSteps) OrElse Not frmExp.mblnAcceptRun OrElse frmExp.mblnAcceptResponse <> (TypeOf varSteps(lStep) Is Integer) Then Exit Sub
                                        If TypeOf varSteps(lStep) Is Integer Then frmExp.frmExp_KeyDown(Nothing, New KeyEventArgs(varSteps(lStep))) Else varSteps(lStep).PerformClick()
                                        lStep = lStep + 1
                                    End Sub
        tmrSubject.Start()
        RunExperiment = OnStartExperiment(0)
        tmrSubject.Stop()
    End Function

    <Fact>
    Public Sub ExperimentStoresTheResponses()
        Assert.Equal("", RunExperiment(frmExp.btnStart, Asc("5"), frmExp.btnNext, 220))
        Assert.Equal("Experiment finished.", frmMain.lblStatus.Text)
        Assert.Equal("0", ItemList.Item(0, "Response"))
        Assert.Equal("15", ItemList.Item(1, "Response"))
        Assert.Equal(0, frmExp.tblResponses.Controls.OfType(Of Button).Count)
    End Sub

    <Fact>
    Public Sub StopEndsTheExperiment()
        Assert.Equal("Experiment Canceled", RunExperiment(frmExp.btnStop))
    End Sub

    <Fact>
    Public Sub ScreenNeedsAResponse()
        ' Init is expected to refuse this set-up with a message.
        Assert.NotEqual("", frmExp.Init(3, 0, 1, 0))
    End Sub

End Class
