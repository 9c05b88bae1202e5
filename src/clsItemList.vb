Option Explicit On

''' <summary>
''' A list of items (rows) with named columns, kept straight on a DataGridView.
''' </summary>
Public Class clsItemList

    Public Enum ItemListFlags
        ifIndex
        ifElectrodeL
        ifElectrodeR
        ifNonZero
        ifNumeric
        ifString
    End Enum

    Private mGrid As DataGridView
    Private mIndex As Integer

    Public Sub New(ByVal dgv As DataGridView)
        mGrid = dgv
        mGrid.AllowUserToAddRows = False
    End Sub

    ''' <summary>Removes all columns and items.</summary>
    Public Sub Reset()
        mGrid.Columns.Clear()
        mIndex = 0
    End Sub

    Public Sub AddCol(ByVal szName As String, ByVal lFlags As ItemListFlags, ByVal szValues As String, ByVal dMin As Double, ByVal dMax As Double)
        Dim col As New DataGridViewTextBoxColumn
        col.Name = szName
        col.HeaderText = szName
        col.SortMode = DataGridViewColumnSortMode.NotSortable
        mGrid.Columns.Add(col)
    End Sub

    ''' <summary>Removes all items.</summary>
    Public Sub Clear()
        mGrid.Rows.Clear()
        mIndex = 0
    End Sub

    Public Property ItemCount() As Integer
        Get
            Return mGrid.Rows.Count
        End Get
        Set(ByVal value As Integer)
            Do While mGrid.Rows.Count > value
                mGrid.Rows.RemoveAt(mGrid.Rows.Count - 1)
            Loop
            If value > mGrid.Rows.Count Then mGrid.Rows.Add(value - mGrid.Rows.Count)
        End Set
    End Property

    ''' <summary>A cell; vCol is a column's index or its name (case-insensitive).</summary>
    Default Public Property Item(ByVal lRow As Integer, ByVal vCol As Object) As String
        Get
            Return CStr(mGrid.Rows(lRow).Cells(ColIndex(vCol)).Value) & ""
        End Get
        Set(ByVal value As String)
            mGrid.Rows(lRow).Cells(ColIndex(vCol)).Value = value
        End Set
    End Property

    Private Function ColIndex(ByVal vCol As Object) As Integer
        If Not TypeOf vCol Is String Then Return CInt(vCol)
        For Each col As DataGridViewColumn In mGrid.Columns
            If String.Compare(col.Name, CStr(vCol), True) = 0 Then Return col.Index
        Next
        Throw New ArgumentException("No column " & CStr(vCol))
    End Function

    ''' <summary>The current item; setting it selects its row.</summary>
    Public Property ItemIndex() As Integer
        Get
            Return mIndex
        End Get
        Set(ByVal value As Integer)
            mIndex = value
            mGrid.ClearSelection()
            If value >= 0 And value < mGrid.Rows.Count Then mGrid.Rows(value).Selected = True
        End Set
    End Property

    ''' <summary>Marks the current item in its row header.</summary>
    Public Sub ItemStamp(ByVal sz As String)
        mGrid.Rows(mIndex).HeaderCell.Value = sz
    End Sub

    ''' <summary>
    ''' Moves to the next item and shows the progress (sProgress in percent, or when negative the share
    ''' of items done). Returns True when there is no item left.
    ''' </summary>
    Public Function NextItem(ByVal sProgress As Single) As Boolean
        If sProgress < 0 Then sProgress = CSng((mIndex + 1) / mGrid.Rows.Count * 100)
        frmExp.SetProgress(sProgress, "")
        If mIndex + 1 >= mGrid.Rows.Count Then Return True
        ItemIndex = mIndex + 1
        Return False
    End Function

    Public Sub SetOptimalColWidth()
        mGrid.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
    End Sub

End Class
