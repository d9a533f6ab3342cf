' Stand-in for the stimulation device, which is not to be had here. LoadStimulationFile takes the
' files of both ears from the stimulus folder (an empty name leaves that ear silent);
' StartStimulation "plays" them by printing one line that names them; playing ends at once.
Module Output

    Private mszLoaded(1) As String

    Public Function Send(ByVal szAddress As String, ByVal ParamArray avarArgs() As Object) As String
        Send = ""
    End Function

    Public Function LoadStimulationFile(ByVal szLeft As String, ByVal szRight As String, Optional ByVal lOffsetL As Integer = 0, Optional ByVal lOffsetR As Integer = 0) As String

        For Each szFile As String In {szLeft, szRight}
            If Len(szFile) > 0 AndAlso Not CheckStimulationFile(szFile) Then Return "LoadStimulationFile: no file " & szFile & " in " & gszStimDir
        Next
        mszLoaded = {szLeft, szRight}
        LoadStimulationFile = ""

    End Function

    Public Function StartStimulation() As String

        If Len(mszLoaded(0)) = 0 And Len(mszLoaded(1)) = 0 Then Return "StartStimulation: nothing loaded"
        Console.WriteLine("Output: playing L=" & mszLoaded(0) & " R=" & mszLoaded(1))
        StartStimulation = ""

    End Function

    Public Function WaitForReady(ByVal lTimeOut As Integer, Optional ByVal lFlags As Integer = 0) As String
        WaitForReady = ""
    End Function

End Module
