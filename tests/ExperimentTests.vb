Public Class ExperimentTests

    ' Shows the listener's window as Start Experiment does and runs the experiment from item 0.
    ' The listener presses the next button of the script (-1 = Start, else the answer's button)
    ' once each time the window enables its responses; the press is queued, so it comes inside
    ' the wait loop's DoEvents, as a listener's would.
    Private Function RunExperiment(ByVal alScript() As Integer) As String
        OnExpShow(glExpType, New Proc.RECT With {.Width = 600, .Height = 500}, 0)
        Dim frm As frmExp = ExpSuite.My.MyProject.Forms.frmExp
        Dim lStep As Integer = 0
        Dim hPress As EventHandler = Sub()
                                         If lStep > UBound(alScript) OrElse Not frm.cmdStart.Enabled Then Exit Sub
                                         Dim cmd As Button = If(alScript(lStep) < 0, frm.cmdStart, frm.acmdResponse(alScript(lStep)))
                                         lStep += 1
                                         frm.BeginInvoke(New MethodInvoker(AddressOf cmd.PerformClick))
                                     End Sub
        AddHandler frm.cmdStart.EnabledChanged, hPress
        RunExperiment = OnStartExperiment(0)
        RemoveHandler frm.cmdStart.EnabledChanged, hPress
        frm.Hide()
    End Function

    <Fact> Public Sub ExperimentStepsTheTargetAndFinishesTheItemAtItsTurnarounds()
        StartWithItemList("Decision Rule", "0", "Turnarounds", "2", "Turnarounds for Calculation", "2", "-down 1-up", "1", "Number of Interleaved Items", "1")
        ItemList.ItemIndex = 0
        ' "Zweiter lauter", "Erster lauter", "Zweiter lauter": steps of 10 % (9 cu), then 7 % (6 cu)
        Assert.Equal("", RunExperiment({-1, 1, -1, 0, -1, 1}))
        With ItemList
            Assert.Equal("40 31 37", .Item(0, "AMPS L"))
            Assert.Equal("40 31 37", .Item(0, "AMPS R"))
            Assert.Equal("1 0 1", .Item(0, "RESPONSES"))
            Assert.Equal("31/31 37/37", .Item(0, "TURNAROUNDS"))
            Assert.Equal("34/34", .Item(0, "THR"))
            Assert.Equal("3/3", .Item(0, "STD"))
            Assert.Equal(clsItemList.Status.FinishedOK, .ItemStatus(0))
        End With
    End Sub

    <Fact> Public Sub ExperimentRefusesMoreTurnaroundsForCalculationThanTurnarounds()
        StartWithItemList("Turnarounds", "2", "Turnarounds for Calculation", "4")
        ItemList.ItemIndex = 0
        Assert.Contains("Number of Turnarounds (2) must not be less than the Number of Turnarounds for Calculation (4)!", RunExperiment({}))
        Assert.Equal("", ItemList.Item(0, "AMPS L"))
    End Sub

End Class
