''' <summary>
''' Plots the amplitudes of the given item-list rows: each non-blank AMPS L or AMPS R cell becomes
''' one series, all series share one scale from their common minimum, maximum and longest length,
''' and each is drawn as joined circles with a legend entry at the right, dashed for the right ear.
''' </summary>
Public Class frmPlot
    Inherits Form
    '--------------------------------------------------------------------------------
    ' form frmPlot
    '
    ' The staircase of items: AMPS L (solid) and AMPS R (dashed) against trial number
    '--------------------------------------------------------------------------------

    Private ReadOnly malRows() As Integer

    Public Sub New(ByVal alRows() As Integer)
        malRows = alRows
        Text = "Plot Staircase"
        Size = New Size(700, 450)
        BackColor = Color.White
        DoubleBuffered = True
        ResizeRedraw = True
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        Dim aadAmps As New List(Of Double())
        Dim aszNames As New List(Of String)
        Dim dMin As Double = Double.MaxValue
        Dim dMax As Double = Double.MinValue
        Dim lTrials As Integer = 1
        ' Margins: 60 px left for the value labels, 140 px right for the legend, 40 px below for
        ' the trial labels.
        Dim rc As New Rectangle(60, 20, ClientSize.Width - 200, ClientSize.Height - 60)
        Dim lI, lS As Integer

        MyBase.OnPaint(e)
        For Each lRow As Integer In malRows
            For Each szCol As String In {"AMPS L", "AMPS R"}
                If Len(Trim(ItemList.Item(lRow, szCol))) Then
                    aadAmps.Add(Array.ConvertAll(Split(Trim(ItemList.Item(lRow, szCol)), " "), Function(sz) Val(sz)))
                    ' Rows are shown counting from 1; Mid from the sixth character keeps just L or
                    ' R, and a trailing R later selects the dashed pen.
                    aszNames.Add("Item " & TStr(lRow + 1) & " " & Mid(szCol, 6))
                End If
            Next
        Next
        If aadAmps.Count = 0 Then
            e.Graphics.DrawString("No amplitudes in the selected item(s).", Font, Brushes.Black, 10, 10)
            Exit Sub
        End If

        For Each ad As Double() In aadAmps
            dMin = Math.Min(dMin, ad.Min())
            dMax = Math.Max(dMax, ad.Max())
            lTrials = Math.Max(lTrials, ad.Length)
        Next
        ' A flat set, such as every amplitude 40, would divide by zero below; it is drawn against
        ' the range 40 to 41 instead.
        If dMax = dMin Then dMax = dMin + 1

        e.Graphics.DrawRectangle(Pens.Black, rc)
        e.Graphics.DrawString(TStr(dMax), Font, Brushes.Black, 5, rc.Top)
        e.Graphics.DrawString(TStr(dMin), Font, Brushes.Black, 5, rc.Bottom - Font.Height)
        e.Graphics.DrawString("Trial 1", Font, Brushes.Black, rc.Left, rc.Bottom + 5)
        e.Graphics.DrawString("Trial " & TStr(lTrials), Font, Brushes.Black, rc.Right - 50, rc.Bottom + 5)

        For lS = 0 To aadAmps.Count - 1
            ' Series 0 and 1 are blue, 2 and 3 red, and so on; the eleventh series starts over at
            ' blue.
            Using pen As New Pen({Color.Blue, Color.Red, Color.Green, Color.DarkOrange, Color.Purple}((lS \ 2) Mod 5), 2)
                If aszNames(lS).EndsWith("R") Then pen.DashStyle = Drawing2D.DashStyle.Dash
                Dim apt(aadAmps(lS).Length - 1) As PointF
                For lI = 0 To UBound(apt)
                    ' Trial i lies i/(trials-1) of the way across; with minimum 31 and maximum 40,
                    ' a value of 37 lies two thirds up. A single trial sits at the left edge.
                    apt(lI) = New PointF(rc.Left + rc.Width * lI / Math.Max(lTrials - 1, 1), rc.Bottom - CSng(rc.Height * (aadAmps(lS)(lI) - dMin) / (dMax - dMin)))
                    e.Graphics.DrawEllipse(pen, apt(lI).X - 3, apt(lI).Y - 3, 6, 6)
                Next
                If apt.Length > 1 Then e.Graphics.DrawLines(pen, apt)
                e.Graphics.DrawLine(pen, rc.Right + 10, rc.Top + 10 + 20 * lS, rc.Right + 40, rc.Top + 10 + 20 * lS)
                e.Graphics.DrawString(aszNames(lS), Font, Brushes.Black, rc.Right + 45, rc.Top + 3 + 20 * lS)
            End Using
        Next

    End Sub

End Class
