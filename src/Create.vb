' Checks one row of the stimulation condition list (FWintern.ItemList) and builds the stimulus
' files that row needs for both ears. CheckItemListFlags tests whether each period column is a
' whole multiple of PP and writes the snapped values back into the list. CreateStimSequence reads
' the row and global settings, gets a file name for each reference and target stimulus from
' CreateStimFileName, and passes each one to CreateStimulus. CreateStimulus fills gstLeft or
' gstRight and a clsSTIMULUS, then calls NewStimulus, MatlabStimulus, AssembleStimulus and
' CloseStimulus in that order. Errors come back as strings, and an empty string means success.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Module Create
    '--------------------------------------------------------------------------------
    ' module Create
    ' 
    ' Calculates the currently displayed list of stimulation conditions for
    ' sanity and creates the necessary files
    '--------------------------------------------------------------------------------

    Function CheckItemListFlags(ByRef lRow As Integer) As String

        Dim NrRPTS As Double
        Dim NrTPTS As Double
        Dim PP As Double
        Dim lRefPP As Double
        Dim lTargetPP As Double
        Dim sMessage As String
        Dim sMessageReff As String
        Dim sMessageTar As String
        Dim sMessageLine As String

        sMessage = ""
        sMessageReff = ""
        sMessageTar = ""
        sMessageLine = "Line " & TStr(lRow + 1) & ":" & vbCrLf

        ' Val turns a blank or non-numeric cell into 0, so every ratio below depends on PP.
        PP = Val(FWintern.ItemList.Item(lRow, "PP"))
        lRefPP = Val(FWintern.ItemList.Item(lRow, "REF PP"))
        lTargetPP = Val(FWintern.ItemList.Item(lRow, "TARGET PP"))

        NrRPTS = lRefPP / PP
        NrTPTS = lTargetPP / PP

        ' A period counts as whole when its ratio to PP equals its rounded value. For example, PP
        ' 500 and REF PP 2100 give 4.2, which rounds to 4; 4.2/4 = 1.05, so the message is set.
        ' Math.Round rounds halves to even, so 2.5 becomes 2.
        If NrRPTS / Round(NrRPTS) <> 1 Then
            sMessageReff = "Reference PP has to be an integer multiple of the Pulse Period." & vbCrLf
        End If

        If NrTPTS / Round(NrTPTS) <> 1 Then
            sMessageTar = "Target PP has to be an integer multiple of the Pulse Period." & vbCrLf
        End If

        ' The rounded multiples are always written back, even when a message is returned. The row
        ' above therefore ends up with REF PP 2000.
        FWintern.ItemList.Item(lRow, "REF PP") = TStr(Round(NrRPTS) * PP)
        FWintern.ItemList.Item(lRow, "TARGET PP") = TStr(Round(NrTPTS) * PP)

        ' The message is built only if one or both checks failed. The row number is shown as lRow
        ' + 1, so the user sees 1-based lines.
        If Len(sMessageReff) <> 0 Or Len(sMessageTar) <> 0 Then
            sMessage = sMessageLine & sMessageReff & sMessageTar
        End If

        CheckItemListFlags = sMessage

    End Function

    ''' <summary>
    ''' Joins every parameter to a fixed label, so the same parameter set always produces the same
    ''' name. CreateStimSequence relies on this through CheckStimulationFile to reuse existing
    ''' reference files. The lAmPeriod slot receives the REF or TARGET PP value.
    ''' </summary>
    Function CreateStimFileName(ByRef sPP As Double, ByRef lSipiWidth As Double, ByRef lSipiPhase As Double, ByRef lMD As Double, ByRef lAmPeriod As Double, ByRef lSipiFactor As Double, ByRef sAmp As Double, ByRef lTrapLength As Integer, ByRef lTrapNr As Integer, ByRef sTrapInterval As Double, ByRef lRampOn As Integer, ByRef lRampOff As Integer, ByRef lCh As String) As String

        Dim szStimName As String

        szStimName = "stim_PP" & TStr(sPP) & "SIPIwi" & TStr(lSipiWidth) & "SIPIph" & TStr(lSipiPhase) & "MD" & TStr(lMD) & "AMperiod" & TStr(lAmPeriod) & "SIPIfactor" & TStr(lSipiFactor) & "Amp" & TStr(sAmp) & "TrLen" & TStr(lTrapLength) & "Tr#" & TStr(lTrapNr) & "TrInt" & TStr(sTrapInterval) & "RampOn" & TStr(lRampOn) & "RampOff" & TStr(lRampOff) & "_" & lCh

        CreateStimFileName = szStimName

    End Function

    ''' <summary>
    ''' Builds one stimulus for one ear. The steps are: set up the global ear object, open it with
    ''' NewStimulus, fill the local stim object, compute the pulse data with MatlabStimulus,
    ''' assemble the result and close it. The first failing step jumps to the error label.
    ''' </summary>
    Function CreateStimulus(ByRef lEl As Integer, ByRef lCh As Integer, ByRef sPP As Double, ByRef lSipiWidth As Double, ByRef lSipiPhase As Double, ByRef lMD As Double, ByRef lPeriod As Double, ByRef lSipiPeriod As Double, ByRef sAmp As Double, ByRef lTrapLength As Integer, ByRef sTrapInterval As Double, ByRef lTrapNr As Integer, ByRef lRampOn As Integer, ByRef lRampOff As Integer, ByRef szStimName As String) As String

        '   Calculates the stimulus for one ear
        ' Parameters:
        '   lEl     : electrode number
        '   lCh     : channel (0 - Left, 1 - Right)
        '   lPeriod : pulse period for REF or TAR stimulus conditions

        Dim ErrMessage As String
        Dim lOffset As Integer
        Dim lTrapNumber As Integer
        Dim stim As New clsSTIMULUS

        ' Stored in an Integer, so the quotient is rounded. For example, lTrapLength 500 and sPP
        ' 1000 give 1000*500/1000 = 500.
        lTrapNumber = 1000 * lTrapLength / sPP

        ' Only the left and right channel values have a branch. Any other lCh builds nothing and
        ' still returns "".
        Select Case lCh
            Case enumEarChannel.eLeftChannel
                '--- construct left object
                With stim
                    ' The file name and frequency parameter table are put on gstLeft before it is
                    ' handed to NewStimulus.
                    With gstLeft
                        .szStimFile = szStimName
                        .freqPar = gfreqParL
                    End With

                    ErrMessage = NewStimulus(gstLeft)
                    If Len(ErrMessage) Then GoTo AssignStimulus_Error

                    ' --- display settings
                    Call frmMain.SetStatus("Stimulus for the left ear: F0:" & VB6.Format(lPeriod, "#0") & " SIPIperiod:" & VB6.Format(lSipiPeriod, "#0") & " PPer:" & VB6.Format(sPP, "#0"))
                    Call frmMain.SetOutputStatus(enumEarChannel.eLeftChannel, enumBlockStatus.bsBlockBusy)

                    .lElectrode = lEl
                    .sAmp = sAmp
                    ' Electrodes are 1-based and gfreqParL is 0-based, hence lEl - 1.
                    ' CreateStimSequence checks the array bound for the configured electrode
                    ' before calling here.
                    .lRange = gfreqParL(lEl - 1).lRange
                    ' The phase duration and pulse period are divided by gstLeft.sTimeBase and
                    ' rounded, giving a count of time-base steps. For example, sPP 1000 with a
                    ' time base of 2.5 gives 400.
                    .lPhDur = Round(gfreqParL(lEl - 1).lPhDur / gstLeft.sTimeBase)
                    .lPulsePeriod = Round(sPP / gstLeft.sTimeBase)
                    lOffset = Round(glOffsetL / gstLeft.sTimeBase)

                    Select Case glExpType
                        Case enumExperi.eVOPLS

                            ' Only the eVOPLS experiment type fills the pulse data; any other type
                            ' moves straight on to AssembleStimulus. The ramp durations become
                            ' pulse counts with 1000*ramp/sPP, so 50 and 1000 give 50. The trap
                            ' spacing (length + interval)*1000 is expressed in time-base steps.
                            ' 1000000/lPeriod turns the period into a rate, so 2000 gives 500. The
                            ' sTHR value fills two argument positions.
                            ErrMessage = MatlabStimulus("PitchSIPIGen", .sAmp, .lRange, .lElectrode, .lPhDur, lTrapNumber, .lPulsePeriod, lOffset, Round(1000 * lRampOn / sPP), Round(1000 * lRampOff / sPP), gfreqParL(lEl - 1).sTHR, gfreqParL(lEl - 1).sTHR, lTrapNr, Round((lTrapLength + sTrapInterval) * 1000 / gstLeft.sTimeBase), lSipiWidth, lSipiPeriod, 1000000 / lPeriod, lMD, lSipiPhase)
                    End Select

                    If Len(ErrMessage) Then GoTo AssignStimulus_Error

                    ' --- close stimulus file
                    ErrMessage = AssembleStimulus(gblnShowStimulus)
                    ' AssembleStimulus is called with gblnShowStimulus; an error from it skips the
                    ' ready status and CloseStimulus.
                    If Len(ErrMessage) Then GoTo AssignStimulus_Error

                    ' --- display settings
                    Call frmMain.SetOutputStatus(enumEarChannel.eLeftChannel, enumBlockStatus.bsBlockReady)

                    ' szStimName is ByRef, so the caller's name variable receives whatever file
                    ' name gstLeft holds after assembly.
                    szStimName = gstLeft.szStimFile
                    Call CloseStimulus()

                End With

            Case enumEarChannel.eRightChannel
                '--- construct right object
                With stim
                    With gstRight
                        .szStimFile = szStimName
                        .freqPar = gfreqParR
                    End With

                    ErrMessage = NewStimulus(gstRight)
                    If Len(ErrMessage) Then GoTo AssignStimulus_Error

                    ' --- display settings
                    Call frmMain.SetStatus("Stimulus for the right ear: " & VB6.Format(lPeriod, "#0") & "/" & VB6.Format(lPeriod, "#0") & " PPer:" & VB6.Format(sPP, "#0"))
                    ' This branch mirrors the left one, using gstRight, gfreqParR and glOffsetR.
                    Call frmMain.SetOutputStatus(enumEarChannel.eRightChannel, enumBlockStatus.bsBlockBusy)

                    .lElectrode = lEl
                    .sAmp = sAmp
                    .lRange = gfreqParR(lEl - 1).lRange
                    .lPhDur = Round(gfreqParR(lEl - 1).lPhDur / gstRight.sTimeBase)
                    .lPulsePeriod = Round(sPP / gstRight.sTimeBase)
                    lOffset = Round(glOffsetR / gstRight.sTimeBase)

                    Select Case glExpType
                        Case enumExperi.eVOPLS

                            ErrMessage = MatlabStimulus("PitchSIPIGen", .sAmp, .lRange, .lElectrode, .lPhDur, lTrapNumber, .lPulsePeriod, lOffset, Round(1000 * lRampOn / sPP), Round(1000 * lRampOff / sPP), gfreqParR(lEl - 1).sTHR, gfreqParR(lEl - 1).sTHR, lTrapNr, Round((lTrapLength + sTrapInterval) * 1000 / gstRight.sTimeBase), lSipiWidth, lSipiPeriod, 1000000 / lPeriod, lMD, lSipiPhase)
                    End Select

                    If Len(ErrMessage) Then GoTo AssignStimulus_Error

                    ' --- close stimulus file
                    ErrMessage = AssembleStimulus(gblnShowStimulus)
                    If Len(ErrMessage) Then GoTo AssignStimulus_Error

                    ' --- display settings
                    Call frmMain.SetOutputStatus(enumEarChannel.eRightChannel, enumBlockStatus.bsBlockReady)

                    szStimName = gstRight.szStimFile
                    Call CloseStimulus()

                End With
        End Select

        CreateStimulus = ""
        Exit Function

