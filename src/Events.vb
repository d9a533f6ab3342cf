' Sets up and runs an adaptive two-interval comparison between a reference and a target stimulus,
' with its parameters kept as rows of a shared item list. OnLoad defines the item-list columns,
' the constants and variables shown in the settings, and the settings callback. OnCreateItemList
' expands the global parameter arrays into one item per combination. OnExpShow prepares the
' response form. OnStartExperiment runs the staircase: each trial takes amplitudes from the item's
' stored history, plays reference and target in random order, and appends the answer and any
' turnaround to the item's columns. Column text is the shared state, so names defined in OnLoad
' must match the upper-case names read later.
Imports System.Math

Module Events

    ''' <summary>
    ''' Writes the experiment description into slot 0 of the global experiment tables, then rebuilds
    ''' the item-list columns and the INI constant and variable tables, and registers the settings
    ''' callback. It has to run before OnCreateItemList or OnStartExperiment, because both read and
    ''' write these columns by name.
    ''' </summary>
    Public Sub OnLoad()

        'Setting Experiment ITEMLIST
        gszExpTypeNames(0) = "Adaptive Loudness Balancing, SIPI"
        ' Two response alternatives. OnExpShow sizes its button and key arrays with this count as
        ' AFC - 1 upper bound, which gives indices 0 and 1.
        glExpAFC(0) = 2
        glExpIFC(0) = 2
        glExpMode(0) = frmExp.Modes.EXPERIMENT
        ' Two labels separated by ';'. OnExpShow splits them into one label per response button.
        gszExpResponseNames(0) = "Erster lauter;Zweiter lauter"
        gszExpRequestText(0) = "Welcher Ton war lauter?"

        With ItemList

            ' Reset drops any earlier column setup, so the AddCol calls below define the whole
            ' column set and its order.
            .Reset()

            'Adaptive General
            .AddCol("Index", clsItemList.ItemListFlags.ifInteger, , , )
            ' Several columns pass raw integers cast to ItemListFlags instead of named members;
            ' clsItemList interprets them, so change them only together with its flag definition.
            .AddCol("PP", CType(515, clsItemList.ItemListFlags), "us", 1, )
            .AddCol("SIPI Factor", clsItemList.ItemListFlags.ifNumeric, , , )
            ' Decision rule column. OnStartExperiment turns its 0 or 1 into a step sign of -1 or
            ' +1 and also adds it into the parity test that scores each answer.
            .AddCol("Dec. Rule", CType(1555, clsItemList.ItemListFlags), , , 1)

            'Reference
            .AddCol("Ref PP", CType(19, clsItemList.ItemListFlags), "us", 1, )
            .AddCol("Ref MD", CType(1539, clsItemList.ItemListFlags), , , 1)
            .AddCol("Ref SIPI Width", CType(1539, clsItemList.ItemListFlags), "%", , 100)
            .AddCol("Ref SIPI Phase", CType(1539, clsItemList.ItemListFlags), "deg", , 180)

            'Target
            .AddCol("Target PP", CType(19, clsItemList.ItemListFlags), "us", 1, )
            .AddCol("Target MD", CType(1539, clsItemList.ItemListFlags), , , 1)
            .AddCol("Target SIPI Width", CType(1539, clsItemList.ItemListFlags), "%", , 100)
            .AddCol("Target SIPI Phase", CType(1539, clsItemList.ItemListFlags), "deg", , 180)

            'Amplitude
            .AddCol("Start Amp L", CType(1555, clsItemList.ItemListFlags), "cu", -1, 127)
            .AddCol("Start Amp R", CType(1555, clsItemList.ItemListFlags), "cu", -1, 127)
            ' Amps L, Amps R, Responses and Turnarounds hold space-separated histories.
            ' OnStartExperiment appends to them on every trial and splits them again the next time
            ' the item comes up.
            .AddCol("Amps L", CType(4115, clsItemList.ItemListFlags), , , )
            .AddCol("Amps R", CType(4115, clsItemList.ItemListFlags), , , )
            .AddCol("Responses", CType(4115, clsItemList.ItemListFlags), , , )
            .AddCol("Turnarounds", clsItemList.ItemListFlags.ifVectorized, , , )
            ' Thr and Std are cleared while an item is still Fresh and are filled by
            ' CalcThrStdForItem once the item reaches the configured number of turnarounds.
            .AddCol("Thr", clsItemList.ItemListFlags.ifString, , , )
            .AddCol("Std", clsItemList.ItemListFlags.ifString, , , )
            ' Description gathers notes such as MCL hits and stimulus-creation errors, each new
            ' note placed in front of the older text.
            .AddCol("Description", clsItemList.ItemListFlags.ifString, , , )

        End With


        '####################################################################
        'Setting Result Tab
        '####################################################################
        frmMain.SetResultList("Show Average Results;Plot Staircase [selected item(s)];Re-Calc. THR, STD [selected item(s)]")


        '####################################################################
        'Setting Experiment CONSTANTS in INI Variables
        '####################################################################
        ReDim gconstExp(14)

        'Adaptive General
        With gconstExp(0)
            ' ReDim gconstExp(14) gives 15 entries, indices 0 through 14, so adding a constant
            ' also means raising that bound.
            .szName = "Trapezoid Length"
            .szDescription = "Sets the length of each trapezoid in the stimulus."
            .szUnit = "ms"
            .Flags = CType(1555, VariableFlags)
            .dMax = 2500
            .dMin = 1
            .varDefault = "600"
        End With

        With gconstExp(1)
            .szName = "Ramp On Duration"
            .szDescription = "Sets the duration of the fade in ramp of the stimulus."
            .szUnit = "ms"
            .Flags = CType(1555, VariableFlags)
            .dMax = 2500
            .dMin = 1
            .varDefault = "150"
        End With

        With gconstExp(2)
            .szName = "Ramp Off Duration"
            .szDescription = "Sets the duration of fade out ramp in the stimulus."
            .szUnit = "ms"
            .Flags = CType(1555, VariableFlags)
            .dMax = 2500
            .dMin = 1
            .varDefault = "150"
        End With

        With gconstExp(3)
            .szName = "Trapezoid Number"
            .szDescription = "Sets the number of trapezoids in the stimulus."
            .szUnit = ""
            .Flags = CType(1555, VariableFlags)
            .dMax = 1000
            .dMin = 1
            .varDefault = "1"
        End With

        With gconstExp(4)
            .szName = "Trapezoid Interval"
            ' dMin and dMax below enforce the 32 to 1000 ms range given in the description text.
            .szDescription = "Sets the interval (period) of the trapezoids in the stimulus. Must be between 32 and 1000 ms."
            .szUnit = "ms"
            .Flags = CType(1539, VariableFlags)
            .dMax = 1000
            .dMin = 32
            .varDefault = "80"
        End With

        With gconstExp(5)
            .szName = "Time Out"
            .szDescription = "Time out."
            .szUnit = "ms"
            .Flags = CType(1539, VariableFlags)
            .dMax = 1000
            .dMin = 1
            .varDefault = "600"
        End With

        With gconstExp(6)
            .szName = "Turnarounds"
            .szDescription = "Sets the number of Turnarounds for every item."
            ' No dMax is set for the turnaround counts. OnStartExperiment itself rejects values
            ' below 1, and a calculation count larger than this total.
            .Flags = CType(531, VariableFlags)
            .dMin = 1
            .varDefault = "12"
        End With

        With gconstExp(7)
            .szName = "Turnarounds for Calculation"
            ' With the defaults 12 and 8, the checks in OnStartExperiment pass. An odd value here
            ' makes it ask for confirmation before the first trial.
            .szDescription = "Sets the number of Turnarounds used for threshold calculation. It is recommended to use an even number!"
            .Flags = CType(531, VariableFlags)
            .dMin = 1
            .varDefault = "8"
        End With

        With gconstExp(8)
            ' With the defaults 10, 2 and 0.7, OnStartExperiment uses 10% before any turnaround,
            ' 7% after one, 4.9% after two, 3.43% after three and 2.401% after four. From the
            ' fifth on it uses 2%, because 10 * 0.7^5 = 1.68 falls below the minimum.
            .szName = "Initial Step Size"
            .szDescription = "Step size for adaptive procedure. (Initial value, will be decreased with Factor at every Turnaround.)"
            .szUnit = "% of DR"
            .Flags = CType(515, VariableFlags)
            .varDefault = "10"
            .dMin = 1
        End With

        With gconstExp(9)
            .szName = "Min. Step Size"
            .szDescription = "Minimal Step size for adaptive procedure. (Initial value will be decreased with percentage of dynamic range until it reaches Min. Step Size Value.)"
            .szUnit = "% of DR"
            .Flags = CType(531, VariableFlags)
            .varDefault = "2"
            .dMin = 1
        End With

        With gconstExp(10)
            .szName = "Factor to decrease Step Size"
            ' A factor of 0 gives a step of 0 once there is a turnaround, which the Min. Step Size
            ' floor then raises. OnStartExperiment rejects only values above 1.
            .szDescription = "Initial value will be decreased with that Factor at every Turnaround. If value is '0' Step Size will jump to Min. Value after first Turnaround. If value is '1' Step Size will not deviate from Initial Step Size."
            .Flags = CType(1539, VariableFlags)
            .varDefault = "0.7"
            .dMin = 0
            .dMax = 1
        End With

        With gconstExp(11)
            .szName = "Number of Interleaved Items"
            .szDescription = "1: No interleaving; enter a high value like '1e9' to interleave all items"
            ' Passed as the first argument to ItemList.NextItem after every trial in
            ' OnStartExperiment.
            .Flags = CType(528, VariableFlags)
            .dMin = 1
            .varDefault = "2"
        End With

        With gconstExp(12)
            .szName = "-down 1-up"
            ' Read as lXDown1Up. With 3, a turnaround is logged when exactly three answers stored
            ' as 1 follow a 0, or when a 0 follows three answers stored as 1.
            .szDescription = "Number of correct intervals in a row for a step down (decision rule: 0) or for a step up (decision rule: 1). Used in adaptive procedure only."
            .Flags = CType(531, VariableFlags)
            .dMin = 1
            .varDefault = "3"
        End With

        'Amplitude
        With gconstExp(13)
            ' Bounds -1 to 127 and the unit 'cu' match those of the Start Amp item-list columns.
            .szName = "Reference Amplitude Left"
            .szDescription = "Sets the reference amplitude for the left ear."
            .szUnit = "cu"
            .Flags = CType(1555, VariableFlags)
            .varDefault = "70"
            .dMin = -1
            .dMax = 127
        End With

        With gconstExp(14)
            .szName = "Reference Amplitude Right"
            .szDescription = "Sets the reference amplitude for the right ear."
            .szUnit = "cu"
            .Flags = CType(1555, VariableFlags)
            .varDefault = "70"
            .dMin = -1
            .dMax = 127
        End With

        '####################################################################
        'Setting Experiment VARIABLES in INI Variables
        '####################################################################
        ReDim gvarExp(12)

        'Adaptive General
        With gvarExp(0)
            ' ReDim gvarExp(12) gives 13 entries, indices 0 to 12. Defaults may list several
            ' options separated by ';', as the decision rule and target defaults do.
            .szName = "Pulse Period"
            .szDescription = "Sets the period of pulses in the pulse train."
            .szUnit = "us"
            .Flags = CType(307, VariableFlags)
            .szDefault = "500"
        End With

        With gvarExp(1)
            .szName = "SIPI Factor"
            .szDescription = "Factor linking the pulse periods and the SIPI periods."
            .Flags = VariableFlags.vfNumeric
            .szDefault = "1"
        End With

        With gvarExp(2)
            .szName = "Decision Rule"
            ' The default lists both rules. OnCreateItemList creates one item per entry of the
            ' decision-rule array, with the rule loop innermost.
            .szDescription = "Sets the decision rule for the corresponding adaptive sequence: '0': xx consecutive responses of TARGET LOUDER cause the intensity of the stimulus to be decreased; '1': xx consecutive responses of REFERENCE LOUDER cause the intensity of the stimulus to be increased."
            .Flags = CType(1555, VariableFlags)
            .szUnit = "0;1"
            .dMax = 1
            .dMin = 0
            .szDefault = "0;1"
        End With

        'Reference
        With gvarExp(3)
            .szName = "Reference Pulse Period"
            .szDescription = "Sets the reference pulse period. Corresponds to the lower pulse rate."
            .szUnit = "us"
            .Flags = CType(524819, VariableFlags)
            .dMin = 1
            .szDefault = "8000"
        End With

        With gvarExp(4)
            .szName = "Reference Modulation Depth"
            .szDescription = "Modulation Depth of the reference stimulus."
            .Flags = CType(591363, VariableFlags)
            .szDefault = "0.3"
            .dMin = 0
            .dMax = 1
        End With

        With gvarExp(5)
            .szName = "Reference SIPI Width"
            .szDescription = "SIPI Width of the reference stimulus."
            .Flags = CType(656899, VariableFlags)
            .szUnit = "%"
            .szDefault = "0"
            .dMin = 0
            .dMax = 100
        End With

        With gvarExp(6)
            .szName = "Reference SIPI Phase"
            .szDescription = "SIPI Phase of the reference stimulus."
            .szUnit = "deg"
            .Flags = CType(722435, VariableFlags)
            .szDefault = "0"
            .dMin = 0
            .dMax = 180
        End With

        'Target
        With gvarExp(7)
            .szName = "Target Pulse Period"
            .szDescription = "Sets the reference pulse period. Corresponds to the lower pulse rate."
            .szUnit = "us"
            .Flags = CType(262675, VariableFlags)
            .dMin = 1
            .szDefault = "8000"
        End With

        With gvarExp(8)
            .szName = "Target Modulation Depth"
            .szDescription = "Modulation Depth of the target stimulus."
            .Flags = CType(329219, VariableFlags)
            ' Target defaults list more entries than the reference defaults. OnCreateItemList
            ' reads target arrays only at indices taken from the reference loops.
            .szDefault = "0.3;0.7"
            .dMin = 0
            .dMax = 1
        End With

        With gvarExp(9)
            .szName = "Target SIPI Width"
            .szDescription = "SIPI Width of the target stimulus."
            .Flags = CType(394755, VariableFlags)
            .szUnit = "%"
            .szDefault = "0;12"
            .dMin = 0
            .dMax = 100
        End With

        With gvarExp(10)
            .szName = "Target SIPI Phase"
            .szDescription = "SIPI Phase of the target Stimulus."
            .szUnit = "deg"
            .Flags = CType(460291, VariableFlags)
            .szDefault = "0;67.5;90"
            .dMin = 0
            .dMax = 180
        End With

        'Amplitude
        With gvarExp(11)
            .szName = "Start Amp L"
            .szDescription = "Sets the starting amplitude for the left channel."
            .szUnit = "cu"
            .Flags = CType(851987, VariableFlags)
            .szDefault = "40"
        End With

        With gvarExp(12)
            .szName = "Start Amp R"
            .szDescription = "Sets the starting amplitude for the right channel."
            .szUnit = "cu"
            .Flags = CType(786451, VariableFlags)
            .szDefault = "40"
        End With

        '####################################################################
        'Setting Callbacks in Child Settings Form for PP
        '####################################################################
        frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)

    End Sub

    '####################################################################
    'Setting all buttons/statuslists etc
    '####################################################################
    Public Sub OnExpShow(ByRef lType As Integer, ByRef rectPos As Proc.RECT, Optional ByRef lFlags As frmExp.EXPFLAGS = frmExp.EXPFLAGS.NONE)

        ' Sets up the response form for experiment type lType in this order: initialise it, name
        ' the buttons and map them and the keys, set the prompt, then show and size the form. If
        ' Init returns an error text, a critical box is shown and the form is never shown.
        Dim alResponse() As Integer

        'Initialize Experimental Form
        Dim szError As String = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
        ' A non-empty string has a non-zero Len, which converts to True, so any error text ends
        ' the setup here.
        If Len(szError) Then
            MsgBox(szError, MsgBoxStyle.Critical)
            Exit Sub
        End If

        Dim aszButton() As String

        'Set Response Buttons --> two buttons (alternative odd/even, also right....)
        aszButton = Split(gszExpResponseNames(lType), ";")
        frmExp.SetResponseNames(aszButton)

        'Setting Buttons for Responses
        ReDim alResponse(glExpAFC(lType) - 1)
        Select Case lType
            Case enumExperi.eVOPLS
                alResponse(0) = 6
                alResponse(1) = 7
        End Select
        frmExp.SetResponseButtons(alResponse, 0)

        'Setting Keys for Responses
        ReDim alResponse(glExpAFC(lType) - 1)
        Select Case lType
            Case enumExperi.eVOPLS
                alResponse(0) = Keys.NumPad4
                alResponse(1) = Keys.NumPad6
                ' Keys are only registered for eVOPLS. Other types get no SetResponseKeys call at
                ' all.
                frmExp.SetResponseKeys(alResponse, Keys.Add, Keys.Add)
        End Select

        'Set Request and Result Lable
        frmExp.SetRequestText(gszExpRequestText(lType))

        'Show Experimental Form
        frmExp.Show()
        ' Position and size are applied after Show, to the form that is already visible.
        frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)

    End Sub

    ''' <summary>
    ''' Expands the global parameter arrays into the item list, one item per combination. It returns
    ''' 0 on success. On any failed check it shows a message and returns a non-zero number, and
    ''' since every check comes before Clear, the old list stays in place.
    ''' </summary>
    Public Function OnCreateItemList() As Integer

        Dim szError As String = ""
        Dim lI As Integer

        With ItemList


            Select Case glExpType
                Case enumExperi.eVOPLS
                    '##########################################################################
                    'Initialise Constants for ItemList creation
                    '##########################################################################

                    If IsNothing(gPP) Then szError &= "No Pulse Period specified" & ControlChars.CrLf

                    ' As with the pulse period check above, each missing array adds one line. All
                    ' lines are gathered before the single jump below, so one message box lists
                    ' every missing array.
                    If IsNothing(gSipiFactor) Then szError &= "No SIPI Factor specified" & ControlChars.CrLf

                    If IsNothing(gDecRule) Then szError &= "No Decision Rule specified" & ControlChars.CrLf

                    If IsNothing(gRefPP) Then szError &= "No Reference Pulse Period specified" & ControlChars.CrLf

                    If IsNothing(gRefMD) Then szError &= "No Reference Modulation Depth specified" & ControlChars.CrLf

                    If IsNothing(gRefSipiWidth) Then szError &= "No Reference SIPI Width specified" & ControlChars.CrLf

                    If IsNothing(gRefSipiPhase) Then szError &= "No Reference SIPI Phase specified" & ControlChars.CrLf

                    If IsNothing(gTargetPP) Then szError &= "No Target Pulse Period specified" & ControlChars.CrLf

                    If IsNothing(gTargetMD) Then szError &= "No Target Modulation Depth specified" & ControlChars.CrLf

                    If IsNothing(gTargetSipiWidth) Then szError &= "No Target SIPI Width specified" & ControlChars.CrLf

                    If IsNothing(gTargetSipiPhase) Then szError &= "No Target SIPI Phase specified" & ControlChars.CrLf

                    If IsNothing(gAmpL) Then szError &= "No Start Amplitude Left specified" & ControlChars.CrLf

                    If IsNothing(gAmpR) Then szError &= "No Start Amplitude Right specified" & ControlChars.CrLf

                    If Len(szError) > 0 Then GoTo Error_Handler

                    '##########################################################################
                    'Check if more than one Signal was specified for left or right Channel
                    '##########################################################################

                    For lI = 0 To .ItemCount - 1
                        ' Runs over the items already in the list, which are the ones from before
                        ' the rebuild below. The first failing item jumps to the handler with that
                        ' item's text.
                        szError = CheckItemListFlags(lI)
                        If Len(szError) Then GoTo Error_Handler
                    Next
                    If Len(szError) > 0 Then GoTo Error_Handler

                    '##########################################################################
                    'Check if "electrode" (channel number) left and right is specified
                    '##########################################################################

                    If IsNothing(gfreqParL) Then szError &= "No left electrode specified!" & ControlChars.CrLf
                    ' gfreqParL and gfreqParR must both exist before their bounds are checked
                    ' below.
                    If IsNothing(gfreqParR) Then szError &= "No right electrode specified!" & ControlChars.CrLf
                    If Len(szError) > 0 Then GoTo Error_Handler

                    '##########################################################################
                    'Check if left or right channel does not have parameters for specified channel
                    '##########################################################################

                    If GetUbound(gfreqParL) < glElectrodeL - 1 Then szError &= "Left Channel: Signal not specified for electrode " & TStr(glElectrodeL) & ControlChars.CrLf
                    ' glElectrodeL and glElectrodeR are 1-based, so electrode n needs index n - 1.
                    ' For example, electrode 12 requires an upper bound of at least 11.
                    If GetUbound(gfreqParR) < glElectrodeR - 1 Then szError &= "Right Channel: Signal not specified for electrode " & TStr(glElectrodeR) & ControlChars.CrLf
                    If Len(szError) Then GoTo Error_Handler

                    'Check if amplitude left and right are in range
                    Dim lLi, lRi As Integer

                    ' Each left start amplitude must lie strictly above THR and at most at MCL.
                    ' With THR 20 and MCL 100, values 21 to 100 pass, 20 fails with 'at least at
                    ' THR+1 (=21)', and 101 fails the MCL rule. Every failing value adds its own
                    ' line before the jump.
                    For lLi = 0 To UBound(gAmpL)
                        If gfreqParL(glElectrodeL - 1).sMCL < gAmpL(lLi) Then
                            szError &= "Amplitude Left (=" & TStr(Val(gAmpL(lLi))) & ") must not exceed MCL (=" & TStr(gfreqParL(glElectrodeL - 1).sMCL) & ")." & ControlChars.CrLf
                        End If

                        If gfreqParL(glElectrodeL - 1).sTHR >= gAmpL(lLi) Then
                            szError &= "Amplitude Left (=" & TStr(Val(gAmpL(lLi))) & ") must be at least at THR+1 (=" & TStr(gfreqParL(glElectrodeL - 1).sTHR + 1) & ")." & ControlChars.CrLf
                        End If
                    Next

                    ' The same THR and MCL range check, for the right start amplitudes against the
                    ' right electrode's levels.
                    For lRi = 0 To UBound(gAmpR)
                        If gfreqParR(glElectrodeR - 1).sMCL < gAmpR(lRi) Then
                            szError &= "Amplitude Right (=" & TStr(Val(gAmpR(lRi))) & ") must not exceed MCL (=" & TStr(gfreqParR(glElectrodeR - 1).sMCL) & ")." & ControlChars.CrLf
                        End If

                        If gfreqParR(glElectrodeR - 1).sTHR >= gAmpR(lRi) Then
                            szError &= "Amplitude Right (=" & TStr(Val(gAmpR(lRi))) & ") must be at least at THR+1 (=" & TStr(gfreqParR(glElectrodeR - 1).sTHR + 1) & ")." & ControlChars.CrLf
                        End If
                    Next
                    If Len(szError) Then GoTo Error_Handler

                    '##########################################################################
                    'Create Itemlist
                    '##########################################################################

                    .Clear()

                    Dim MaxAmount, lAllI, lNr As Integer
                    lAllI = 0

                    ' MaxAmount multiplies the lengths of the eight arrays the loops run over. For
                    ' example, 2 pulse periods, 3 reference SIPI phases, 2 decision rules and one
                    ' value elsewhere give 2*3*2 = 12 items. The target and right-amplitude arrays
                    ' are not counted, because they are read at the reference and left-amplitude
                    ' loop indices.
                    MaxAmount = (UBound(gPP) + 1) * (UBound(gRefSipiWidth) + 1) * (UBound(gRefSipiPhase) + 1) * (UBound(gSipiFactor) + 1) * (UBound(gRefMD) + 1) * (UBound(gAmpL) + 1) * (UBound(gRefPP) + 1) * (UBound(gDecRule) + 1)

                    ' The count is set before filling, so lAllI runs exactly from 0 to MaxAmount -
                    ' 1 across the nested loops.
                    ItemList.ItemCount = MaxAmount

                    Dim lSipiFactor, lDecRule, lAmpL, lRefPP, lRefSipiWidth, lRefSipiPhase, lRefMD As Integer

                    ' The decision-rule loop is innermost, so neighbouring items differ first in
                    ' rule, then in reference pulse period, and so on outward to pulse period.
                    For lNr = 0 To UBound(gPP)                                          'Item Loop
                        For lRefSipiWidth = 0 To UBound(gRefSipiWidth)
                            For lRefSipiPhase = 0 To UBound(gRefSipiPhase)
                                For lSipiFactor = 0 To UBound(gSipiFactor)
                                    For lRefMD = 0 To UBound(gRefMD)
                                        For lAmpL = 0 To UBound(gAmpL)
                                            For lRefPP = 0 To UBound(gRefPP)
                                                For lDecRule = 0 To UBound(gDecRule)
                                                    ' INDEX is 1-based while lAllI is 0-based. Passing
                                                    ' each value through Val and then TStr writes it as
                                                    ' normalised numeric text.
                                                    .Item(lAllI, "INDEX") = TStr(lAllI + 1)
                                                    .Item(lAllI, "PP") = TStr(Val(gPP(lNr)))
                                                    .Item(lAllI, "SIPI FACTOR") = TStr(Val(gSipiFactor(lSipiFactor)))
                                                    .Item(lAllI, "DEC. RULE") = TStr(Val(gDecRule(lDecRule)))
                                                    .Item(lAllI, "REF PP") = TStr(Val(gRefPP(lRefPP)))
                                                    .Item(lAllI, "REF MD") = TStr(Val(gRefMD(lRefMD)))
                                                    .Item(lAllI, "REF SIPI WIDTH") = TStr(Val(gRefSipiWidth(lRefSipiWidth)))
                                                    .Item(lAllI, "REF SIPI PHASE") = TStr(Val(gRefSipiPhase(lRefSipiPhase)))
                                                    ' Target values share the index of their reference
                                                    ' loop, so gTargetPP(i) goes with gRefPP(i) and
                                                    ' gTargetMD(i) with gRefMD(i). Target entries beyond
                                                    ' the length of the reference array are not read.
                                                    .Item(lAllI, "TARGET PP") = TStr(Val(gTargetPP(lRefPP)))
                                                    .Item(lAllI, "TARGET MD") = TStr(Val(gTargetMD(lRefMD)))
                                                    .Item(lAllI, "TARGET SIPI WIDTH") = TStr(Val(gTargetSipiWidth(lRefSipiWidth)))
                                                    .Item(lAllI, "TARGET SIPI PHASE") = TStr(Val(gTargetSipiPhase(lRefSipiPhase)))
                                                    .Item(lAllI, "START AMP L") = TStr(Val(gAmpL(lAmpL)))
                                                    ' The right start amplitude is read at the left
                                                    ' amplitude's loop index.
                                                    .Item(lAllI, "START AMP R") = TStr(Val(gAmpR(lAmpL)))
                                                    lAllI = lAllI + 1
                                                Next
                                            Next
                                        Next
                                    Next
                                Next
                            Next
                        Next
                    Next

                    If Len(szError) > 0 Then MsgBox(szError, MsgBoxStyle.Information)

            End Select

        End With

        ' Also reached for experiment types other than eVOPLS, which leave the list unchanged and
        ' still return 0.
        OnCreateItemList = 0

        Exit Function
Error_Handler:

        ' Reached by GoTo with the collected text in szError. If szError is empty, the current
        ' runtime error's description is shown instead.
        If Len(szError) = 0 Then szError = TStr(Err.Description)
        MsgBox(szError, MsgBoxStyle.Critical, "Create Item List")

        ' After a plain GoTo, Err.Number is normally 0, so it is raised to 1 to keep the return
        ' non-zero for callers.
        If Err.Number = 0 Then Err.Number = 1
        OnCreateItemList = Err.Number

    End Function


    '##########################################################################
    'Stimulating for selected Item
    '##########################################################################
    Public Function OnStimulateSelected(ByRef lRow As Integer, ByRef lTO As Integer, ByRef szLeft As String, ByRef szRight As String) As String

        ' Plays the reference and then the target of item lRow once. It returns an empty string on
        ' success or cancel, or an error text prefixed 'Stimulate Selected Item: '. On return
        ' szLeft and szRight hold the target file names, and lTO holds the timeout that was used.
        Dim lStart As Long
        Dim szError As String = ""
        Dim szHOff, szLOff As String

        szHOff = ""
        szLOff = ""

        ' Item flags are checked first, so no stimulus is built for an invalid row.
        szError = CheckItemListFlags(lRow)
        If Len(szError) Then
            OnStimulateSelected = "Stimulate Selected Item: " & szError
            Exit Function
        End If
        '##########################################################################
        'Set Volume for "Proc PC" and "Proc TDT" (Both "Proc PC" and "Proc TDT" are needed for stimulation)
        '##########################################################################

        'Non-modifying user offset
        Output.Send("/DAC/SetVol/*", 100) 'Set Volume to 100 percent, (Multiplication only)

        'Create Stimuli
        szError = CreateStimSequence(lRow, szLeft, szRight, szLOff, szHOff, -200, -200)
        ' CreateStimSequence fills szLeft and szRight with the target files, and szLOff and szHOff
        ' with the reference files loaded first below. The -200 amplitudes are the same values
        ' OnCreateAllStimuli passes.
        If Len(szError) Then
            OnStimulateSelected = "Stimulate Selected Item: " & szError
            Exit Function
        End If

        ' lTO is twice the configured timeout, and each WaitForReady gets twice that again. For
        ' example, glTimeOut 600 gives lTO 1200 and a wait of 2400.
        lTO = 2 * Config.glTimeOut

        '##########################################################################
        'Present two reference stimuli
        '##########################################################################

        szError = Output.LoadStimulationFile(szLOff, szHOff, , )
        ' The reference pair is loaded, started and waited for before the target files are loaded,
        ' so only one pair is loaded at a time.
        If Len(szError) Then
            OnStimulateSelected = "Stimulate Selected Item: " & szError
            Exit Function
        End If
        frmMain.SetStatus("Lref: " & szLOff)
        frmMain.SetStatus("Rref: " & szHOff)
        ' Output status 3 is set on both channels while a presentation runs, and 0 once it has
        ' finished.
        frmMain.SetOutputStatus(enumEarChannel.eLeftChannel, 3)
        frmMain.SetOutputStatus(enumEarChannel.eRightChannel, 3)

        'Present a reference stimulus
        frmMain.SetStatus("Stimulation of reference in process - Please wait...")

        'Start Stimulation
        szError = Output.StartStimulation()

        ' On cancel, any start error is ignored and the target is skipped. The function then falls
        ' through and returns an empty string.
        If gblnCancel Then
            frmMain.SetStatus("Stimulation canceled")
        Else

            If Len(szError) Then
                OnStimulateSelected = "Stimulate Selected Item: " & szError
                Exit Function

            Else
                'Wait until ready
                szError = Output.WaitForReady(2 * lTO)
                If Len(szError) Then
                    OnStimulateSelected = "Stimulate Selected Item: " & szError
                    Exit Function
                End If
            End If

            frmMain.SetOutputStatus(enumEarChannel.eLeftChannel, 0)
            frmMain.SetOutputStatus(enumEarChannel.eRightChannel, 0)

            'Wait for the inter-stimulus break
            WaitHP(lStart, 0)
            ' The first WaitHP call with 0 marks the start time, and the second waits
            ' glInterStimBreak from it. A True result skips the target presentation without
            ' reporting an error.
            If WaitHP(lStart, glInterStimBreak) Then
            Else

                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                Else

                    '##########################################################################
                    'Present two target stimuli
                    '##########################################################################

                    szError = Output.LoadStimulationFile(szLeft, szRight, , )
                    If Len(szError) Then
                        OnStimulateSelected = "Stimulate Selected Item: " & szError
                        Exit Function
                    End If
                    frmMain.SetStatus("Ltar: " & szLeft)
                    frmMain.SetStatus("Rtar: " & szRight)
                    frmMain.SetOutputStatus(enumEarChannel.eLeftChannel, 3)
                    frmMain.SetOutputStatus(enumEarChannel.eRightChannel, 3)
                    'Present a target stimulus
                    frmMain.SetStatus("Stimulation of target in process - Please wait...")

                    'Start Stimulation
                    szError = Output.StartStimulation()

                    If gblnCancel Then
                        frmMain.SetStatus("Stimulation canceled")
                    Else

                        'Check for errors
                        If Len(szError) Then
                            OnStimulateSelected = "Stimulate Selected Item: " & szError
                            Exit Function

                        Else

                            'Wait until ready
                            szError = Output.WaitForReady(2 * lTO)
                            If Len(szError) Then
                                OnStimulateSelected = "Stimulate Selected Item: " & szError
                                Exit Function
                            End If

                            frmMain.SetOutputStatus(enumEarChannel.eLeftChannel, 0)
                            frmMain.SetOutputStatus(enumEarChannel.eRightChannel, 0)

                        End If
                    End If
                End If
            End If
        End If
        ' Every path without an error, cancelled ones included, ends here with an empty result.
        OnStimulateSelected = ""

    End Function

    '##########################################################################
    'Creating file for each item
    '##########################################################################

    Public Sub OnCreateAllStimuli()

        ' Generates the stimulus files for every item. All items are checked first, so nothing is
        ' created if any item fails. Each item is then built with CreateStimSequence while the
        ' progress bar and the cancel flag are updated.
        Dim lI As Integer
        Dim szError As String = ""
        Dim szLeft As String = ""
        Dim szRight As String = ""
        Dim szLOff As String = ""
        Dim szROff As String = ""

        With ItemList

            'Initialize
            For lI = 0 To .ItemCount - 1

                szError = CheckItemListFlags(lI)
                If Len(szError) Then GoTo Error_Handler

            Next

            'Step through item list
            For lI = 0 To .ItemCount - 1

                ' Selecting the item keeps the current row in step with the file being generated.
                .ItemIndex = lI

                'Create Stimuli
                szError = CreateStimSequence(lI, szLeft, szRight, szLOff, szROff, -200, -200)
                'Hinten auf großes Minus gesetzt, damit Amps später gesetzt werden

                If Len(szError) > 0 Then GoTo Error_Handler
                ' DoEvents lets a cancel click set gblnCancel before the next item is built.
                Application.DoEvents()

                If gblnCancel Then
                    szError = "Creating canceled"
                    GoTo Error_Handler
                End If

                ' Progress in percent. With 4 items, finishing index 1 shows (1 + 1) / 4 * 100 =
                ' 50.
                frmMain.SetProgressbar(CSng(lI + 1) / CSng(.ItemCount) * 100)

            Next

            frmMain.SetStatus("All stimuli created.")

        End With

        Exit Sub
Error_Handler:

        ' Validation errors, build errors and cancel all end here with the same critical box.
        MsgBox(szError, MsgBoxStyle.Critical, "Create All Stimuli")

    End Sub

    ''' <summary>
    ''' Plays every item in order through OnStimulateSelected. The first error text stops the run
    ''' with a message. Because OnStimulateSelected returns an empty string on cancel, the cancel
    ''' flag is checked separately after each item.
    ''' </summary>
    Public Sub OnStimulateAll()

        Dim lI As Integer
        Dim lTO As Integer
        Dim szError As String
        Dim szLeft As String = ""
        Dim szRight As String = ""

        With ItemList

            'Step through item list
            For lI = 0 To .ItemCount - 1

                .ItemIndex = lI

                ' lTO, szLeft and szRight are overwritten on every item; only the returned error
                ' string is inspected here.
                szError = OnStimulateSelected(lI, lTO, szLeft, szRight)
                If Len(szError) > 0 Then GoTo Error_Handler
                Application.DoEvents()

                If gblnCancel Then
                    MsgBox("Stimulation canceled", MsgBoxStyle.Critical)
                    ' Cancel leaves through GoOut, which skips the final status text and the error
                    ' box.
                    GoTo GoOut
                End If

                frmMain.SetProgressbar(CSng(lI + 1) / CSng(.ItemCount) * 100)

            Next

            frmMain.SetStatus("All items stimulated.")

        End With

        Exit Sub
