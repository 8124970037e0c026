''' <summary>
''' Orders ListView items by the text of one column, ascending or descending.
''' </summary>
Public Class ListViewSorter
    Implements IComparer

    Public Column As Integer
    Public Order As SortOrder = SortOrder.Ascending

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim Result As Integer = String.Compare(CType(x, ListViewItem).SubItems(Column).Text, CType(y, ListViewItem).SubItems(Column).Text, StringComparison.CurrentCultureIgnoreCase)
        If Order = SortOrder.Descending Then Return -Result
        Return Result
    End Function
End Class
