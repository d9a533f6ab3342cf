''' <summary>
''' Collects one answer at a time from the listener. Every source of an answer goes through
''' SetResponse: the Start button, a response button or a mapped key. SetResponse stores the answer
''' only while EnableButtons has turned responses on, and callers take it through GetResponse, which
''' clears it. Init has to run before the response buttons are renamed, moved or enabled, since
''' acmdResponse stays Nothing until then.
''' </summary>
Public Class frmExp
    Inherits Form
    '--------------------------------------------------------------------------------
    ' form frmExp
    '
    ' The listener's window: the request, one mark per interval, a Start button,
    ' the response buttons on a 3x3 grid and a progress bar. An answer (a response
    ' button or key i gives i, Start 256, Next 257, Escape 258) counts only while
    ' responses are enabled, and GetResponse hands it over once.
    '--------------------------------------------------------------------------------

    Public Enum Modes
        EXPERIMENT
    End Enum

    Public Enum EXPFLAGS
        NONE = 0
    End Enum

    Private lblRequest As New Label With {.Dock = DockStyle.Top, .Height = 50, .TextAlign = ContentAlignment.MiddleCenter}
    Private pnlMarks As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 70}
    Private lblInfo As New Label With {.Dock = DockStyle.Top, .Height = 60, .TextAlign = ContentAlignment.MiddleCenter}
    Friend cmdStart As New Button With {.Text = "Start", .Dock = DockStyle.Top, .Height = 50}
    Private tblButtons As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 3}
    Private prgProgress As New ProgressBar With {.Dock = DockStyle.Bottom}
    Private lblProgress As New Label With {.Dock = DockStyle.Bottom}

    Friend acmdResponse() As Button
    Private alblMarks() As Label
    ''' <summary>
    ''' Empty rather than Nothing, so OnKeyDown finds no response key before SetResponseKeys is
    ''' called.
    ''' </summary>
    Private malKeys() As Integer = {}
    Private mlStartKey As Integer
    Private mlNextKey As Integer
    Private mblnEnabled As Boolean
    ''' <summary>
    ''' -1 means no answer is waiting.
    ''' </summary>
    Private mlResponse As Integer = -1

    Public Sub New()

        Text = "Experiment"
        StartPosition = FormStartPosition.Manual
        ' Lets OnKeyDown see keys even while a button has the focus.
        KeyPreview = True
        Font = New Font(Font.FontFamily, 14)
        For lI As Integer = 0 To 2
            tblButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33))
            tblButtons.RowStyles.Add(New RowStyle(SizeType.Percent, 33))
        Next
        AddHandler cmdStart.Click, Sub() SetResponse(256)
        ' Docking is laid out from the last control in the collection to the first. So lblProgress
        ' sits under prgProgress at the bottom, lblRequest is topmost with pnlMarks, lblInfo and
        ' cmdStart stacked below it, and tblButtons, listed first, fills what is left.
        Controls.AddRange({tblButtons, cmdStart, lblInfo, pnlMarks, lblRequest, prgProgress, lblProgress})

    End Sub

    '--------------------------------------------------------------------------------
    ' Makes lAFC response buttons and lIFC interval marks.
    ' Returns "" on success, otherwise the error text.
    '--------------------------------------------------------------------------------
    Public Function Init(ByVal lMode As Modes, ByVal lAFC As Integer, ByVal lIFC As Integer, ByVal lFlags As EXPFLAGS) As String

        Dim lI As Integer

        If lAFC < 1 Or lIFC < 1 Then Return "Init: " & TStr(lAFC) & " responses and " & TStr(lIFC) & " intervals; at least one of each is needed."

        tblButtons.Controls.Clear()
        ReDim acmdResponse(lAFC - 1)
        For lI = 0 To lAFC - 1
            ' A copy per pass: the lambda would otherwise capture lI, which is declared outside
            ' the loop, and every button would give lAFC once the loop has ended.
            Dim lResponse As Integer = lI
            acmdResponse(lI) = New Button With {.Dock = DockStyle.Fill, .Text = TStr(lI + 1)}
            AddHandler acmdResponse(lI).Click, Sub() SetResponse(lResponse)
            ' Row by row from the top left: button 4 goes to column 1, row 1, the centre cell.
            tblButtons.Controls.Add(acmdResponse(lI), lI Mod 3, lI \ 3)
        Next

        pnlMarks.Controls.Clear()
        ReDim alblMarks(lIFC - 1)
        For lI = 0 To lIFC - 1
            alblMarks(lI) = New Label With {.Text = TStr(lI + 1), .Size = New Size(60, 60), .BorderStyle = BorderStyle.FixedSingle, .TextAlign = ContentAlignment.MiddleCenter}
        Next
        pnlMarks.Controls.AddRange(alblMarks)

        DisableResponse()
        mlResponse = -1
        Init = ""

    End Function

    Public Sub SetResponseNames(ByVal asz() As String)
        ' Only as many entries as there are both names and buttons are used; five names for three
        ' buttons rename three, and an empty array renames none.
        For lI As Integer = 0 To Math.Min(UBound(asz), UBound(acmdResponse))
            acmdResponse(lI).Text = asz(lI)
        Next
    End Sub

    ' Response button i goes to cell alPos(i) of the 3x3 grid (0 top left ... 8 bottom right)
    Public Sub SetResponseButtons(ByVal alPos() As Integer, ByVal lFlags As Integer)
        ' Same mapping as in Init: position 8 gives column 2, row 2, the bottom right cell.
        For lI As Integer = 0 To Math.Min(UBound(alPos), UBound(acmdResponse))
            tblButtons.SetCellPosition(acmdResponse(lI), New TableLayoutPanelCellPosition(alPos(lI) Mod 3, alPos(lI) \ 3))
        Next
    End Sub

    Public Sub SetResponseKeys(ByVal alKeys() As Integer, ByVal lStartKey As Integer, ByVal lNextKey As Integer)
        malKeys = alKeys
        mlStartKey = lStartKey
        mlNextKey = lNextKey
    End Sub

    Public Sub SetRequestText(ByVal szText As String)
        lblRequest.Text = szText
    End Sub

    Public Sub SetSize(ByVal lLeft As Integer, ByVal lWidth As Integer, ByVal lTop As Integer, ByVal lHeight As Integer)
        ' The arguments come as left, width, top, height, unlike the Rectangle constructor's x, y,
        ' width, height.
        Bounds = New Rectangle(lLeft, lTop, lWidth, lHeight)
    End Sub

    Public Sub SetProgress(ByVal lValue As Integer, ByVal szText As String)
        ' A value outside the bar's Minimum to Maximum, 0 to 100 unless changed, throws
        ' ArgumentOutOfRangeException.
        prgProgress.Value = lValue
        lblProgress.Text = szText
    End Sub

    Public Sub ShowBlankScreen(ByVal blnOnTop As Boolean)
        TopMost = blnOnTop
        lblInfo.Text = ""
        cmdStart.Visible = False
        tblButtons.Visible = False
        ' 256 matches no mark index here, so every mark loses its highlight.
        ShowStimScreen(256)
    End Sub

    Public Sub ShowStartScreen(Optional ByVal szText As String = "")
        lblInfo.ForeColor = ForeColor
        lblInfo.Text = szText
        cmdStart.Visible = True
        tblButtons.Visible = True
    End Sub

    ' Marks interval lInterval (from 0); 256 marks none
    Public Sub ShowStimScreen(ByVal lInterval As Integer)
        For lI As Integer = 0 To GetUbound(alblMarks)
            alblMarks(lI).BackColor = IIf(lI = lInterval, Color.Yellow, BackColor)
        Next
    End Sub

    Public Sub ShowNextScreen(ByVal szText As String, ByVal color As Color)
        lblInfo.ForeColor = color
        lblInfo.Text = szText
    End Sub

    ' The flag is taken as the caller gives it: responses count from now on either way
    Public Sub EnableResponse(ByVal blnFlag As Boolean)
        EnableButtons(True)
    End Sub

    Public Sub DisableResponse()
        EnableButtons(False)
    End Sub

    Private Sub EnableButtons(ByVal blnEnabled As Boolean)
        mblnEnabled = blnEnabled
        cmdStart.Enabled = blnEnabled
        ' acmdResponse is Nothing before Init, so this loop needs Init to have run.
        For Each cmd As Button In acmdResponse
            cmd.Enabled = blnEnabled
        Next
    End Sub

    ' Hands over the answer given since the last call, once; lResponse stays when there is none
    Public Sub GetResponse(ByRef lResponse As Integer)
        If mlResponse = -1 Then Exit Sub
        lResponse = mlResponse
        ' Clearing makes each answer go out once; later calls leave the caller's variable
        ' untouched until a new answer comes.
        mlResponse = -1
    End Sub

    Private Sub SetResponse(ByVal lResponse As Integer)
        ' While responses are disabled an answer is dropped, not queued; an answer not yet read is
        ' overwritten by the next one.
        If mblnEnabled Then mlResponse = lResponse
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)

        MyBase.OnKeyDown(e)
        ' Response keys are checked first. With malKeys {Keys.Left, Keys.Right}, Right gives 1
        ' even if it is also the start key, and a key listed twice gives its first index.
        Dim lI As Integer = Array.IndexOf(malKeys, CInt(e.KeyCode))
        If lI >= 0 Then
            SetResponse(lI)
        ElseIf e.KeyCode = mlStartKey Then
            SetResponse(256)
        ElseIf e.KeyCode = mlNextKey Then
            SetResponse(257)
        ElseIf e.KeyCode = Keys.Escape Then
            SetResponse(258)
        End If

    End Sub

End Class
