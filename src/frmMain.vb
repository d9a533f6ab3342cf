''' <summary>
''' Builds the main window in code and routes its commands to the experiment's event handlers.
''' AddCommand wraps each command button: it clears gblnCancel, runs the action, then redraws the
''' ears' output labels. The Show button hands the result list's index and the sorted selected rows
''' to Results.ShowResult.
''' </summary>
Public Class frmMain
    Inherits Form
    '--------------------------------------------------------------------------------
    ' form frmMain
    '
    ' The main window: the commands, the item list, the status line, the progress
    ' bar, the output status of each ear and the result list
    '--------------------------------------------------------------------------------

    Friend grdItems As New DataGridView With {.Dock = DockStyle.Fill, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .ReadOnly = True}
    Private pnlCommands As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
    Private pnlStatus As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
    Private lblStatus As New Label With {.Dock = DockStyle.Bottom, .Height = 24, .BorderStyle = BorderStyle.Fixed3D}
    Private prgProgress As New ProgressBar With {.Width = 200}
    Private alblOutput() As Label = {New Label With {.Width = 220}, New Label With {.Width = 220}}
    Private cboResults As New ComboBox With {.Width = 300, .DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Each ear's output status, used as an index into ShowOutput's four state names; a value
    ''' outside 0 to 3 throws IndexOutOfRangeException there.
    ''' </summary>
    Private malOutput(1) As Integer

    Public Sub New()

        Text = "Adaptive Loudness Balancing, SIPI"
        Size = New Size(1200, 600)

        AddCommand("Settings...", Sub() frmSettings.ShowDialog(Me))
        AddCommand("Create Item List", Sub() ExpSuite.Events.OnCreateItemList())
        AddCommand("Create All Stimuli", Sub() ExpSuite.Events.OnCreateAllStimuli())
        AddCommand("Stimulate Selected", AddressOf StimulateSelected)
        AddCommand("Stimulate All", Sub() ExpSuite.Events.OnStimulateAll())
        AddCommand("Start Experiment", AddressOf StartExperiment)
        ' AddCommand first clears gblnCancel and this then sets it, so the flag ends True; only a
        ' running loop that pumps messages, as WaitHP does, gets to see this click.
        AddCommand("Cancel", Sub() gblnCancel = True)
        AddCommand("Connect", Sub() ExpSuite.Events.OnConnect())
        AddCommand("Disconnect", AddressOf Disconnect)

        Dim cmdShow As New Button With {.Text = "Show", .AutoSize = True}
        ' Not a command, so gblnCancel stays as it is; with no result entry chosen, index -1
        ' matches no case in ShowResult.
        AddHandler cmdShow.Click, Sub() Results.ShowResult(cboResults.SelectedIndex, GetSelectedRows())
        pnlStatus.Controls.AddRange({prgProgress, alblOutput(0), alblOutput(1), cboResults, cmdShow})

        ' The last control docks first: pnlStatus takes the bottom, lblStatus sits above it,
        ' pnlCommands takes the top and the grid fills the rest.
        Controls.AddRange({grdItems, pnlCommands, lblStatus, pnlStatus})
        ShowOutput()

    End Sub

    ' A command clears gblnCancel, runs its action and shows the ears' output status
    Private Sub AddCommand(ByVal szText As String, ByVal pAction As Action)

        Dim cmd As New Button With {.Text = szText, .AutoSize = True}
        AddHandler cmd.Click, Sub()
                                  gblnCancel = False
                                  pAction()
                                  ShowOutput()
                              End Sub
        pnlCommands.Controls.Add(cmd)

    End Sub

    Private Sub StimulateSelected()

        Dim lRow As Integer = ItemList.ItemIndex
        Dim lTO As Integer
        Dim szLeft As String = ""
        Dim szRight As String = ""

        If lRow < 0 Then Exit Sub
        Dim szError As String = ExpSuite.Events.OnStimulateSelected(lRow, lTO, szLeft, szRight)
        If Len(szError) Then MsgBox(szError, MsgBoxStyle.Critical, "Stimulate Selected")

    End Sub

    Private Sub StartExperiment()

        Dim lRow As Integer = ItemList.ItemIndex
        ' The experiment window opens 100 px right of and 50 px below the main window's corner,
        ' 600 by 500.
        Dim rectPos As New Proc.RECT With {.Left = Left + 100, .Top = Top + 50, .Width = 600, .Height = 500}

        If lRow < 0 Then Exit Sub
        ExpSuite.Events.OnExpShow(glExpType, rectPos, frmExp.EXPFLAGS.NONE)
        Dim szResult As String = ExpSuite.Events.OnStartExperiment(lRow)
        ' Hidden after every run, whatever the result, through the form's default instance.
        frmExp.Hide()
        If Len(szResult) Then MsgBox(szResult, MsgBoxStyle.Information, "Start Experiment")

    End Sub

    Private Sub Disconnect()
        ExpSuite.Events.OnDisconnect()
        ' Both flags are cleared whatever OnDisconnect did, so the labels then read disconnected.
        gblnConnectLeft = False
        gblnConnectRight = False
    End Sub

    Private Function GetSelectedRows() As Integer()
        Dim alRows As New List(Of Integer)
        For Each row As DataGridViewRow In grdItems.SelectedRows
            alRows.Add(row.Index)
        Next
        ' SelectedRows need not come in row order; sorting hands the rows on ascending.
        alRows.Sort()
        GetSelectedRows = alRows.ToArray()
    End Function

    Private Sub ShowOutput()
        Dim aszState() As String = {"idle", "busy", "ready", "playing"}
        alblOutput(0).Text = "Left: " & IIf(gblnConnectLeft, "connected", "disconnected") & ", " & aszState(malOutput(0))
        alblOutput(1).Text = "Right: " & IIf(gblnConnectRight, "connected", "disconnected") & ", " & aszState(malOutput(1))
    End Sub

    Public Sub SetStatus(ByVal szStatus As String)
        lblStatus.Text = szStatus
        ' Repaints at once, so the text shows even while a long action holds the UI thread.
        lblStatus.Refresh()
    End Sub

    ' lStatus: an enumBlockStatus (0 idle, busy, ready, 3 playing)
    Public Sub SetOutputStatus(ByVal lChannel As Integer, ByVal lStatus As Integer)
        malOutput(lChannel) = lStatus
        ShowOutput()
    End Sub

    Public Sub SetProgressbar(ByVal sPercent As Single)
        ' CInt rounds half to even: 49.5 and 50.5 both give 50, and a value outside the bar's 0 to
        ' 100 throws.
        prgProgress.Value = CInt(sPercent)
    End Sub

    Public Sub SetResultList(ByVal szList As String)
        ' Entry i of the ";" list becomes entry i of ShowResult. An empty list still yields one
        ' empty entry, so index 0 always exists.
        cboResults.Items.Clear()
        cboResults.Items.AddRange(Split(szList, ";"))
        cboResults.SelectedIndex = 0
    End Sub

End Class
