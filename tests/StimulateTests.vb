''' <summary>
''' Checks stimulating a selected item through the lines the output module prints for each played
''' pair: the reference first, then the target, and nothing when the item's check fails.
''' </summary>
Public Class StimulateTests

    ' Runs the command with the console captured; returns the lines played
    Private Function Stimulate(ByVal lRow As Integer, ByRef szError As String) As String()
        Dim swOut As New IO.StringWriter
        Dim twConsole As IO.TextWriter = Console.Out
        Console.SetOut(swOut)
        Try
            szError = OnStimulateSelected(lRow, 0, "", "")
        Finally
            ' The console is restored in Finally, so a failing call still leaves it to later
            ' tests.
            Console.SetOut(twConsole)
        End Try
        Return Split(swOut.ToString().Trim(), vbLf)
    End Function

    <Fact> Public Sub StimulateSelectedPlaysReferenceThenTarget()
        StartWithItemList()
        Dim szError As String = ""
        Dim aszPlayed() As String = Stimulate(1, szError)
        Assert.Equal("", szError)
        Assert.Equal(2, aszPlayed.Length)
        ' The reference plays at amplitude 70, and the target at the item's START AMP R of 40.
        Assert.Matches("^Output: playing L=stim_\S*Amp70\S*_L R=stim_\S*Amp70\S*_R$", aszPlayed(0))
        Assert.Matches("^Output: playing L=stim_\S*Amp40\S*_L R=stim_\S*Amp40\S*_R$", aszPlayed(1))
    End Sub

    <Fact> Public Sub StimulateSelectedRefusesAReferencePeriodThatIsNoMultiple()
        StartWithItemList("Reference Pulse Period", "750")
        Dim szError As String = ""
        Dim aszPlayed() As String = Stimulate(0, szError)
        Assert.StartsWith("Stimulate Selected Item: Line 1:" & vbCrLf & "Reference PP has to be an integer multiple of the Pulse Period.", szError)
        ' Nothing printed splits into one empty string.
        Assert.Equal({""}, aszPlayed)
    End Sub

End Class
