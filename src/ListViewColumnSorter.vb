''' <summary>
''' Sorts ListView rows by the text of one column. Assign it to ListViewItemSorter, then set
''' SortColumn and Order before calling Sort.
''' </summary>
Public Class ListViewColumnSorter
    Implements System.Collections.IComparer

    '' Define the Column that needs to be Sorted
    Private ColumnToSort As Integer
    ' Order of Sorting to be set for the ListView.
    Private OrderOfSort As System.Windows.Forms.SortOrder
    ' CaseInsensitiveComparer Object for comparing items in the Listview.
    Private ObjectCompare As System.Collections.CaseInsensitiveComparer
Public Sub New()
        ' Initialize the column to '0'.
        ColumnToSort = 0
        ' Initialize the sort order to None.
        OrderOfSort = System.Windows.Forms.SortOrder.None
        ' Initialize the CaseInsensitiveComparer object
        ObjectCompare = New System.Collections.CaseInsensitiveComparer
End Sub
''' <summary>
''' With Order None every pair counts as equal, and Descending negates the result.
''' </summary>
Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        ' Cast the objects to be compared to ListViewItem objects
        Dim listviewX As System.Windows.Forms.ListViewItem
        Dim listviewY As System.Windows.Forms.ListViewItem
        Dim compareResult As Integer
        listviewX = CType(x, System.Windows.Forms.ListViewItem)
        listviewY = CType(y, System.Windows.Forms.ListViewItem)
        ' The comparison is textual and case-insensitive under the current culture, so "10" sorts
        ' before "9". A row with fewer subitems than SortColumn + 1 throws.
        compareResult = ObjectCompare.Compare(listviewX.SubItems(ColumnToSort).Text, listviewY.SubItems(ColumnToSort).Text)
        ' Calculate correct return value based on object comparison
        If OrderOfSort = SortOrder.Ascending Then
            Return compareResult
        ElseIf OrderOfSort = SortOrder.Descending Then
            ' Descending sort is selected, return negative result of compare()
            Return 0 - compareResult
        Else
            ' Return '0' to indicate they are equal
            Return 0
        End If

    End Function
''' <summary>
''' This indexes SubItems, where 0 is the item's own text.
''' </summary>
Public Property SortColumn() As Integer
        Set(ByVal Value As Integer)
            ColumnToSort = Value
        End Set
        Get
            Return ColumnToSort
        End Get
End Property
Public Property Order() As System.Windows.Forms.SortOrder
        Set(ByVal Value As System.Windows.Forms.SortOrder)
            OrderOfSort = Value
        End Set
        Get
            Return OrderOfSort
        End Get
    End Property

End Class
