''' <summary>
''' Copies the values the settings dialog stored into the Config globals. Constants come from fixed
''' indexes of gconstExp and are turned into numbers by Val. Variables come from fixed indexes of
''' gvarExp and are split by GetList into string arrays.
''' </summary>
Module EventsSettings

    '####################################################################
    'Callback of the settings dialog: copies the settings into Config
    '####################################################################
    Public Sub OnSet()

        ' Val reads the leading number and gives 0 for text without one; for an Integer target the
        ' result is rounded half to even, so "2.5" stores 2 and "abc" stores 0.
        glTrapLength = Val(gconstExp(0).szValue)
        glRampOnDuration = Val(gconstExp(1).szValue)
        glRampOffDuration = Val(gconstExp(2).szValue)
        glTrapNumber = Val(gconstExp(3).szValue)
        gsTrapInterval = Val(gconstExp(4).szValue)
        glTimeOut = Val(gconstExp(5).szValue)
        glTurnarounds = Val(gconstExp(6).szValue)
        glTurnaroundsCalc = Val(gconstExp(7).szValue)
        glInitStepSize = Val(gconstExp(8).szValue)
        glMinStepSize = Val(gconstExp(9).szValue)
        glDecreaseStepSize = Val(gconstExp(10).szValue)
        glNrInterleaved = Val(gconstExp(11).szValue)
        glXDown1Up = Val(gconstExp(12).szValue)
        glRefAmpL = Val(gconstExp(13).szValue)
        glRefAmpR = Val(gconstExp(14).szValue)

        gPP = GetList(0)
        gSipiFactor = GetList(1)
        gDecRule = GetList(2)
        gRefPP = GetList(3)
        gRefMD = GetList(4)
        gRefSipiWidth = GetList(5)
        gRefSipiPhase = GetList(6)
        gTargetPP = GetList(7)
        gTargetMD = GetList(8)
        gTargetSipiWidth = GetList(9)
        gTargetSipiPhase = GetList(10)
        gAmpL = GetList(11)
        gAmpR = GetList(12)

    End Sub

    ' The entries of variable lIndex, Nothing when it is empty
    Private Function GetList(ByVal lIndex As Integer) As String()
        ' A value made only of blanks also counts as empty.
        If Len(Trim(gvarExp(lIndex).szValue)) = 0 Then Return Nothing
        ' Entries keep their blanks and empty ones stay, so "1; 2;" gives "1", " 2" and "".
        GetList = Split(gvarExp(lIndex).szValue, ";")
    End Function

End Module
