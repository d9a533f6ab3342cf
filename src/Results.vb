Module Results
    '--------------------------------------------------------------------------------
    ' module Results
    '
    ' THR and STD of an item from its turnarounds, and the entries of the main
    ' window's result list
    '--------------------------------------------------------------------------------

    ' The columns that make a condition: all from PP to START AMP R but DEC. RULE
    Private ReadOnly maszCondition() As String = {"PP", "SIPI FACTOR", "REF PP", "REF MD", "REF SIPI WIDTH", "REF SIPI PHASE", "TARGET PP", "TARGET MD", "TARGET SIPI WIDTH", "TARGET SIPI PHASE", "START AMP L", "START AMP R"}

    '--------------------------------------------------------------------------------
    ' THR and STD ("L/R") of item lIndex: the mean and the standard deviation of the
    ' last Config.glTurnaroundsCalc turnarounds of each ear.
    ' Returns "" on success, otherwise the error text.
    '--------------------------------------------------------------------------------
    Public Function CalcThrStdForItem(ByVal lIndex As Integer) As String

        Dim aszTurn() As String = Split(Trim(ItemList.Item(lIndex, "TURNAROUNDS")), " ")
        Dim lCount As Integer = UBound(aszTurn) + 1
        Dim lN As Integer = Config.glTurnaroundsCalc
        Dim aszThr(1), aszStd(1) As String
        Dim lI, lEar As Integer

        If Len(aszTurn(0)) = 0 Then lCount = 0
        If lCount < lN Then Return "Item " & TStr(lIndex + 1) & ": " & TStr(lCount) & " turnaround(s), " & TStr(lN) & " needed to calculate THR and STD."

        Dim adAmp(1, lN - 1) As Double
        For lI = 0 To lN - 1
            Dim aszAmp() As String = Split(aszTurn(lCount - lN + lI), "/")
            adAmp(0, lI) = Val(aszAmp(0))
            adAmp(1, lI) = Val(aszAmp(UBound(aszAmp)))
        Next

        For lEar = 0 To 1
            Dim dMean As Double = 0
            Dim dVar As Double = 0
            For lI = 0 To lN - 1
                dMean += adAmp(lEar, lI)
            Next
            dMean /= lN
            For lI = 0 To lN - 1
                dVar += (adAmp(lEar, lI) - dMean) ^ 2
            Next
            aszThr(lEar) = TStr(dMean)
            aszStd(lEar) = TStr(Math.Sqrt(dVar / lN))
        Next

        ItemList.Item(lIndex, "THR") = Join(aszThr, "/")
        ItemList.Item(lIndex, "STD") = Join(aszStd, "/")
        CalcThrStdForItem = ""

    End Function

    '--------------------------------------------------------------------------------
    ' For each condition, the mean THR ("L/R") of its items that finished OK
    '--------------------------------------------------------------------------------
    Public Function CalcAverageResults() As String

        Dim aszCond As New List(Of String)
        Dim adThr As New List(Of Double()) 'sum left, sum right, number of items
        Dim lI, lCond As Integer
        Dim szResult As String = ""

        For lI = 0 To ItemList.ItemCount - 1
            Dim szCond As String = ""
            For Each szCol As String In maszCondition
                szCond &= IIf(Len(szCond), ", ", "") & szCol & " " & ItemList.Item(lI, szCol)
            Next
            lCond = aszCond.IndexOf(szCond)
            If lCond < 0 Then
                aszCond.Add(szCond)
                adThr.Add(New Double(2) {})
                lCond = aszCond.Count - 1
            End If
            If ItemList.ItemStatus(lI) = clsItemList.Status.FinishedOK Then
                Dim aszThr() As String = Split(ItemList.Item(lI, "THR"), "/")
                adThr(lCond)(0) += Val(aszThr(0))
                adThr(lCond)(1) += Val(aszThr(UBound(aszThr)))
                adThr(lCond)(2) += 1
            End If
        Next

        For lCond = 0 To aszCond.Count - 1
            szResult &= aszCond(lCond) & ": "
            If adThr(lCond)(2) = 0 Then
                szResult &= "no item finished" & vbCrLf
            Else
                szResult &= "THR " & TStr(adThr(lCond)(0) / adThr(lCond)(2)) & "/" & TStr(adThr(lCond)(1) / adThr(lCond)(2)) & " (" & TStr(adThr(lCond)(2)) & " item(s))" & vbCrLf
            End If
        Next
        CalcAverageResults = szResult

    End Function

    '--------------------------------------------------------------------------------
    ' Carries out entry lEntry of the result list for the items alRows
    '--------------------------------------------------------------------------------
    Public Sub ShowResult(ByVal lEntry As Integer, ByVal alRows() As Integer)

        Dim szError As String = ""

        Select Case lEntry
            Case 0
                MsgBox(CalcAverageResults(), MsgBoxStyle.Information, "Average Results")
            Case 1
                Dim frm As New frmPlot(alRows)
                frm.Show()
            Case 2
                For Each lRow As Integer In alRows
                    Dim szItemError As String = CalcThrStdForItem(lRow)
                    If Len(szItemError) Then szError &= szItemError & vbCrLf
                Next
                If Len(szError) Then MsgBox(szError, MsgBoxStyle.Exclamation, "Re-Calc. THR, STD")
        End Select

    End Sub

End Module
