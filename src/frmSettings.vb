Public Class frmSettings
    Inherits Form
    '--------------------------------------------------------------------------------
    ' form frmSettings
    '
    ' The settings dialog: one grid with the ears' electrode settings, then every
    ' experiment constant (gconstExp) and variable (gvarExp, a ";" list). OK checks
    ' and stores the values, builds the ears' parameters and calls the callback.
    '--------------------------------------------------------------------------------

    Friend grdSettings As New DataGridView
    Private mOnSet As Action

    ' The ears' rows; their entries from the third on are ";" lists, one entry per electrode from 1
    Private ReadOnly maszEarNames() As String = {"Electrode Left", "Electrode Right", "THR Left", "MCL Left", "Range Left", "Phase Duration Left", "THR Right", "MCL Right", "Range Right", "Phase Duration Right"}
    Private ReadOnly maszEarUnits() As String = {"", "", "cu", "cu", "", "us", "cu", "cu", "", "us"}
    Private maszEar(9) As String

    Public Sub New()

        Text = "Settings"
        Size = New Size(900, 600)
        StartPosition = FormStartPosition.CenterParent

        With grdSettings
            .Dock = DockStyle.Fill
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .RowHeadersVisible = False
            .Columns.Add("Name", "Name")
            .Columns.Add("Value", "Value")
            .Columns.Add("Unit", "Unit")
            .Columns.Add("Description", "Description")
            .Columns(0).ReadOnly = True
            .Columns(2).ReadOnly = True
            .Columns(3).ReadOnly = True
            .Columns(0).Width = 200
            .Columns(3).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End With

        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
        Dim cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim cmdOK As New Button With {.Text = "OK"}
        AddHandler cmdOK.Click, AddressOf cmdOK_Click
        pnlButtons.Controls.AddRange({cmdCancel, cmdOK})
        CancelButton = cmdCancel

        Controls.Add(grdSettings)
        Controls.Add(pnlButtons)

    End Sub

    Public Sub SetOnSetCallback(ByVal pOnSet As Action)
        mOnSet = pOnSet
    End Sub

    '--------------------------------------------------------------------------------
    ' Gives every setting its default (no electrodes) and applies them.
    ' Returns "" on success, otherwise the error text.
    '--------------------------------------------------------------------------------
    Public Function LoadDefaults() As String

        Dim lI As Integer

        maszEar = {"0", "0", "", "", "", "", "", "", "", ""}
        For lI = 0 To UBound(gconstExp)
            gconstExp(lI).szValue = TStr(gconstExp(lI).varDefault)
        Next
        For lI = 0 To UBound(gvarExp)
            gvarExp(lI).szValue = gvarExp(lI).szDefault
        Next
        ShowValues()
        LoadDefaults = Apply()

    End Function

    ' Builds the rows from the stored values
    Private Sub ShowValues()

        Dim lI As Integer

        grdSettings.Rows.Clear()
        For lI = 0 To UBound(maszEar)
            grdSettings.Rows.Add(maszEarNames(lI), maszEar(lI), maszEarUnits(lI), IIf(lI < 2, "Electrode of the ear (from 1, 0 = none)", "One entry per electrode, from electrode 1, separated by "";"""))
        Next
        For Each st As ExpSetting In gconstExp
            grdSettings.Rows.Add(st.szName, st.szValue, st.szUnit, st.szDescription)
        Next
        For Each st As ExpSetting In gvarExp
            grdSettings.Rows.Add(st.szName, st.szValue, st.szUnit, st.szDescription)
        Next

    End Sub

    Private Function GetValue(ByVal lRow As Integer) As String
        GetValue = Trim(grdSettings.Rows(lRow).Cells(1).Value & "")
    End Function

    '--------------------------------------------------------------------------------
    ' Checks the grid's values; when they pass, stores them, builds the ears'
    ' parameters and calls the callback. Returns "" on success, otherwise the error
    ' text naming the setting.
    '--------------------------------------------------------------------------------
    Public Function Apply() As String

        Dim lI As Integer
        Dim lVar As Integer = maszEar.Length + gconstExp.Length
        Dim szError As String

        grdSettings.EndEdit()

        For lI = 0 To UBound(gconstExp)
            szError = CheckValue(gconstExp(lI), {GetValue(maszEar.Length + lI)})
            If Len(szError) Then Return szError
        Next
        For lI = 0 To UBound(gvarExp)
            If Len(GetValue(lVar + lI)) Then
                szError = CheckValue(gvarExp(lI), Split(GetValue(lVar + lI), ";"))
                If Len(szError) Then Return szError
            End If
        Next

        For lI = 0 To UBound(maszEar)
            maszEar(lI) = GetValue(lI)
        Next
        For lI = 0 To UBound(gconstExp)
            gconstExp(lI).szValue = GetValue(maszEar.Length + lI)
        Next
        For lI = 0 To UBound(gvarExp)
            gvarExp(lI).szValue = GetValue(lVar + lI)
        Next

        glElectrodeL = Val(maszEar(0))
        glElectrodeR = Val(maszEar(1))
        gfreqParL = GetElectrodePar(2)
        gfreqParR = GetElectrodePar(6)

        mOnSet()
        Apply = ""

    End Function

    Private Function CheckValue(ByVal st As ExpSetting, ByVal aszEntries() As String) As String

        For Each szEntry As String In aszEntries
            If (st.Flags And VariableFlags.vfNumeric) <> 0 AndAlso Not IsNumeric(szEntry) Then Return st.szName & ": """ & szEntry & """ is not a number."
            If (st.Flags And VariableFlags.vfMin) <> 0 AndAlso Val(szEntry) < st.dMin Then Return st.szName & ": " & szEntry & " is less than its minimum " & TStr(st.dMin) & "."
            If (st.Flags And VariableFlags.vfMax) <> 0 AndAlso Val(szEntry) > st.dMax Then Return st.szName & ": " & szEntry & " is more than its maximum " & TStr(st.dMax) & "."
        Next
        CheckValue = ""

    End Function

    ' The parameters of one ear from its rows THR, MCL, Range and Phase Duration (from lRow on);
    ' one entry per THR entry, Nothing when there is none
    Private Function GetElectrodePar(ByVal lRow As Integer) As ElectrodePar()

        Dim aaszPar(3)() As String
        Dim adPar(3) As Double
        Dim lI, lJ As Integer

        If Len(maszEar(lRow)) = 0 Then Return Nothing
        For lJ = 0 To 3
            aaszPar(lJ) = Split(maszEar(lRow + lJ), ";")
        Next

        Dim afp(UBound(aaszPar(0))) As ElectrodePar
        For lI = 0 To UBound(afp)
            For lJ = 0 To 3
                adPar(lJ) = 0
                If lI <= UBound(aaszPar(lJ)) Then adPar(lJ) = Val(aaszPar(lJ)(lI))
            Next
            afp(lI).sTHR = adPar(0)
            afp(lI).sMCL = adPar(1)
            afp(lI).lRange = adPar(2)
            afp(lI).lPhDur = adPar(3)
        Next
        GetElectrodePar = afp

    End Function

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs)

        Dim szError As String = Apply()
        If Len(szError) Then
            MsgBox(szError, MsgBoxStyle.Exclamation, "Settings")
        Else
            DialogResult = DialogResult.OK
        End If

    End Sub

    ' Leaving without OK shows the stored values again
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        If DialogResult <> DialogResult.OK Then ShowValues()
    End Sub

End Class
