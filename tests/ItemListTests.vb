''' <summary>
''' Checks the item list built from the settings: the items the defaults give, the check that flags
''' and rounds a reference pulse period, and the order in which NextItem hands out interleaved
''' items.
''' </summary>
Public Class ItemListTests

    <Fact> Public Sub CreateItemListMakesOneItemPerCombination()
        StartWithItemList()
        With ItemList
            Assert.Equal(2, .ItemCount)
            For lI As Integer = 0 To 1
                Assert.Equal(TStr(lI + 1), .Item(lI, "INDEX"))
                Assert.Equal(TStr(lI), .Item(lI, "DEC. RULE"))
                Assert.Equal("500", .Item(lI, "PP"))
                Assert.Equal("8000", .Item(lI, "Ref PP"))
                Assert.Equal("0.3", .Item(lI, "TARGET MD"))
                Assert.Equal("0", .Item(lI, "TARGET SIPI PHASE"))
                Assert.Equal("40", .Item(lI, "START AMP R"))
                Assert.Equal(clsItemList.Status.Fresh, .ItemStatus(lI))
            Next
        End With
    End Sub

    <Fact> Public Sub CheckItemListFlagsFlagsAndRoundsAPeriodThatIsNoMultiple()
        StartWithItemList("Pulse Period", "100", "Reference Pulse Period", "250", "Target Pulse Period", "300")
        Dim szError As String = CheckItemListFlags(0)
        Assert.StartsWith("Line 1:", szError)
        Assert.Contains("Reference PP has to be an integer multiple of the Pulse Period.", szError)
        Assert.DoesNotContain("Target PP", szError)
        ' 250 is no multiple of 100 and is stored as 200, so a second check passes; Target PP 300
        ' is a multiple and goes unflagged.
        Assert.Equal("200", ItemList.Item(0, "REF PP"))
        Assert.Equal("", CheckItemListFlags(0))
    End Sub

    <Fact> Public Sub NextItemInterleavesTheFirstUnfinishedItems()
        StartWithItemList("Pulse Period", "500;1000")
        With ItemList
            .ItemIndex = 0
            ' With two items interleaved, the index alternates between the first two unfinished
            ' items; False means items remain.
            Assert.False(.NextItem(2, -1))
            Assert.Equal(1, .ItemIndex)
            Assert.False(.NextItem(2, -1))
            Assert.Equal(0, .ItemIndex)
            .ItemStatus(0) = clsItemList.Status.FinishedOK
            .ItemStatus(1) = clsItemList.Status.FinishedError
            ' Finished items, including those finished with an error, are skipped: two pulse
            ' periods times the two items per period make four items.
            Assert.False(.NextItem(2, -1))
            Assert.Equal(2, .ItemIndex)
            Assert.False(.NextItem(1, -1))
            Assert.Equal(2, .ItemIndex)
            .ItemStatus(2) = clsItemList.Status.FinishedOK
            .ItemStatus(3) = clsItemList.Status.FinishedOK
            Assert.True(.NextItem(2, -1))
        End With
    End Sub

End Class
