''' <summary>
''' Checks that starting the program defines the 21 item-list columns and the default settings, with
''' no left-ear electrode parameters built.
''' </summary>
Public Class StartTests

    <Fact> Public Sub StartDefinesColumnsAndDefaultSettings()
        StartProgram()
        With ExpSuite.My.MyProject.Forms.frmMain.grdItems
            Assert.Equal(21, .Columns.Count)
            Assert.Equal("Index", .Columns(0).Name)
            Assert.Equal("Description", .Columns(20).Name)
        End With
        Assert.Equal(0.7, Config.glDecreaseStepSize)
        Assert.Equal(3, Config.glXDown1Up)
        Assert.Equal(80.0F, Config.gsTrapInterval)
        Assert.Equal({"0", "67.5", "90"}, Config.gTargetSipiPhase)
        Assert.Null(gfreqParL)
    End Sub

End Class
