' The tests share the program's globals, so they run one after the other.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Program
    '--------------------------------------------------------------------------------
    ' Starts the program as Sub Main does, without its message loop, and enters
    ' settings in its settings dialog. Each test starts it anew: the default form
    ' instances belong to the thread that runs the test.
    '--------------------------------------------------------------------------------

    ' The ears of the tests: one electrode each with THR 10, MCL 100, Range 2, Phase Duration 25
    Public ReadOnly gaszEars() As String = {"Electrode Left", "1", "Electrode Right", "1", "THR Left", "10", "MCL Left", "100", "Range Left", "2", "Phase Duration Left", "25", "THR Right", "10", "MCL Right", "100", "Range Right", "2", "Phase Duration Right", "25"}

    Public Sub StartProgram()
        Assert.Equal("", StartUp())
        gszStimDir = IO.Path.Combine(IO.Path.GetTempPath(), "expsuite-" & Guid.NewGuid().ToString("N"))
        glPreStimBreak = 1
        glInterStimBreak = 1
        glPreStimVisu = 1
        glPostStimVisu = 1
    End Sub

    ' Enters each name's value in the settings dialog and applies them as its OK does
    Public Function ApplySettings(ByVal ParamArray aszNameValue() As String) As String
        Dim frm As frmSettings = ExpSuite.My.MyProject.Forms.frmSettings
        For lI As Integer = 0 To UBound(aszNameValue) Step 2
            Dim lFound As Integer = 0
            For Each row As DataGridViewRow In frm.grdSettings.Rows
                If row.Cells(0).Value = aszNameValue(lI) Then
                    row.Cells(1).Value = aszNameValue(lI + 1)
                    lFound += 1
                End If
            Next
            Assert.Equal(1, lFound)
        Next
        Return frm.Apply()
    End Function

    ' The program started with both ears set, other settings as given, and its item list made
    Public Sub StartWithItemList(ByVal ParamArray aszNameValue() As String)
        StartProgram()
        Assert.Equal("", ApplySettings(gaszEars))
        Assert.Equal("", ApplySettings(aszNameValue))
        Assert.Equal(0, OnCreateItemList())
    End Sub

End Module