Error_Handler:

        MsgBox(szError, MsgBoxStyle.Critical, "Create All Stimuli")

        Exit Sub
GoOut:

    End Sub

    '##########################################################################
    'Starting the experiment
    '##########################################################################

    '####################################################################
    'Reset and display Results
    '####################################################################
    Public Function OnStartExperiment(ByRef lRow As Integer) As String

        ' Runs the adaptive procedure from lRow, one trial per loop pass, until ItemList.NextItem
        ' returns True. It returns an empty string through GoOut_Exp, 'Experiment Canceled'
        ' through GoOut_Exp_Canceled, and 'Experiment Error: ' with the text through
        ' Error_Handler, which also marks the current item FinishedError.
        Dim lStart As Long
        Dim lRRef1Or2, lRefInterval As Integer
        Dim lTO1, lRespSum, lResponse As Integer
        Dim lI As Integer
        Dim dStepSize As Double
        ' lFirstTime starts False on each call, so only the first Start press of a run skips the
        ' gamepad mode check.
        Dim lFirstTime As Boolean

        'Errorstring
        Dim szError As String = ""
        'Turnaround Amplitudes for current Instance
        Dim szTurn As String
        'File Left for current Instance
        Dim szLeft As String = ""
        'File Right for current Instance
        Dim szRight As String = ""
        'File Relative Left Offset for current Instance
        Dim szLOff As String = ""
        'File Relative Right Offset for current Instance
        Dim szROff As String = ""

        'Initialize Progress Bar
        frmMain.SetProgressbar(0)

        With frmExp
            .SetProgress(0, "")
        End With

        'Set Request Text
        frmExp.SetRequestText(gszExpRequestText(glExpType))

        'Show Blank Screen
        frmExp.ShowBlankScreen(gblnExpOnTop)

        'Disable Responses
        frmExp.DisableResponse()

        'Enable Start Screen
        frmExp.ShowStartScreen()

        '##########################################################################
        'Set Volume for "Proc PC" and "Proc TDT" (Both "Proc PC" and "Proc TDT" are needed for stimulation)
        '##########################################################################

        'Non-modifying user offset
        Output.Send("/DAC/SetVol/*", 100) 'Set Volume to 100 percent

        '##########################################################################
        'Itemlist Loop
        '##########################################################################
        With ItemList

            '##########################################################################
            'Check for errors
            '##########################################################################
            szError = CheckItemListFlags(lRow)
            ' An invalid starting row ends the run through Error_Handler before any setting is
            ' read.
            If Len(szError) Then GoTo Error_Handler

            '##########################################################################
            'Get AFC Defined Variables into STATICS
            '##########################################################################

            Static lTurnarounds, lTurnaroundsCalc, lNrInterleaved, lXDown1Up As Integer
            ' Static locals keep their storage between calls, but every call reloads them from
            ' Config here, so each run uses the current settings.
            Static dInitStepSize, dMinStepSize, dDecreaseStepSize As Double

            lTurnarounds = Config.glTurnarounds
            lTurnaroundsCalc = Config.glTurnaroundsCalc
            dInitStepSize = Config.glInitStepSize
            dMinStepSize = Config.glMinStepSize
            dDecreaseStepSize = Config.glDecreaseStepSize
            lNrInterleaved = Config.glNrInterleaved
            lXDown1Up = Config.glXDown1Up

            '##########################################################################
            'Get Driver Defined Variables into STATICS
            '##########################################################################

            Static lLThr, lLMcl, lRThr, lRMcl As Integer
            Dim lLStepSize, lRStepSize As Integer

            ' Levels of the selected electrodes. The step size scales with MCL - THR, and stepped
            ' amplitudes are kept between THR and MCL.
            lLThr = gfreqParL(glElectrodeL - 1).sTHR 'Thresholdlevel Left
            lLMcl = gfreqParL(glElectrodeL - 1).sMCL 'MCL Left
            lRThr = gfreqParR(glElectrodeR - 1).sTHR 'Thresholdlevel Right
            lRMcl = gfreqParR(glElectrodeR - 1).sMCL 'MCL Right

            '##########################################################################
            'Check if something has been defined wrong
            '##########################################################################
            If lTurnarounds < 1 Then

                ' Only the first failing check sets szError. Its message then reaches
                ' Error_Handler by falling past the end of this If, because every exit inside the
                ' Else branch is an explicit jump.
                szError = "Number of Turnarounds (" & TStr(lTurnarounds) & ") must be at least 1!" & ControlChars.CrLf & "(Settings -> Constants -> Turnarounds)"

            ElseIf lTurnaroundsCalc < 1 Then

                szError = "Number of Turnarounds for Calculation (" & TStr(lTurnaroundsCalc) & ") must be at least 1!" & ControlChars.CrLf & "(Settings -> Constants -> Turnarounds for Calculation)"

            ElseIf lTurnaroundsCalc > lTurnarounds Then

                ' With 12 total and 8 for calculation the check passes; with 8 and 12 it fails.
                szError = "Number of Turnarounds (" & TStr(lTurnarounds) & ") must not be less than the Number of Turnarounds for Calculation (" & TStr(lTurnaroundsCalc) & ")!" & ControlChars.CrLf & "(Settings -> Constants -> Turnarounds)" & ControlChars.CrLf & "(Settings -> Constants -> Turnarounds for Calculation)"

            ElseIf dMinStepSize < 0 Then

                szError = "Minimum Step size (" & TStr(dMinStepSize) & ") must not be negative!" & ControlChars.CrLf & "(Settings -> Constants -> Min. Step Size)"

            ElseIf dDecreaseStepSize > 1 Then

                ' Only factors above 1 are rejected here; negative factors are not checked.
                szError = "Factor to decrease Stepsize (" & TStr(dDecreaseStepSize) & ") must be between 0 and 1!" & ControlChars.CrLf & "(Settings -> Constants -> Factor to decrease Step)"

            Else

                ' An odd count asks for confirmation. Cancel returns 'Experiment Canceled' before
                ' any trial has been played.
                If lTurnaroundsCalc Mod 2 = 1 Then
                    'MODULO --> Odd (=1) / Even(=0)

                    If MsgBox("Number of Turnarounds for Calculation (" & TStr(lTurnaroundsCalc) & ") is odd! It is recommended to use even values!" & ControlChars.CrLf & "You can continue now, change the value later and Re-Calculate the Results (Results Box)!" & ControlChars.CrLf & "(Settings -> Constants -> Turnarounds for Calculation)" & ControlChars.CrLf & ControlChars.CrLf & "Click OK to start the experiment!", MsgBoxStyle.OkCancel Or MsgBoxStyle.Information) = MsgBoxResult.Cancel Then GoTo GoOut_Exp_Canceled

                End If

                'Everything is fine :)
                If Len(szError) Then

                    ' Wraps the collected text in a heading before handing it to Error_Handler.
                    szError = "The following errors occured:" & ControlChars.CrLf & szError
                    GoTo Error_Handler

                End If

                '##########################################################################
                'Computing Values only Once
                '##########################################################################

                'Time Out for stimulation
                lTO1 = 2 * glTimeOut + 100

                ' Each pass is one trial for ItemList.ItemIndex. lTO1 was set to 2 * glTimeOut +
                ' 100, so glTimeOut 600 gives 1300, and WaitForReady below waits 2600.
                Do

                    '##########################################################################
                    'Make sure if experiment is started that every item's RESULTS are CLEARED
                    '##########################################################################

                    If .ItemStatus(.ItemIndex) = clsItemList.Status.Fresh Then

                        ' Items still marked Fresh get their result columns cleared; an item
                        ' becomes Processing after its first answer. Items revisited through
                        ' interleaving keep their history, which drives the next amplitude.
                        .Item(.ItemIndex, "AMPS L") = ""
                        .Item(.ItemIndex, "AMPS R") = ""
                        .Item(.ItemIndex, "RESPONSES") = ""
                        .Item(.ItemIndex, "TURNAROUNDS") = ""
                        .Item(.ItemIndex, "THR") = ""
                        .Item(.ItemIndex, "STD") = ""

                        .SetOptimalColWidth()
                    End If

                    ' lResp counts the run of newest answers stored as 1. It is 0 at the start of
                    ' every trial and is reset again before the answer is scored.
                    Dim lResp As Integer = 0 'Responsestring for calculating Number of Interleaved
                    Dim dLAmp, dRAmp As Double 'Actual LEFT and RIGHT Amplitude

                    '##########################################################################
                    'Set Start Amplitude
                    '##########################################################################
                    Dim aszAmpL() As String
                    Dim aszAmpR() As String
                    Dim aszResp() As String
                    Dim aszTurn() As String

                    ' If any of the three histories is empty, the start amplitudes are used
                    ' without stepping. The first trial of an item therefore plays exactly START
                    ' AMP L and START AMP R.
                    If Len(.Item(.ItemIndex, "AMPS L")) = 0 Or Len(.Item(.ItemIndex, "AMPS R")) = 0 Or Len(.Item(.ItemIndex, "RESPONSES")) = 0 Then
                        .Item(.ItemIndex, "AMPS L") = .Item(.ItemIndex, "START AMP L")
                        .Item(.ItemIndex, "AMPS R") = .Item(.ItemIndex, "START AMP R")
                        dLAmp = Val(.Item(.ItemIndex, "START AMP L"))
                        dRAmp = Val(.Item(.ItemIndex, "START AMP R"))

                    Else

                        'Start Amplitude (for stepsize calculation)
                        aszAmpL = Split(.Item(.ItemIndex, "AMPS L"), " ")
                        ' Each history is split on single spaces into one entry per trial.
                        aszAmpR = Split(.Item(.ItemIndex, "AMPS R"), " ")
                        aszResp = Split(.Item(.ItemIndex, "RESPONSES"), " ")

                        'MAKE SURE THAT BOTH CHANNELS HAVE EXACTLY THE SAME AMPLITUDES IF NOT THEY ARE EQUALIZED HERE...
                        'Equalizing Arrays if one of them becomes larger than the other one; repeats the last parameter used for both channels
                        If UBound(aszAmpL) > UBound(aszResp) Then
                            ' An amplitude is appended before each trial and a response after it,
                            ' so the two lists normally have equal length here. If a trial stopped
                            ' after its amplitude was appended, AMPS L is one entry longer: '40
                            ' 44' with responses '1' is cut back to '40'. szError only serves as
                            ' scratch text for the joined string and is replaced by
                            ' CreateStimSequence below.
                            ReDim Preserve aszAmpL((UBound(aszResp)))

                            szError = aszAmpL(0)
                            If UBound(aszAmpL) > 0 Then
                                For lI = 1 To UBound(aszAmpL)
                                    szError &= " " & aszAmpL(lI)
                                Next
                            End If
                            .Item(.ItemIndex, "AMPS L") = szError
                        End If

                        If UBound(aszAmpR) > UBound(aszResp) Then
                            ReDim Preserve aszAmpR(UBound(aszResp))

                            szError = aszAmpR(0)
                            If UBound(aszAmpR) > 0 Then
                                For lI = 1 To UBound(aszAmpR)
                                    szError &= " " & aszAmpR(lI)
                                Next
                            End If
                            .Item(.ItemIndex, "AMPS R") = szError
                        End If

                        ' The last stored amplitude is the one played for the newest answer, and
                        ' the next amplitude is computed from it.
                        dLAmp = Val(aszAmpL(UBound(aszAmpL)))
                        dRAmp = Val(aszAmpR(UBound(aszAmpR)))

                        dStepSize = dInitStepSize
                        If Len(.Item(.ItemIndex, "TURNAROUNDS")) > 0 Then
                            aszTurn = Split(.Item(.ItemIndex, "TURNAROUNDS"), " ")
                            'Step Size is computed by "Initial Step Size * (Factor to decrease Step Size ^ Number of Turnarounds)"

                            dStepSize = dInitStepSize * (dDecreaseStepSize ^ (UBound(aszTurn) + 1))

                            ' With init 10, factor 0.7 and 2 turnarounds the formula gives 4.9%.
                            ' With 5 turnarounds it gives 1.68%, which is raised to the minimum of
                            ' 2.
                            If dStepSize < dMinStepSize Then dStepSize = dMinStepSize

                        End If

                        'Compute Left Stepsize
                        If dLAmp <> -1 Then lLStepSize = Round((lLMcl - lLThr) * dStepSize / 100, 0)

                        'Compute Right Stepsize
                        If dRAmp <> -1 Then lRStepSize = Round((lRMcl - lRThr) * dStepSize / 100, 0)
                        ' Step sizes in current units are this percentage of each channel's range:
                        ' MCL 100 and THR 20 at 4.9% give Round(3.92) = 4. Round is Math.Round,
                        ' which rounds exact halves to the even neighbour. A channel at -1 keeps
                        ' whatever step value the variable already holds.
                        Console.WriteLine("Stepsize: " & TStr(Round(dStepSize, 2)) & "% -- Stepsize: " & TStr(lLStepSize) & " cuL, " & TStr(lRStepSize) & " cuR")

                        'Computing Start Amplitude for next try

                        'Factor for one step += or -=
                        Dim lDecRule As Integer = CInt(Val(.Item(.ItemIndex, "DEC. RULE"))) * 2 - 1

                        ' lDecRule maps rule 0 to -1 and rule 1 to +1. After an answer stored as
                        ' 0, the new amplitude is the old one minus lDecRule times the step: from
                        ' 44 with step 4, rule 0 gives 48 and rule 1 gives 40, never below THR.
                        If CDbl(aszResp(UBound(aszResp))) = 0 Then
                            'GET VALUES AND SET FACTOR DIFFERENT --1 IF DEC RULE 0, +1 IF DEC. RULE 1
                            'STEP DOWN
                            If dLAmp <> -1 Then dLAmp = Max(dLAmp - lDecRule * lLStepSize, lLThr)
                            If dRAmp <> -1 Then dRAmp = Max(dRAmp - lDecRule * lRStepSize, lRThr)

                        Else

                            'Compute Interleaved 
                            For lI = -UBound(aszResp) To LBound(aszResp)
                                ' The loop runs lI from -UBound to 0, so -lI walks the responses
                                ' from newest to oldest, counting 1s until the first 0. For
                                ' example, '0 1 1' gives 2.
                                If CDbl(aszResp(-lI)) = 1 Then
                                    lResp += 1
                                Else
                                    Exit For
                                End If
                            Next

                            'Compute Turnarounds
                            lRRef1Or2 = lResp Mod lXDown1Up 'Modulo gibt Rest der Division
                            ' A step is taken only when the run of 1s is a whole multiple of
                            ' lXDown1Up. With 3, runs of 3 or 6 step, while runs of 1, 2, 4 or 5
                            ' keep the amplitude. The sign is opposite to the 0 case, so rule 0
                            ' lowers the amplitude and rule 1 raises it, floored at THR.
                            If lRRef1Or2 = 0 Then
                                'STEP UP
                                If dLAmp <> -1 Then dLAmp = Max(dLAmp + lDecRule * lLStepSize, lLThr)
                                If dRAmp <> -1 Then dRAmp = Max(dRAmp + lDecRule * lRStepSize, lRThr)
                            End If

                        End If

                        'Check if Start Amplitude is higher than MCL
                        If dLAmp > lLMcl Then
                            ' The amplitude is clamped to MCL. If the previous amplitude was
                            ' already MCL, the item ends with FinishedError and the trial is
                            ' skipped. A first hit only adds a note in front of the description.
                            dLAmp = lLMcl

                            If Val(aszAmpL(UBound(aszAmpL))) = lLMcl Then
                                .Item(.ItemIndex, "DESCRIPTION") = "MCL L reached again! " & .Item(.ItemIndex, "DESCRIPTION")
                                .ItemStatus(.ItemIndex) = clsItemList.Status.FinishedError
                                GoTo GetNextItem
                            Else
                                .Item(.ItemIndex, "DESCRIPTION") = "MCL L reached! " & .Item(.ItemIndex, "DESCRIPTION")

                            End If
                        End If

                        ' The same MCL handling for the right channel, with its own note text.
                        If dRAmp > lRMcl Then
                            dRAmp = lRMcl

                            If Val(aszAmpR(UBound(aszAmpR))) = lRMcl Then
                                .Item(.ItemIndex, "DESCRIPTION") = "MCL R reached again! " & .Item(.ItemIndex, "DESCRIPTION")
                                .ItemStatus(.ItemIndex) = clsItemList.Status.FinishedError
                                GoTo GetNextItem
                            Else
                                .Item(.ItemIndex, "DESCRIPTION") = "MCL R reached! " & .Item(.ItemIndex, "DESCRIPTION")

                            End If
                        End If

                        'SAVING next Start Amplitude
                        If UBound(aszAmpL) <= UBound(aszResp) Then
                            ' After the trimming above this condition always holds, so both new
                            ' amplitudes are stored before the trial is played. The right list is
                            ' appended under the left list's check.
                            .Item(.ItemIndex, "AMPS L") = .Item(.ItemIndex, "AMPS L") & " " & TStr(dLAmp)
                            .Item(.ItemIndex, "AMPS R") = .Item(.ItemIndex, "AMPS R") & " " & TStr(dRAmp)
                        End If

                        .SetOptimalColWidth()

                    End If

                    '##########################################################################
                    ' Create Stimulus File
                    '##########################################################################

                    szError = CreateStimSequence(.ItemIndex, szLeft, szRight, szLOff, szROff, dLAmp, dRAmp)
                    ' A failed stimulus build ends only this item, with FinishedError and the
                    ' error text in Description. The loop then moves on to the next item instead
                    ' of stopping the run.
                    If Len(szError) Then
                        .Item(.ItemIndex, "DESCRIPTION") = szError

                        'SET TO STATUS ERROR 
                        .ItemStatus(.ItemIndex) = clsItemList.Status.FinishedError
                        GoTo GetNextItem
                    End If

                    '##########################################################################
                    'Start loop: wait for start until Gamepad MODE is disabled
                    '##########################################################################
                    Do


                        '############################################
                        'Enable Responses
                        '############################################
                        frmExp.EnableResponse(False)
                        ' lResponse starts at -1, so the wait loop runs until GetResponse reports
                        ' 256, 257 or 258, or gblnCancel becomes set.
                        lResponse = -1

                        '############################################
                        'GetResponse loop without condition
                        '############################################
                        Do
                            Application.DoEvents()
                            ' DoEvents lets the form handle input between polls.
                            frmExp.GetResponse(lResponse)
                        Loop Until lResponse = 256 Or lResponse = 258 Or lResponse = 257 Or gblnCancel

                        '############################################
                        'Disable Responses
                        '############################################
                        frmExp.DisableResponse()

                        '############################################
                        'Check for Cancel, Reset, Space and Pause
                        '############################################
                        If gblnCancel Then GoTo GoOut_Exp_Canceled 'CANCEL THE WHOLE LOOP
                        ' 258 ends the run as a cancel, while 256 and 257 both continue to the
                        ' gamepad check.
                        If lResponse = 258 Then GoTo GoOut_Exp_Canceled 'RETURN

                        'If button has been pressed for the first time there is no check for disabled Gamepad MODE
                        If lFirstTime = True Then Exit Do

                        'Check if Gamepad is in MODE
                        If HUI.IsModeEnabled(szError) = 1 Then
                            'Gamepad is in MODE --> Play Error Sound and Show Message
                            PlayWaveOnError()

                            ' After an error sound the start screen is shown again with a message.
                            ' The loop then waits for another press and repeats the check until
                            ' IsModeEnabled no longer returns 1.
                            frmExp.ShowStartScreen("Gamepad MODE bitte deaktivieren!" _
                            & ControlChars.CrLf & "Danach bitte erneut auf Start drücken!")

                        Else

                            Exit Do
                        End If
                    Loop

                    ' From here on, later trials in this call check the gamepad mode before
                    ' continuing.
                    lFirstTime = True 'Will only be reached if GAMEPAD MODE is not set...

                    'SET FIRST STIMULUS and WAIT FOR SPACE
                    frmExp.ShowStimScreen(256) 'First Screen to press Space to Start

                    '###########################################################
                    'Wait until Space has been pressed or return has been leased
                    '###########################################################

                    WaitHP(lStart, 0)
                    ' A True result from WaitHP after glPreStimBreak is treated as a cancel.
                    If WaitHP(lStart, glPreStimBreak) Then GoTo GoOut_Exp_Canceled 'CANCEL THE WHOLE LOOP

                    'Check if gblnCancel has been set by someone pressing the cancel button in the main form
                    If gblnCancel Then
                        frmMain.SetStatus("Stimulation canceled")
                        GoTo GoOut_Exp
                    End If

                    '##########################################################################
                    'Present Reference and Target Sequence accoring to test requests
                    '##########################################################################

                    'Reference in the first (lRefInterval = 0) or in the second interval (lRefInterval = 1), at random
                    lRefInterval = Int(Rnd() * 2)

                    ' lRefInterval is 0 or 1 from Int(Rnd() * 2). In that interval the reference
                    ' files are loaded; in the other, the target files. lRRef1Or2 is only the
                    ' interval counter here and is reused for the run length during scoring.
                    For lRRef1Or2 = 0 To 1

                        'Load Reference to PC then TDT ,Set Pause 1 and Wait 2
                        If lRRef1Or2 = lRefInterval Then
                            'Load Reference
                            szError = Output.LoadStimulationFile(szLOff, szROff, , )
                            frmMain.SetStatus("Lref: " & szLOff)
                            frmMain.SetStatus("Rref: " & szROff)
                        Else
                            'Load Target
                            szError = Output.LoadStimulationFile(szLeft, szRight, , )
                            frmMain.SetStatus("Ltar: " & szLeft)
                            frmMain.SetStatus("Rtar: " & szRight)
                        End If

                        'Check for errors
                        If Len(szError) Then GoTo Error_Handler

                        'Wait for second stimulus
                        If lRRef1Or2 = 1 Then

                            ' The inter-stimulus break is waited only before the second interval,
                            ' after its files have been loaded.
                            WaitHP(lStart, 0)
                            If WaitHP(lStart, glInterStimBreak) Then GoTo GoOut_Exp_Canceled 'CANCEL THE WHOLE LOOP

                            If gblnCancel Then
                                frmMain.SetStatus("Stimulation canceled")
                                GoTo GoOut_Exp
                            End If
                        End If

                        frmMain.SetOutputStatus(enumEarChannel.eLeftChannel, 3)
                        frmMain.SetOutputStatus(enumEarChannel.eRightChannel, 3)

                        'Show interval

                        If lRRef1Or2 = lRefInterval Then
                            ' Both branches show the same screen, numbered by the interval.
                            frmExp.ShowStimScreen(lRRef1Or2)
                        Else
                            frmExp.ShowStimScreen(lRRef1Or2)
                        End If

                        Application.DoEvents()

                        WaitHP(lStart, 0)
                        ' Each interval follows the same timing: glPreStimVisu after the screen is
                        ' shown, then the stimulation and WaitForReady(2 * lTO1), then
                        ' glPostStimVisu before the channels reset and screen 256 returns.
                        If WaitHP(lStart, glPreStimVisu) Then GoTo GoOut_Exp_Canceled 'CANCEL THE WHOLE LOOP

                        If gblnCancel Then
                            frmMain.SetStatus("Stimulation canceled")
                            GoTo GoOut_Exp
                        End If

                        'Stimulate
                        szError = Output.StartStimulation()
                        If Len(szError) Then GoTo Error_Handler
                        frmMain.SetStatus("Stimulation in process - Please wait...")

                        'Wait until ready
                        szError = Output.WaitForReady(2 * lTO1, )
                        ' A failed wait reaches Error_Handler, which marks the current item
                        ' FinishedError.
                        If Len(szError) Then GoTo Error_Handler
                        If gblnCancel Then
                            frmMain.SetStatus("Stimulation canceled")
                            GoTo GoOut_Exp
                        End If


                        WaitHP(lStart, 0)
                        If WaitHP(lStart, glPostStimVisu) Then GoTo GoOut_Exp_Canceled 'CANCEL THE WHOLE LOOP

                        frmMain.SetOutputStatus(enumEarChannel.eLeftChannel, 0)
                        frmMain.SetOutputStatus(enumEarChannel.eRightChannel, 0)

                        'Show interval
                        frmExp.ShowStimScreen(256)

                    Next


                    'Ask if Ref or Target is higher
                    If lRefInterval = 0 Then
                        ' 'R T' means the reference played first and 'T R' that it played second;
                        ' the item's decision rule is shown too.
                        frmMain.SetStatus("Waiting for response... (R T) (DR: " & .Item(.ItemIndex, "DEC. RULE") & ")")

                    ElseIf lRefInterval = 1 Then
                        frmMain.SetStatus("Waiting for response... (T R) (DR: " & .Item(.ItemIndex, "DEC. RULE") & ")")

                    End If

                    'Enable and Get Response
                    lResponse = -1

                    'Display Response Field
                    frmExp.EnableResponse(False)
                    ' This wait accepts only 0 or 1 as answers, plus 258 and cancel; 256 and 257
                    ' do not end it.
                    Do
                        Application.DoEvents()
                        frmExp.GetResponse(lResponse)
                    Loop Until lResponse = 0 Or lResponse = 1 Or lResponse = 258 Or gblnCancel

                    'Hide Response Field
                    frmExp.DisableResponse()

                    '############################################
                    'Check for Cancel, Reset, Repeat, Space and Pause 
                    '############################################
                    If gblnCancel Then GoTo GoOut_Exp_Canceled 'CANCEL THE WHOLE LOOP
                    ' 258 at the answer prompt also ends the whole run as a cancel.
                    If lResponse = 258 Then GoTo GoOut_Exp_Canceled 'RETURN

                    '##########################################################################
                    'RESETTING INTERLEAVED
                    '##########################################################################

                    lResp = 0 'Responsestring for calculating Number of Interleaved
                    'Set Status to Processing
                    .ItemStatus(.ItemIndex) = clsItemList.Status.Processing

                    'Clear Result Lable and write selection
                    frmExp.ShowNextScreen("Antwort: Ton " & TStr(lResponse + 1), Color.Black)

                    ' The parity decides which answer is stored as "1". The interval equal to
                    ' lRefInterval plays the reference and the other plays the target. With
                    ' lRefInterval 0 and rule 0, answer 1 (the target interval) gives (1+0+0) Mod 2 = 1
                    ' and is stored as 1. Rule 1 flips this, so answer 0 is stored as 1.
                    If ((lResponse + lRefInterval) + Val(.Item(.ItemIndex, "DEC. RULE"))) Mod 2 = 1 Then
                        '### ITEM RESULT is correct ###

                        'Save Response
                        If Len(.Item(.ItemIndex, "RESPONSES")) = 0 Then
                            ' Responses are stored as '1' or '0', joined with single spaces.
                            .Item(.ItemIndex, "RESPONSES") = "1"
                        Else
                            .Item(.ItemIndex, "RESPONSES") = .Item(.ItemIndex, "RESPONSES") & " 1"
                        End If
                        aszResp = Split(.Item(.ItemIndex, "RESPONSES"), " ")

                        ' The newest-first count reuses lResponse as its loop variable, so the
                        ' answer value is gone after this loop.
                        For lResponse = -UBound(aszResp) To LBound(aszResp)

                            If CDbl(aszResp(-lResponse)) = 1 Then
                                lResp += 1
                            Else
                                Exit For

                            End If

                        Next

                        ' A run length that is a multiple of lXDown1Up completes a step, and the
                        ' count shown is then lXDown1Up instead of 0.
                        lRRef1Or2 = lResp Mod lXDown1Up 'Modulo gibt Rest der Division

                        If lRRef1Or2 = 0 Then
                            lRRef1Or2 = lXDown1Up

                            ' A turnaround is recorded only when the answer just before the last
                            ' lXDown1Up ones is a 0. With 3, '0 1 1 1' records one, while '1 1 1'
                            ' is too short and '0 1 1 1 1 1 1' has a 1 in that place.
                            If UBound(aszResp) >= lXDown1Up Then
                                If CDbl(aszResp(UBound(aszResp) - lXDown1Up)) = 0 Then

                                    Console.WriteLine("TURNAROUND")
                                    ' The turnaround stores this trial's amplitudes as
                                    ' 'left/right'.
                                    szTurn = TStr(dLAmp) & "/" & TStr(dRAmp)
                                    If Len(.Item(.ItemIndex, "TURNAROUNDS")) = 0 Then
                                        .Item(.ItemIndex, "TURNAROUNDS") = szTurn
                                    Else
                                        .Item(.ItemIndex, "TURNAROUNDS") = .Item(.ItemIndex, "TURNAROUNDS") & " " & szTurn
                                    End If

                                    aszTurn = Split(.Item(.ItemIndex, "TURNAROUNDS"), " ")

                                    frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Correct! #" & TStr(lRRef1Or2) & "/" & TStr(lXDown1Up) & "; Number of Turnarounds: " & TStr(UBound(aszTurn) + 1) & "/" & TStr(lTurnarounds))

                                    ' When the number of turnarounds reaches the configured total,
                                    ' CalcThrStdForItem runs first. The item is marked FinishedOK
                                    ' only if that returns no error.
                                    If UBound(aszTurn) + 1 >= lTurnarounds Then
                                        szError = CalcThrStdForItem(.ItemIndex)
                                        If Len(szError) Then GoTo Error_Handler
                                        .ItemStatus(.ItemIndex) = clsItemList.Status.FinishedOK
                                    End If

                                Else
                                    frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Correct! #" & TStr(lRRef1Or2) & "/" & TStr(lXDown1Up))
                                End If
                            Else
                                frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Correct! #" & TStr(lRRef1Or2) & "/" & TStr(lXDown1Up))
                            End If
                        Else
                            frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Correct! #" & TStr(lRRef1Or2) & "/" & TStr(lXDown1Up))
                        End If


                    Else
                        '### ITEM RESULT is wrong ###

                        'Response
                        If Len(.Item(.ItemIndex, "RESPONSES")) = 0 Then
                            .Item(.ItemIndex, "RESPONSES") = "0"
                        Else
                            .Item(.ItemIndex, "RESPONSES") = .Item(.ItemIndex, "RESPONSES") & " 0"
                        End If
                        aszResp = Split(.Item(.ItemIndex, "RESPONSES"), " ")

                        ' After a 0, a turnaround needs at least lXDown1Up earlier answers that
                        ' are all 1. With 3, '1 1 1 0' sums to 3 and records one, while '0 1 1 0'
                        ' sums to 2 and does not.
                        If UBound(aszResp) >= lXDown1Up Then
                            lRespSum = 0

                            For lI = 1 To lXDown1Up
                                lRespSum = lRespSum + Val(aszResp(UBound(aszResp) - lI))
                            Next

                            If lRespSum = lXDown1Up Then

                                Console.WriteLine("TURNAROUND")
                                szTurn = TStr(dLAmp) & "/" & TStr(dRAmp)
                                If Len(.Item(.ItemIndex, "TURNAROUNDS")) = 0 Then
                                    .Item(.ItemIndex, "TURNAROUNDS") = szTurn
                                Else
                                    .Item(.ItemIndex, "TURNAROUNDS") = .Item(.ItemIndex, "TURNAROUNDS") & " " & szTurn
                                End If

                                aszTurn = Split(.Item(.ItemIndex, "TURNAROUNDS"), " ")
                                ' Here the item is marked FinishedOK before the calculation. If
                                ' the calculation fails, Error_Handler then sets FinishedError
                                ' instead.
                                If UBound(aszTurn) + 1 >= lTurnarounds Then
                                    'FINISHED, process results and quit loop
                                    .ItemStatus(.ItemIndex) = clsItemList.Status.FinishedOK

                                    szError = CalcThrStdForItem(.ItemIndex)
                                    If Len(szError) Then GoTo Error_Handler
                                End If

                                frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Wrong! Number of Turnarounds: " & TStr(UBound(aszTurn) + 1) & "/" & TStr(lTurnarounds))

                            Else

                                frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Wrong!")

                            End If
                        Else
                            frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Wrong!")
                        End If

                    End If

                    'Check for errors within .Item
                    If Len(szError) Then GoTo Error_Handler

