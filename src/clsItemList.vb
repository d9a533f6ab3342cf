Public Class clsItemList
    '--------------------------------------------------------------------------------
    ' class clsItemList
    '
    ' The list of items (stimulation conditions), held and shown in a grid: one row
    ' an item, one column a parameter or result. Column names are matched without
    ' regard to case.
    '--------------------------------------------------------------------------------

    Public Enum ItemListFlags
        ifString = 0
        ifInteger = 1
        ifNumeric = 2
        ifVectorized = 4096
    End Enum

    Public Enum Status
        Fresh
        Processing
        FinishedOK
        FinishedError
    End Enum

    Private ReadOnly mgrd As DataGridView
    Private ReadOnly mcolIndex As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal grd As DataGridView)
        mgrd = grd
        mgrd.AllowUserToAddRows = False
    End Sub

    Public Sub Reset()
        mgrd.Rows.Clear()
        mgrd.Columns.Clear()
        mcolIndex.Clear()
    End Sub

    Public Sub AddCol(ByVal szName As String, ByVal lFlags As ItemListFlags, Optional ByVal szUnit As String = "", Optional ByVal dMin As Double = 0, Optional ByVal dMax As Double = 0)

        Dim szHeader As String = szName
        If Len(szUnit) Then szHeader &= " [" & szUnit & "]"
        mcolIndex(szName) = mgrd.Columns.Add(szName, szHeader)
        mgrd.Columns(mcolIndex(szName)).SortMode = DataGridViewColumnSortMode.NotSortable

    End Sub

    Public Sub Clear()
        mgrd.Rows.Clear()
    End Sub

    Public Property ItemCount() As Integer
        Get
            Return mgrd.Rows.Count
        End Get
        Set(ByVal value As Integer)
            mgrd.Rows.Clear()
            If value > 0 Then mgrd.Rows.Add(value)
            For lI As Integer = 0 To value - 1
                ItemStatus(lI) = Status.Fresh
            Next
        End Set
    End Property

    Public Property Item(ByVal lRow As Integer, ByVal szCol As String) As String
        Get
            Return mgrd.Rows(lRow).Cells(mcolIndex(szCol)).Value & ""
        End Get
        Set(ByVal value As String)
            mgrd.Rows(lRow).Cells(mcolIndex(szCol)).Value = value
        End Set
    End Property

    ' The current item is the grid's current (selected) row, -1 when there is none.
    Public Property ItemIndex() As Integer
        Get
            If mgrd.CurrentCell Is Nothing Then Return -1
            Return mgrd.CurrentCell.RowIndex
        End Get
        Set(ByVal value As Integer)
            mgrd.CurrentCell = mgrd.Rows(value).Cells(0)
        End Set
    End Property

    Public Property ItemStatus(ByVal lIndex As Integer) As Status
        Get
            Return mgrd.Rows(lIndex).Tag
        End Get
        Set(ByVal value As Status)
            mgrd.Rows(lIndex).Tag = value
            mgrd.Rows(lIndex).DefaultCellStyle.BackColor = {Color.White, Color.LightYellow, Color.LightGreen, Color.LightSalmon}(value)
        End Set
    End Property

    Public Sub SetOptimalColWidth()
        mgrd.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
    End Sub

    '--------------------------------------------------------------------------------
    ' Of the first lInterleaved items not finished (up to lLast, -1 = all), moves
    ' ItemIndex to the first one after the current item, else to the first one.
    ' Returns True when no item is left.
    '--------------------------------------------------------------------------------
    Public Function NextItem(ByVal lInterleaved As Integer, ByVal lLast As Integer) As Boolean

        Dim alOpen As New List(Of Integer)
        Dim lI As Integer

        If lLast < 0 Then lLast = ItemCount - 1
        For lI = 0 To lLast
            If alOpen.Count >= lInterleaved Then Exit For
            If ItemStatus(lI) = Status.Fresh Or ItemStatus(lI) = Status.Processing Then alOpen.Add(lI)
        Next
        If alOpen.Count = 0 Then Return True

        For Each lI In alOpen
            If lI > ItemIndex Then
                ItemIndex = lI
                Return False
            End If
        Next
        ItemIndex = alOpen(0)
        NextItem = False

    End Function

End Class
