' Keeps one module-wide list of forms and finds, closes or raises them by name, ignoring case.
' Callers add and remove forms themselves with Add and Remove.
Option Explicit On 
Friend Class FormsCollectionClass
  Implements System.Collections.IEnumerable
  Private c As New Collection

  Public Sub Add(ByVal f As Form)
    c.Add(f)
  End Sub
  Public Sub Remove(ByVal f As Form)
    ' The Visual Basic Collection is 1-based, so the loop runs from 1 to Count. Matching is by
    ' reference, and only the first match is removed.
    For i As Integer = 1 To c.Count
      If (f Is c.Item(i)) Then
        c.Remove(i)
        Exit For
      End If
    Next
  End Sub
  Default Public ReadOnly Property Item(ByVal index As Integer) As Form
    Get
      ' The index is 1-based, as in Collection. For example, Forms(1) is the first form that was
      ' added.
      Return c.Item(index)
    End Get
  End Property
  Public Overridable Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return c.GetEnumerator()
  End Function

End Class
Module FormsCollection
  Public Forms As New FormsCollectionClass
  Public Function FormExists(ByVal name As String) As Boolean
    For Each f As Form In Forms
      If f.Name.ToLower = name.ToLower Then
        Return True
      End If
    Next
    Return False
  End Function
  Public Sub RemoveForm(ByVal name As String)
    For Each f As Form In Forms
      If f.Name.ToLower = name.ToLower Then
        ' Only the first form whose name matches is closed. Closing it does not take it out of
        ' Forms here.
        f.Close()
        Exit Sub
      End If
    Next
  End Sub
  Public Sub ShowForm(ByVal name As String)
    For Each f As Form In Forms
      If f.Name.ToLower = name.ToLower Then
        ' Setting TopMost on and then off brings the form to the front without leaving it always
        ' on top.
        f.TopMost = True
        f.TopMost = False
        Exit Sub
      End If
    Next
  End Sub
End Module
