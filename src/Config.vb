Module Config
    '--------------------------------------------------------------------------------
    ' module Config
    '
    ' The experiment's settings as the code reads them, set by EventsSettings.OnSet:
    ' the constants (gconstExp) and the variables' lists (gvarExp, Nothing when empty)
    '--------------------------------------------------------------------------------

    'Constants
    Public glTrapLength As Integer
    Public glRampOnDuration As Integer
    Public glRampOffDuration As Integer
    Public glTrapNumber As Integer
    Public gsTrapInterval As Single
    Public glTimeOut As Integer
    Public glTurnarounds As Integer
    Public glTurnaroundsCalc As Integer
    Public glInitStepSize As Integer
    Public glMinStepSize As Integer
    Public glDecreaseStepSize As Double
    Public glNrInterleaved As Integer
    Public glXDown1Up As Integer
    Public glRefAmpL As Integer
    Public glRefAmpR As Integer

    'Variables
    Public gPP() As String
    Public gSipiFactor() As String
    Public gDecRule() As String
    Public gRefPP() As String
    Public gRefMD() As String
    Public gRefSipiWidth() As String
    Public gRefSipiPhase() As String
    Public gTargetPP() As String
    Public gTargetMD() As String
    Public gTargetSipiWidth() As String
    Public gTargetSipiPhase() As String
    Public gAmpL() As String
    Public gAmpR() As String

End Module
