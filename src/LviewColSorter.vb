''' <summary>
''' Records which columns a list is sorted by and hands that to a comparer. ColumnSortState keeps
''' column numbers as strings in a Collection, highest priority first, each keyed "col" plus the
''' number, together with one order shared by all ranks. On every comparison of two SortableRow
''' objects, RowComparer reads that state and tries rank 1, then 2 and so on, until a column differs
''' or the ranks run out. It negates the final result for descending order.
''' </summary>
Public Class ColumnSortState
    Private currentOrder As System.Windows.Forms.SortOrder = Windows.Forms.SortOrder.Ascending
    Private sortColumns As New Collection
    Private columnLimit As Integer = 3

    Public Property SortLimit() As Integer
        Get
            SortLimit = columnLimit
        End Get
        Set(ByVal value As Integer)
            columnLimit = value
        End Set
    End Property

    ''' <summary>
    ''' Selecting a column moves it to rank 1, while selecting the column already at rank 1 flips
    ''' the order instead. Example: with [2, 5], ToggleSort(5) gives [5, 2] with the order
    ''' unchanged; calling it again keeps [5, 2] but switches ascending to descending.
    ''' </summary>
    Public Sub ToggleSort(ByVal column As Integer)
        Dim position As Integer
        '指定された列が、既にsortColumnsにあれば消す。
        position = 1
        For Each key As String In sortColumns
            If CType(key, Integer) = column Then
                sortColumns.Remove("col" & key)
                '前から２番目以降にあったら、最上位にする。
                If position <> 1 Then
                Else
                    '一番上なら、ソート反転

                    If currentOrder = Windows.Forms.SortOrder.Ascending Then
                        currentOrder = Windows.Forms.SortOrder.Descending
                    Else
                        currentOrder = Windows.Forms.SortOrder.Ascending
                    End If

                End If
                ' Leaves the loop right after the removal, so the enumeration never continues over
                ' the changed collection.
                GoTo searchDone
            End If

            position = position + 1
        Next
searchDone:
        ' Inserts before the item now first, using its "col" key; an empty list takes the plain
        ' add below, since there is nothing to insert before.
        If sortColumns.Count > 0 Then
            '先頭に挿入
            sortColumns.Add(column.ToString, "col" & column.ToString, "col" & sortColumns(1))
        Else

            '最後尾に追加
            sortColumns.Add(column.ToString, "col" & column.ToString)
        End If

    End Sub


    Public Sub ClearSort()
        '全ての指定を消す
        For Each key As String In sortColumns
            sortColumns.Remove("col" & key)
        Next
        currentOrder = Windows.Forms.SortOrder.Ascending
    End Sub


    ''' <summary>
    ''' Ranks are one-based. A rank past the list or past SortLimit gives -1, which ends the
    ''' comparer's chain, so with the default limit of 3 a fourth column is never compared.
    ''' </summary>
    Public Function GetSortedColumn(ByVal rank As Integer) As Integer
        'n番目の列の値を返す
        Dim position As Integer
        '返す値初期化
        GetSortedColumn = -1
        If sortColumns.Count > 0 Then
            'n指定が存在するなら

            '優先順位nでもいいなら
            If rank <= sortColumns.Count AndAlso rank <= columnLimit Then
                'n番目の値を返す
                position = 1
                For Each key As String In sortColumns
                    If position = rank Then
                        Return CType(key, Integer)
                    End If
                    position = position + 1
                Next
            End If

        End If

    End Function


    Public Function GetSortOrder() As System.Windows.Forms.SortOrder
        '現在の順序を返す
        GetSortOrder = currentOrder

    End Function


End Class

Partial Public Class RowComparer
    Implements IComparer

    '補助クラス参照変数
    Private sortState As ColumnSortState

    Public Sub New(ByRef state As ColumnSortState)
        sortState = state
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        ' 並び替える2つのデータを比較する
        Dim rowA As SortableRow, rowB As SortableRow
        rowA = CType(x, SortableRow)
        rowB = CType(y, SortableRow)

        Dim result As Integer = 0

        CompareRows(rowA, rowB, result, 1)

        '-1を掛けると順序を逆にできる
        If sortState.GetSortOrder = SortOrder.Descending Then
            ' The order is applied once to the combined result, so every rank follows the same
            ' direction.
            result = result * -1
        End If

        Return result
    End Function

    ''' <summary>
    ''' Compares the two rows on the sort column of the given rank: as numbers when both texts are
    ''' numeric, otherwise as text, and by the cell values when the texts are equal (image cells
    ''' keep their value there). A tie moves on to the next rank.
    ''' </summary>
    Private Sub CompareRows(ByVal rowA As SortableRow, ByVal rowB As SortableRow, ByRef result As Integer, ByVal rank As Integer)
        Dim column As Integer = sortState.GetSortedColumn(rank)
        If column = -1 Then Exit Sub

        Dim textA As String = rowA.GetText(column)
        Dim textB As String = rowB.GetText(column)
        ' Numeric texts compare by value, so "10" sorts after "9" even though it comes first as
        ' text.
        If IsNumeric(textA) AndAlso IsNumeric(textB) Then
            result = CDbl(textA).CompareTo(CDbl(textB))
        Else
            result = String.Compare(textA, textB)
        End If
        If result = 0 Then
            ' A tie on text falls back to the integer values stored in the two cells.
            result = rowA(column).CompareTo(rowB(column))
        End If
        result = Math.Sign(result)

        If result = 0 Then
            CompareRows(rowA, rowB, result, rank + 1)
        End If
    End Sub

End Class
