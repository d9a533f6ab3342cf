Public Class ExperimentTests

    ' Orders of the intervals ("R T" or "T R") as the main window's status showed them to each answer
    Private maszOrders As New List(Of String)

    ' Shows the listener's window as Start Experiment does and runs the experiment from item 0.
    ' The listener presses the next button of the script (-1 = Start, 1 = the target's interval,
    ' 0 = the reference's) once each time the window enables its responses; the press is queued,
    ' so it comes inside the wait loop's DoEvents, as a listener's would.
    Private Function RunExperiment(ByVal alScript() As Integer) As String
        OnExpShow(glExpType, New Proc.RECT With {.Width = 600, .Height = 500}, 0)
        Dim frm As frmExp = ExpSuite.My.MyProject.Forms.frmExp
        Dim lblStatus As Label = ExpSuite.My.MyProject.Forms.frmMain.Controls.OfType(Of Label)().Single()
        Dim lStep As Integer = 0
        Dim hPress As EventHandler = Sub()
                                         If lStep > UBound(alScript) OrElse Not frm.cmdStart.Enabled Then Exit Sub
                                         Dim cmd As Button = frm.cmdStart
                                         If alScript(lStep) >= 0 Then
                                             maszOrders.Add(If(lblStatus.Text.Contains("(T R)"), "T R", "R T"))
                                             cmd = frm.acmdResponse(alScript(lStep) Xor If(maszOrders.Last() = "T R", 1, 0))
                                         End If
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
        ' The same seed each run: this one puts the reference first, first and second
        Rnd(-1)
        Randomize(1)
        ' Target louder, reference louder, target louder: steps of 10 % (9 cu), then 7 % (6 cu)
        Assert.Equal("", RunExperiment({-1, 1, -1, 0, -1, 1}))
        Assert.Equal({"R T", "R T", "T R"}, maszOrders)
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