' Jump target for items ended by MCL or stimulus errors, so they skip presentation and scoring but
' still advance to the next item.
GetNextItem:
                    .SetOptimalColWidth()

                    'Go on to next item...
                Loop Until .NextItem(lNrInterleaved, -1) 'From 1 until user abort (-1 = user cancel) or Ubound(lInterleave) Item = End

                frmMain.SetStatus("Experiment finished.")

GoOut_Exp:

                ' Cancel checks that jump here return an empty string, the same as a normal
                ' finish.
                OnStartExperiment = ""
                Exit Function

            End If ' Close the last else brunch (If end)

        End With 'With ItemList

' Also reached by falling through when one of the setting checks above failed.
Error_Handler:

        'ERROR IN CODE
        ItemList.ItemStatus(ItemList.ItemIndex) = clsItemList.Status.FinishedError
        OnStartExperiment = "Experiment Error: " & szError

        Exit Function
GoOut_Exp_Canceled:

        'CANCELED THROUGH BUTTON
        OnStartExperiment = "Experiment Canceled"

    End Function

    ''' <summary>
    ''' Contains no statements.
    ''' </summary>
    Public Sub OnSnapshot()
    End Sub

    ''' <summary>
    ''' Sets both channel connection flags to True.
    ''' </summary>
    Public Sub OnConnect()
        gblnConnectLeft = True
        gblnConnectRight = True
    End Sub

    Public Sub OnDisconnect()
    End Sub

    ''' <summary>
    ''' Receives the command and its arguments by reference and uses neither.
    ''' </summary>
    Public Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)
    End Sub

End Module
