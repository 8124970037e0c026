' Recipient pairs an e-mail address with a display name. Recipients and Attachments each wrap an
' ArrayList and offer add, remove and Count. Each also returns a private enumerator so that For
' Each walks the items in the order they were added. Both enumerators keep the collection's own
' list rather than a copy, so changes made during a loop show up in that loop.
Namespace SYVOLIO
Public Class Recipient
  Private mvarEMail As String = ""
  Private mvarName As String = ""
  Public Sub New(ByVal EMailAddress As String, ByVal RecipientName As String)
    mvarEMail = EMailAddress
    mvarName = RecipientName
  End Sub
  Public Property EMailAddress() As String
    Get
      Return mvarEMail
    End Get
    Set(ByVal Value As String)
      mvarEMail = Value
    End Set
  End Property
  Public Property RecipientName() As String
    Get
      Return mvarName
    End Get
    Set(ByVal Value As String)
      mvarName = Value
    End Set
  End Property
End Class
Public Class Recipients
  Implements System.Collections.IEnumerable
  Private mvarRecipients As New System.Collections.ArrayList
  Private Class RecipientEnumerator
    Implements System.Collections.IEnumerator
    Private mvarRecipients As System.Collections.ArrayList
    ''' <summary>
    ''' The position starts at -1, one before the first item. MoveNext must be called before Current
    ''' is read.
    ''' </summary>
    Private mvarPosition As Integer = -1
    Public Sub New(ByVal Recip As System.Collections.ArrayList)
      mvarRecipients = Recip
    End Sub
    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
      Get
        ' If this is read before the first MoveNext or after MoveNext has returned False, the
        ' index is out of range and the ArrayList throws.
        Return mvarRecipients(mvarPosition)
      End Get
    End Property
    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
      ' The position advances before it is checked. For a list of 2, the calls give 0 (True), 1
      ' (True), then 2 (False).
      mvarPosition += 1
      If mvarPosition < mvarRecipients.Count Then
        Return True
      Else
        Return False
      End If
    End Function
    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
      mvarPosition = -1
    End Sub
  End Class
  Public ReadOnly Property Count() As Integer
    Get
      Return mvarRecipients.Count
    End Get
  End Property
  Public Sub AddRecipient(ByVal Recip As Recipient)
    mvarRecipients.Add(Recip)
  End Sub
  Public Sub RemoveRecipient(ByVal Recip As Recipient)
    ' ArrayList.Remove uses Equals, and Recipient does not override it, so only the same object
    ' instance is removed. Only its first occurrence is removed, and nothing happens if it is
    ' absent.
    mvarRecipients.Remove(Recip)
  End Sub
  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return New RecipientEnumerator(mvarRecipients)
  End Function
End Class
Public Class Attachments
  Implements System.Collections.IEnumerable
  Private mvarAttachments As New System.Collections.ArrayList
  Private Class AttachmentEnumerator
    Implements System.Collections.IEnumerator
    Private mvarAttachments As System.Collections.ArrayList
    Private mvarPosition As Integer = -1
    Public Sub New(ByVal Attach As System.Collections.ArrayList)
      mvarAttachments = Attach
    End Sub
    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
      Get
        Return mvarAttachments(mvarPosition)
      End Get
    End Property
    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
      mvarPosition += 1
      If mvarPosition < mvarAttachments.Count Then
        Return True
      Else
        Return False
      End If
    End Function
    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
      mvarPosition = -1
    End Sub
  End Class
  Public ReadOnly Property Count() As Integer
    Get
      Return mvarAttachments.Count
    End Get
  End Property
  Public Sub AddAttachment(ByVal Attach As String)
    mvarAttachments.Add(Attach)
  End Sub
  Public Sub RemoveAttachment(ByVal Attach As String)
    ' Strings are compared by value and case matters. Only the first equal path is removed.
    mvarAttachments.Remove(Attach)
  End Sub
  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return New AttachmentEnumerator(mvarAttachments)
  End Function
End Class
End Namespace
