Public Class StimulusTests

    Private Const REF_LEFT As String = "stim_PP500SIPIwi0SIPIph0MD0.3AMperiod8000SIPIfactor1Amp70TrLen600Tr#1TrInt80RampOn150RampOff150_L"

    <Fact> Public Sub CreateAllStimuliWritesReferenceAndTargetFilesOfBothEars()
        StartWithItemList()
        OnCreateAllStimuli()
        Dim aszFiles() As String = Array.ConvertAll(IO.Directory.GetFiles(gszStimDir), Function(sz) IO.Path.GetFileName(sz))
        Array.Sort(aszFiles)
        Assert.Equal({Replace(REF_LEFT, "Amp70", "Amp40"), Replace(REF_LEFT, "Amp70", "Amp40").Replace("_L", "_R"), REF_LEFT, Replace(REF_LEFT, "_L", "_R")}, aszFiles)
        ' amplitude, range, electrode, phase duration, trapezoid length in pulses, pulse period,
        ' offset, ramps in pulses, THR twice, trapezoids, interval in ticks, SIPI width, SIPI period,
        ' rate, MD, SIPI phase
        Assert.Equal("PitchSIPIGen(70, 2, 1, 25, 1200, 500, 0, 300, 300, 10, 10, 1, 680000, 0, 8, 125, 0.3, 0);" & vbCrLf, IO.File.ReadAllText(IO.Path.Combine(gszStimDir, REF_LEFT)))
    End Sub

    <Fact> Public Sub CreateStimSequenceNamesAnElectrodeWithoutParameters()
        StartWithItemList()
        Assert.Equal("", ApplySettings("Electrode Left", "3"))
        Assert.Equal("Left Channel: Signal not specified for electrode 3" & vbCrLf, CreateStimSequence(0, "", "", "", ""))
        Assert.False(IO.Directory.Exists(gszStimDir))
    End Sub

End Class