AssignStimulus_Error:

        ' The prefix names this function, so the caller can see where a message came from.
        CreateStimulus = "CreateStimulus: " & ErrMessage

    End Function

''' <summary>
''' Builds the reference and target stimuli for row lRow and returns their file names through the
''' four ByRef strings. An amplitude of -1 skips that ear's stimulus and leaves its name unchanged.
''' -200 is the sentinel that means "use the START AMP column".
''' </summary>
Function CreateStimSequence(ByVal lRow As Integer, _
                            ByRef szLeft As String, _
                            ByRef szRight As String, _
                            ByRef szLeftref As String, _
                            ByRef szRightref As String, _
                            Optional ByVal sAmpLtar As Double = - 200, _
                            Optional ByVal sAmpRtar As Double = - 200) As String

        Dim ErrMessage As String

        '   Assign the stimili for the reference and the target signal
        ' Parameters:
        '   lRow       : current row in the list
        '   szLeft     : stimulus file name for the left ear for target signal
        '   szRight    : stimulus file name for the right ear for target signal
        '   szLeftref  : stimulus file name for the left ear for reference signal
        '   szRightref : stimulus file name for the right ear for reference signal
        '   sAmpLtar   : target amplitude for the left ear: if sAmpLtar = -200, DON'T override ItemList amplitude (default)
        '   sAmpRtar   : target amplitude for the right ear: if sAmpRtar = -200, DON'T override ItemList amplitude (default)

        Dim lSipiPeriod As Double
        Dim lSipiFact As Double
        Dim lRampOn As Integer
        Dim lRampOff As Integer
        Dim lTrapLength As Integer
        Dim lTrapNr As Integer
        Dim sTrapInterval As Double
        Dim lRefSIPIw As Double
        Dim lRefSIPIp As Double
        Dim lRefMD As Double
        Dim lRefPP As Double
        Dim lTarSIPIw As Double
        Dim lTarSIPIp As Double
        Dim lTarMD As Double
        Dim lTarPP As Double
        Dim sAmpRefL As Double
        Dim sAmpRefR As Double
        Dim sAmpTarL As Double
        Dim sAmpTarR As Double
        Dim lAmpPeriodRef As Double
        Dim lAmpPeriodTar As Double

        ErrMessage = ""

        lTarSIPIp = 90
        lRefSIPIp = 90

        ' The checks append to ErrMessage rather than stopping, so one message can report several
        ' problems before the jump.
        If glElectrodeL < 1 Or glElectrodeR < 1 Then
            ErrMessage = ErrMessage & "No Electrodes/Acoust. Channel specified" & vbCrLf
        End If

        ' If the parameter table has no entry at index electrode - 1, CreateStimulus would index
        ' past its end.
        If GetUbound(gfreqParL) < glElectrodeL - 1 Then
            ErrMessage = ErrMessage & "Left Channel: Signal not specified for electrode " & TStr(glElectrodeL) & vbCrLf
        End If

        If GetUbound(gfreqParR) < glElectrodeR - 1 Then
            ErrMessage = ErrMessage & "Right Channel: Signal not specified for electrode " & TStr(glElectrodeR) & vbCrLf
        End If

        If Len(ErrMessage) Then
            GoTo AssignStimulus_Error
        End If

        lTrapLength = glTrapLength
        sTrapInterval = gsTrapInterval
        lRampOn = glRampOnDuration
        lRampOff = glRampOffDuration
        lTrapNr = glTrapNumber

        ' The PP column is passed on as the pulse period (sPP), and REF/TARGET PP are passed as
        ' lPeriod.
        lSipiPeriod = Val(FWintern.ItemList.Item(lRow, "PP"))
        lSipiFact = Val(FWintern.ItemList.Item(lRow, "SIPI FACTOR"))

        lRefPP = Val(FWintern.ItemList.Item(lRow, "REF PP"))
        lRefMD = Val(FWintern.ItemList.Item(lRow, "REF MD"))
        lRefSIPIw = Val(FWintern.ItemList.Item(lRow, "REF SIPI WIDTH"))
        lRefSIPIp = Val(FWintern.ItemList.Item(lRow, "REF SIPI PHASE"))

        lTarPP = Val(FWintern.ItemList.Item(lRow, "TARGET PP"))
        lTarMD = Val(FWintern.ItemList.Item(lRow, "TARGET MD"))

        lTarSIPIw = Val(FWintern.ItemList.Item(lRow, "TARGET SIPI WIDTH"))
        lTarSIPIp = Val(FWintern.ItemList.Item(lRow, "TARGET SIPI PHASE"))

        '--- Referenz Channel
        sAmpRefL = glRefAmpL
        ' The reference amplitudes come from globals, not from the row, so every row shares the
        ' same reference level.
        sAmpRefR = glRefAmpR

        ' The SIPI period is the factor times the period divided by 1000. For example, factor 2
        ' and REF PP 4000 give 8. It is passed to CreateStimulus as lSipiPeriod.
        lAmpPeriodRef = lSipiFact * lRefPP / 1000
        lAmpPeriodTar = lSipiFact * lTarPP / 1000

        If Len(ErrMessage) Then
            GoTo AssignStimulus_Error
        End If

        '--- assign stimuli
        If sAmpRefL <> -1 Then
            '--- create names for reference stimulus
            szLeftref = CreateStimFileName(lSipiPeriod, lRefSIPIw, lRefSIPIp, lRefMD, lRefPP, lSipiFact, sAmpRefL, lTrapLength, lTrapNr, sTrapInterval, lRampOn, lRampOff, "L")
            ' A reference file is built only when CheckStimulationFile returns False. If the file
            ' is found, szLeftref still gets the name but no file is built.
            If CheckStimulationFile(szLeftref) = False Then
                '--- create reference stimuli for the left ear
                ErrMessage = CreateStimulus(glElectrodeL, enumEarChannel.eLeftChannel, lSipiPeriod, lRefSIPIw, lRefSIPIp, lRefMD, lRefPP, lAmpPeriodRef, sAmpRefL, lTrapLength, sTrapInterval, lTrapNr, lRampOn, lRampOff, szLeftref)
                If Len(ErrMessage) Then GoTo AssignStimulus_Error
            End If
        End If

        If sAmpRefR <> -1 Then
            '--- create names for the reference stimulus
            szRightref = CreateStimFileName(lSipiPeriod, lRefSIPIw, lRefSIPIp, lRefMD, lRefPP, lSipiFact, sAmpRefR, lTrapLength, lTrapNr, sTrapInterval, lRampOn, lRampOff, "R")
            If CheckStimulationFile(szRightref) = False Then
                '--- create reference stimuli for the right ear
                ErrMessage = CreateStimulus(glElectrodeR, enumEarChannel.eRightChannel, lSipiPeriod, lRefSIPIw, lRefSIPIp, lRefMD, lRefPP, lAmpPeriodRef, sAmpRefR, lTrapLength, sTrapInterval, lTrapNr, lRampOn, lRampOff, szRightref)
                If Len(ErrMessage) Then GoTo AssignStimulus_Error
            End If
        End If

        '--- Signal Channel
        If sAmpLtar = - 200 Then
            ' The row's own start amplitude is used only when the caller left the -200 default.
            sAmpTarL = Val(FWintern.ItemList.Item(lRow, "START AMP L"))
        Else
            sAmpTarL = sAmpLtar
        End If

        If sAmpRtar = - 200 Then
            sAmpTarR = Val(FWintern.ItemList.Item(lRow, "START AMP R"))
        Else
            sAmpTarR = sAmpRtar
        End If

        ' Target stimuli are built on every call, without checking whether the file exists. This
        ' lets the caller change sAmpLtar/sAmpRtar from one call to the next.
        If sAmpTarL <> -1 Then
            '--- create names for the target stimulus
            szLeft = CreateStimFileName(lSipiPeriod, lTarSIPIw, lTarSIPIp, lTarMD, lTarPP, lSipiFact, sAmpTarL, lTrapLength, lTrapNr, sTrapInterval, lRampOn, lRampOff, "L")
            '--- create target stimuli for the left ear
            ErrMessage = CreateStimulus(glElectrodeL, enumEarChannel.eLeftChannel, lSipiPeriod, lTarSIPIw, lTarSIPIp, lTarMD, lTarPP, lAmpPeriodTar, sAmpTarL, lTrapLength, sTrapInterval, lTrapNr, lRampOn, lRampOff, szLeft)
            If Len(ErrMessage) Then GoTo AssignStimulus_Error
        End If

        If sAmpTarR <> -1 Then
            '--- create names for the target stimulus
            szRight = CreateStimFileName(lSipiPeriod, lTarSIPIw, lTarSIPIp, lTarMD, lTarPP, lSipiFact, sAmpTarR, lTrapLength, lTrapNr, sTrapInterval, lRampOn, lRampOff, "R")
            ' --- create target stimuli for the right ear
            ErrMessage = CreateStimulus(glElectrodeR, enumEarChannel.eRightChannel, lSipiPeriod, lTarSIPIw, lTarSIPIp, lTarMD, lTarPP, lAmpPeriodTar, sAmpTarR, lTrapLength, sTrapInterval, lTrapNr, lRampOn, lRampOff, szRight)
            If Len(ErrMessage) Then GoTo AssignStimulus_Error
        End If

        CreateStimSequence = ""
        Exit Function

AssignStimulus_Error:

        ' The message is returned as it is. Messages from CreateStimulus already carry their own
        ' prefix.
        CreateStimSequence = ErrMessage

End Function

End Module
