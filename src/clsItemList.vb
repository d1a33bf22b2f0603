Option Explicit On

''' <summary>
''' The item list: rows are items, columns are named. Column names match without regard to case.
''' It shows itself in the list view that its form hands it.
''' </summary>
Public Class clsItemList

    Public Enum ItemListFlags
        ifString = 0
    End Enum

    Public Enum Status
        Fresh = 0
        Processing = 1
        FinishedOK = 2
        FinishedError = 3
    End Enum

    Private mszCols As New List(Of String)
    Private mszRows As New List(Of List(Of String))
    Private mStatus As New List(Of Status)
    Private mlIndex As Integer
    Private mView As ListView

    ''' <summary>
    ''' The list view that shows this list; Nothing shows it nowhere.
    ''' </summary>
    Public Property View() As ListView
        Get
            View = mView
        End Get
        Set(ByVal value As ListView)
            mView = value
            If IsNothing(mView) Then Exit Property
            mView.View = System.Windows.Forms.View.Details
            mView.FullRowSelect = True
            mView.HideSelection = False
            mView.Columns.Clear()
            mView.Items.Clear()
            For Each szCol As String In mszCols
                mView.Columns.Add(szCol)
            Next
            For i As Integer = 0 To mszRows.Count - 1
                mView.Items.Add(New ListViewItem(mszRows(i).ToArray()))
                ShowRow(i)
            Next
        End Set
    End Property

    Private Function ColIndex(ByVal szCol As String) As Integer
        ColIndex = mszCols.FindIndex(Function(s) String.Compare(s, szCol, True) = 0)
    End Function

    ''' <summary>
    ''' Adds a column at the right end and returns its index.
    ''' </summary>
    Public Function AddCol(ByVal szName As String, Optional ByVal lFlags As ItemListFlags = ItemListFlags.ifString) As Integer
        mszCols.Add(szName)
        For Each szRow As List(Of String) In mszRows
            szRow.Add("")
        Next
        If Not IsNothing(mView) Then
            mView.Columns.Add(szName)
            For Each lvi As ListViewItem In mView.Items
                lvi.SubItems.Add("")
            Next
        End If
        AddCol = mszCols.Count - 1
    End Function

    ''' <summary>
    ''' The cell of row lRow in column szCol; "" for a column that does not exist. Writing a new
    ''' column adds it.
    ''' </summary>
    Default Public Property Item(ByVal lRow As Integer, ByVal szCol As String) As String
        Get
            Dim lCol As Integer = ColIndex(szCol)
            If lCol < 0 Then Return ""
            Item = mszRows(lRow)(lCol)
        End Get
        Set(ByVal value As String)
            Dim lCol As Integer = ColIndex(szCol)
            If lCol < 0 Then lCol = AddCol(szCol)
            If IsNothing(value) Then value = ""
            mszRows(lRow)(lCol) = value
            If Not IsNothing(mView) Then mView.Items(lRow).SubItems(lCol).Text = value
        End Set
    End Property

    ''' <summary>
    ''' Removes all rows and columns.
    ''' </summary>
    Public Sub Clear()
        mszCols.Clear()
        mszRows.Clear()
        mStatus.Clear()
        mlIndex = 0
        If Not IsNothing(mView) Then
            mView.Items.Clear()
            mView.Columns.Clear()
        End If
    End Sub

    ''' <summary>
    ''' The number of rows; new rows are Fresh.
    ''' </summary>
    Public Property ItemCount() As Integer
        Get
            ItemCount = mszRows.Count
        End Get
        Set(ByVal value As Integer)
            Do While mszRows.Count > value
                mszRows.RemoveAt(mszRows.Count - 1)
                mStatus.RemoveAt(mStatus.Count - 1)
                If Not IsNothing(mView) Then mView.Items.RemoveAt(mView.Items.Count - 1)
            Loop
            Do While mszRows.Count < value
                Dim szRow As New List(Of String)
                For i As Integer = 1 To mszCols.Count
                    szRow.Add("")
                Next
                mszRows.Add(szRow)
                mStatus.Add(Status.Fresh)
                If Not IsNothing(mView) Then
                    mView.Items.Add(New ListViewItem(szRow.ToArray()))
                    ShowRow(mszRows.Count - 1)
                End If
            Loop
        End Set
    End Property

    ''' <summary>
    ''' The current item; the view marks it.
    ''' </summary>
    Public Property ItemIndex() As Integer
        Get
            ItemIndex = mlIndex
        End Get
        Set(ByVal value As Integer)
            Dim lOld As Integer = mlIndex
            mlIndex = value
            If lOld < mszRows.Count Then ShowRow(lOld)
            If value >= 0 And value < mszRows.Count Then ShowRow(value)
        End Set
    End Property

    ''' <summary>
    ''' The status of row lRow; the view colours the row by it. szText is not used.
    ''' </summary>
    Public Property ItemStatus(ByVal lRow As Integer, Optional ByVal szText As String = "") As Status
        Get
            ItemStatus = mStatus(lRow)
        End Get
        Set(ByVal value As Status)
            mStatus(lRow) = value
            ShowRow(lRow)
        End Set
    End Property

    Private Sub ShowRow(ByVal lRow As Integer)
        If IsNothing(mView) Then Exit Sub
        With mView.Items(lRow)
            Select Case mStatus(lRow)
                Case Status.Fresh : .ForeColor = Color.Black
                Case Status.Processing : .ForeColor = Color.Blue
                Case Status.FinishedOK : .ForeColor = Color.DarkGreen
                Case Status.FinishedError : .ForeColor = Color.Red
            End Select
            If lRow = mlIndex Then .BackColor = Color.LightYellow Else .BackColor = Color.White
        End With
    End Sub

    ''' <summary>First selected row of the view, -1 when none.</summary>
    Public ReadOnly Property SelectedItemFirst() As Integer
        Get
            SelectedItemFirst = -1
            If Not IsNothing(mView) AndAlso mView.SelectedIndices.Count > 0 Then
                SelectedItemFirst = mView.SelectedIndices.Cast(Of Integer).Min()
            End If
        End Get
    End Property

    ''' <summary>Last selected row of the view, -1 when none.</summary>
    Public ReadOnly Property SelectedItemLast() As Integer
        Get
            SelectedItemLast = -1
            If Not IsNothing(mView) AndAlso mView.SelectedIndices.Count > 0 Then
                SelectedItemLast = mView.SelectedIndices.Cast(Of Integer).Max()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sizes the view's columns to their contents.
    ''' </summary>
    Public Sub SetOptimalColWidth()
        If IsNothing(mView) Then Exit Sub
        For Each col As ColumnHeader In mView.Columns
            col.Width = -2
        Next
    End Sub

    ''' <summary>
    ''' True when every item of the experiment range is finished. Otherwise ItemIndex becomes the
    ''' next item to run: with lInterleaved 1 or less the current item while it is unfinished,
    ''' else the first unfinished item of the range; with more, a random one of the first
    ''' lInterleaved unfinished items of the range. lOption is not used (-1 is the default).
    ''' </summary>
    Public Function NextItem(ByVal lInterleaved As Integer, Optional ByVal lOption As Integer = -1) As Boolean
        Dim lOpen As New List(Of Integer)
        For i As Integer = frmMain.GetFirstItemOfExp() To frmMain.GetLastItemOfExp()
            If mStatus(i) = Status.Fresh Or mStatus(i) = Status.Processing Then lOpen.Add(i)
        Next
        If lOpen.Count = 0 Then Return True
        If lInterleaved <= 1 Then
            If Not lOpen.Contains(mlIndex) Then ItemIndex = lOpen(0)
        Else
            ItemIndex = lOpen(Int(Rnd() * Math.Min(lInterleaved, lOpen.Count)))
        End If
        NextItem = False
    End Function
End Class
