Module Stimulus
    '--------------------------------------------------------------------------------
    ' module Stimulus
    '
    ' Makes the stimulus files: a stimulus is opened for one ear, MATLAB statements
    ' are run for it, and what was run is written to a file in the stimulus folder.
    '--------------------------------------------------------------------------------

    Public Enum enumEarChannel
        eLeftChannel = 0
        eRightChannel = 1
    End Enum

    ' A block's status: 0 idle, being made, made, 3 playing
    Public Enum enumBlockStatus
        bsBlockBusy = 1
        bsBlockReady = 2
    End Enum

    Public Enum enumExperi
        eVOPLS = 0
    End Enum

    ' The stimulus of one ear: its file, the ear's electrode parameters and the output's time base (us)
    Public Structure EarStimulus
        Dim szStimFile As String
        Dim freqPar() As ElectrodePar
        Dim sTimeBase As Single
    End Structure

    Public gstLeft As EarStimulus = New EarStimulus With {.sTimeBase = 1}
    Public gstRight As EarStimulus = New EarStimulus With {.sTimeBase = 1}

    Private mobjMatlab As Object
    Private mszStimFile As String = ""
    Private mszContent As String = ""

    Public Function NewStimulus(ByRef st As EarStimulus) As String

        mszStimFile = st.szStimFile
        mszContent = ""
        NewStimulus = ""

    End Function

    '--------------------------------------------------------------------------------
    ' Runs szFunction(arg1, arg2, ...); in MATLAB and adds statement and answer to
    ' the current stimulus. Returns "" on success, otherwise the error text.
    '--------------------------------------------------------------------------------
    Public Function MatlabStimulus(ByVal szFunction As String, ByVal ParamArray avarArgs() As Object) As String

        Dim szCommand As String = szFunction & "("
        Dim szAnswer As String
        Dim lI As Integer

        For lI = 0 To UBound(avarArgs)
            If lI > 0 Then szCommand &= ", "
            szCommand &= TStr(avarArgs(lI))
        Next
        szCommand &= ");"

        Try
            If mobjMatlab Is Nothing Then mobjMatlab = CreateObject("Matlab.Application")
            szAnswer = mobjMatlab.Execute(szCommand) & ""
        Catch ex As Exception
            Return "MATLAB not available: " & ex.Message
        End Try

        mszContent &= szCommand & vbCrLf & szAnswer
        If szAnswer.StartsWith("??? ") Or szAnswer.StartsWith("Error") Then Return "MATLAB: " & szAnswer
        MatlabStimulus = ""

    End Function

    Public Function AssembleStimulus(ByVal blnShow As Boolean) As String

        Try
            IO.Directory.CreateDirectory(gszStimDir)
            IO.File.WriteAllText(IO.Path.Combine(gszStimDir, mszStimFile), mszContent)
        Catch ex As Exception
            Return "AssembleStimulus: " & ex.Message
        End Try

        If blnShow Then MsgBox(mszContent, MsgBoxStyle.Information, mszStimFile)
        AssembleStimulus = ""

    End Function

    Public Sub CloseStimulus()
        mszStimFile = ""
        mszContent = ""
    End Sub

    Public Function CheckStimulationFile(ByVal szName As String) As Boolean
        CheckStimulationFile = IO.File.Exists(IO.Path.Combine(gszStimDir, szName))
    End Function

End Module

' The stimulus parameters of one ear as they are handed to MATLAB
Public Class clsSTIMULUS
    Public lElectrode As Integer
    Public sAmp As Single
    Public lRange As Integer
    Public lPhDur As Integer
    Public lPulsePeriod As Integer
End Class
