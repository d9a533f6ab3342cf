''' <summary>
''' Checks that one value out of its limits stops Apply before anything is stored, and that values
''' left in the grid are stored once all of them pass.
''' </summary>
Public Class SettingsTests

    <Fact> Public Sub SettingsOutOfTheirLimitsAreRefusedAndChangeNothing()
        StartProgram()
        Assert.Equal("Trapezoid Interval: 10 is less than its minimum 32.", ApplySettings("Trapezoid Interval", "10", "Turnarounds", "4"))
        Assert.Equal(80.0F, Config.gsTrapInterval)
        Assert.Equal(12, Config.glTurnarounds)
        Assert.Contains("Target SIPI Phase: 200", ApplySettings("Trapezoid Interval", "32", "Target SIPI Phase", "0;200"))
        Assert.Contains("Time Out: ""x""", ApplySettings("Target SIPI Phase", "0", "Time Out", "x"))
        Assert.Equal(3, Config.gTargetSipiPhase.Length)
        Assert.Equal("", ApplySettings("Time Out", "500", "Start Amp L", ""))
        Assert.Equal(32.0F, Config.gsTrapInterval)
        Assert.Equal(4, Config.glTurnarounds)
        ' An empty Start Amp L is not checked and leaves no amplitudes.
        Assert.Null(Config.gAmpL)
    End Sub

End Class
