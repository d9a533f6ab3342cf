Module FWintern
    '--------------------------------------------------------------------------------
    ' module FWintern
    '
    ' The program's start, its globals and its helpers
    '--------------------------------------------------------------------------------

    Public ItemList As clsItemList

    'Experiment types (only type 0 is defined)
    Public glExpType As Integer = 0
    Public gszExpTypeNames(0) As String
    Public glExpAFC(0) As Integer
    Public glExpIFC(0) As Integer
    Public glExpMode(0) As frmExp.Modes
    Public gszExpResponseNames(0) As String
    Public gszExpRequestText(0) As String

    'Settings: vfNumeric marks a numeric value, vfMin and vfMax the limits dMin and dMax
    <Flags()> Public Enum VariableFlags
        vfNumeric = 1
        vfMin = 512
        vfMax = 1024
    End Enum

    ' One setting: a constant has varDefault, a variable szDefault (a ";" list). szValue holds the
    ' value that the settings dialog stored last.
    Public Structure ExpSetting
        Dim szName As String
        Dim szDescription As String
        Dim szUnit As String
        Dim Flags As VariableFlags
        Dim dMin As Double
        Dim dMax As Double
        Dim varDefault As Object
        Dim szDefault As String
        Dim szValue As String
    End Structure

    Public gconstExp() As ExpSetting
    Public gvarExp() As ExpSetting

    Public gblnCancel As Boolean

    'Ears: electrodes are 1-based, 0 = none; gfreqParL(lEl - 1) holds the parameters of electrode lEl
    Public Structure ElectrodePar
        Dim sTHR As Single
        Dim sMCL As Single
        Dim lRange As Integer
        Dim lPhDur As Integer
    End Structure

    Public glElectrodeL As Integer
    Public glElectrodeR As Integer
    Public gfreqParL() As ElectrodePar
    Public gfreqParR() As ElectrodePar

    'Offsets (us) and breaks (ms)
    Public glOffsetL As Integer
    Public glOffsetR As Integer
    Public glPreStimBreak As Integer = 500
    Public glInterStimBreak As Integer = 500
    Public glPreStimVisu As Integer = 200
    Public glPostStimVisu As Integer = 200

    Public gblnExpOnTop As Boolean
    Public gblnShowStimulus As Boolean
    Public gblnConnectLeft As Boolean
    Public gblnConnectRight As Boolean
    Public gszStimDir As String = IO.Path.Combine(CurDir(), "stimuli")

    <STAThread()> Public Sub Main()

        Application.EnableVisualStyles()
        Dim szError As String = StartUp()
        If Len(szError) Then MsgBox(szError, MsgBoxStyle.Critical)
        Application.Run(frmMain)

    End Sub

    '--------------------------------------------------------------------------------
    ' Builds the item list on the main window's grid, lets the experiment define its
    ' columns and settings and applies the default settings.
    ' Returns "" on success, otherwise the error text.
    '--------------------------------------------------------------------------------
    Public Function StartUp() As String

        Randomize()
        ItemList = New clsItemList(frmMain.grdItems)
        Events.OnLoad()
        StartUp = frmSettings.LoadDefaults()

    End Function

    Public Function TStr(ByVal var As Object) As String

        If TypeOf var Is String Then Return var
        TStr = Convert.ToString(var, Globalization.CultureInfo.InvariantCulture)

    End Function

    Public Function GetUbound(ByVal arr As Array) As Integer

        If arr Is Nothing Then Return -1
        GetUbound = UBound(arr)

    End Function

    '--------------------------------------------------------------------------------
    ' With lms = 0 stores the current time (ms) in lStart, otherwise waits until
    ' lStart + lms. Returns True when gblnCancel was set.
    '--------------------------------------------------------------------------------
    Public Function WaitHP(ByRef lStart As Long, ByVal lms As Integer) As Boolean

        If lms = 0 Then
            lStart = Now.Ticks \ TimeSpan.TicksPerMillisecond
            Return gblnCancel
        End If

        Do While Now.Ticks \ TimeSpan.TicksPerMillisecond < lStart + lms And Not gblnCancel
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Loop
        WaitHP = gblnCancel

    End Function

    Public Sub PlayWaveOnError()
        Media.SystemSounds.Hand.Play()
    End Sub

End Module

Module Proc
    Public Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Width As Integer
        Dim Height As Integer
    End Structure
End Module
