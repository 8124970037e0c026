''' <summary>
''' Orders ListView items by one column, ascending or descending: as numbers where both cells are
''' numbers, otherwise by their text.
''' </summary>
Public Class ListViewSorter
    Implements IComparer

    Public Column As Integer
    Public Order As SortOrder = SortOrder.Ascending

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim First As String = CType(x, ListViewItem).SubItems(Column).Text
        Dim Second As String = CType(y, ListViewItem).SubItems(Column).Text
        Dim Result As Integer
        If IsNumeric(First) And IsNumeric(Second) Then
            Result = CDbl(First).CompareTo(CDbl(Second))
        Else
            Result = String.Compare(First, Second, StringComparison.CurrentCultureIgnoreCase)
        End If
        If Order = SortOrder.Descending Then Return -Result
        Return Result
    End Function
End Class
