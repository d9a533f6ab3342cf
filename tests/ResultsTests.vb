''' <summary>
''' Checks the threshold and spread taken from an item's turnarounds, and the averages over finished
''' items per condition.
''' </summary>
Public Class ResultsTests

    <Fact> Public Sub CalcThrStdTakesTheLastTurnaroundsOfEachEar()
        StartWithItemList("Turnarounds for Calculation", "2")
        ' Only the last two turnarounds of each ear count: left 30 and 50 give 40 and spread 10,
        ' and right 40 and 70 give 55 and 15.
        ItemList.Item(0, "TURNAROUNDS") = "90/90 10/20 30/40 50/70"
        Assert.Equal("", CalcThrStdForItem(0))
        Assert.Equal("40/55", ItemList.Item(0, "THR"))
        Assert.Equal("10/15", ItemList.Item(0, "STD"))
        ItemList.Item(1, "TURNAROUNDS") = "31/31"
        Assert.Equal("Item 2: 1 turnaround(s), 2 needed to calculate THR and STD.", CalcThrStdForItem(1))
        Assert.Equal("", ItemList.Item(1, "THR"))
    End Sub

    <Fact> Public Sub AverageResultsAreTakenPerConditionOverFinishedItems()
        StartWithItemList("Pulse Period", "500;1000")
        With ItemList
            ' Items 0 and 1 average to 40/50 under PP 500; item 2 alone gives 70/80, and
            ' unfinished item 3 is left out.
            .Item(0, "THR") = "30/40"
            .Item(1, "THR") = "50/60"
            .Item(2, "THR") = "70/80"
            .Item(3, "THR") = "99/99"
            For lI As Integer = 0 To 2
                .ItemStatus(lI) = clsItemList.Status.FinishedOK
            Next
        End With
        Dim aszLines() As String = Split(CalcAverageResults(), vbCrLf)
        Assert.Equal(3, aszLines.Length)
        Assert.StartsWith("PP 500, SIPI FACTOR 1, REF PP 8000,", aszLines(0))
        Assert.EndsWith(", START AMP R 40: THR 40/50 (2 item(s))", aszLines(0))
        Assert.StartsWith("PP 1000,", aszLines(1))
        Assert.EndsWith(": THR 70/80 (1 item(s))", aszLines(1))
    End Sub

End Class
