' Gives cursor-style access to the first table of a dbSounds data set, which is kept in an XML
' file. Open must run first because it sets the file path used by Update. NewRecord and Remove
' write to the file at once, but SetField changes only memory until Update is called.
Option Explicit On 
Public Class cXMLSounds
  Dim ds As dbSounds
  Dim XMLPath As String
  Dim CurrentPosition As Int16

  Public Sub New()
    MyBase.New()
    ds = New dbSounds
  End Sub
  Sub Update()
    ds.WriteXml(XMLPath)
  End Sub

  Sub FirstRecord()
    CurrentPosition = 0
  End Sub
  Sub LastRecord()
    ' On an empty table this sets the cursor to -1.
    CurrentPosition = RecordCount() - 1
  End Sub
  Sub PreviousRecord()
    If CurrentPosition > 0 Then CurrentPosition -= 1
  End Sub
  Sub NextRecord()
    If CurrentPosition < (RecordCount() - 1) Then CurrentPosition += 1
  End Sub
  Function RecordCount() As Integer
    Return ds.Tables(0).Rows.Count
  End Function
  Function Seek(ByVal Field As String, ByVal Value As String) As Boolean
    For i As Int16 = 0 To ds.Tables(0).Rows.Count - 1
      If Value = ds.Tables(0).Rows(i).Item(Field) Then
        CurrentPosition = i
        Return True
      End If
    Next
    Return False
  End Function

  Sub SetField(ByVal Field As String, ByVal value As String)
    ds.Tables(0).Rows(CurrentPosition).Item(Field) = value
  End Sub
  Function GetField(ByVal field As String) As String
    Return ds.Tables(0).Rows(CurrentPosition).Item(field)
  End Function
  Function IsMissing(ByVal [field] As String) As Boolean
    Return IsDBNull(ds.Tables(0).Rows(CurrentPosition).Item([field]))
  End Function

  Sub NewRecord(ByVal Field As String, ByVal Value As String)
    Dim row As DataRow
    row = ds.Tables(0).NewRow()
    row.Item(Field) = Value
    ds.Tables(0).Rows.Add(row)
    ' This moves the cursor to the first row holding Value, which may be an earlier duplicate
    ' rather than the row just added.
    Seek(Field, Value)
    Update()
  End Sub
  Sub Remove(ByVal Field As String, ByVal value As String)
    If Seek(Field, value) = False Then Exit Sub
    ds.Tables(0).Rows.RemoveAt(CurrentPosition)
    Update()
  End Sub

  Sub Open(ByVal Filename As String)
    XMLPath = Filename
    ds.Clear()
    ' If the file is missing, the data set stays empty and the first Update creates the file.
    If New IO.FileInfo(XMLPath).Exists Then ds.ReadXml(XMLPath)
    CurrentPosition = 0
  End Sub
  Sub Seek(ByVal RecordNumber As Integer)
    CurrentPosition = RecordNumber
  End Sub
End Class
