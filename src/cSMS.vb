''' <summary>
''' Builds an e-mail-to-text address and sends a message through modEmail.SendMail. The constructor
''' fills a fixed table of nine provider names and gateway domains. SendSMS compares Provider with
''' each name, trimmed and ignoring case, and uses the matching domain or else falls back to Email.
''' CleanPhoneNumber strips parentheses, hyphens and spaces, then drops a leading 1 from an
''' 11-character result, so "1 (555) 123-4567" becomes "5551234567". Success means SendMail returned
''' an empty string.
''' </summary>
Public Class cSMS
  Public Structure structProvider
    Dim Name As String
    Dim URL As String
  End Structure
  Public Providers(8) As structProvider

  Sub New()
    Providers(0).Name = "Cellular One"
    Providers(0).URL = "mobile.celloneusa.com"
    Providers(1).Name = "AT&T"
    Providers(1).URL = "txt.att.net"
    Providers(2).Name = "Cingular"
    Providers(2).URL = "mobile.mycingular.com"
    Providers(3).Name = "Nextel"
    Providers(3).URL = "messaging.nextel.com"
    Providers(4).Name = "U.S. Cellular"
    Providers(4).URL = "email.uscc.net"
    Providers(5).Name = "Verizon"
    Providers(5).URL = "vtext.com"
    Providers(6).Name = "Sprint PCS"
    Providers(6).URL = "messaging.sprintpcs.com"
    Providers(7).Name = "T-Mobile"
    Providers(7).URL = "tmomail.net"
    Providers(8).Name = "ALLTEL"
    Providers(8).URL = "message.alltel.com"
  End Sub
  Public Function CleanPhoneNumber(ByVal text As String) As String
    text = Replace(text, "(", "")
    text = Replace(text, ")", "")
    text = Replace(text, "-", "")
    text = Replace(text, " ", "")
    If Len(text) = 11 And Left(text, 1) = "1" Then
      text = Mid(text, 2)
    End If
    Return text
  End Function
  Public Function SendSMS(ByVal Provider As String, ByVal PhoneNumber As String, ByVal Email As String, ByVal Message As String) As Boolean
    Dim EmailAddress As String = ""
    For i As Integer = 0 To UBound(Providers)
      If Providers(i).Name.ToLower.Trim = Provider.ToLower.Trim Then
        EmailAddress = Providers(i).URL
        Exit For
      End If
    Next
    If EmailAddress = "" Then
      If Email <> "" Then
        EmailAddress = Email
      End If
    End If

    ' Returns False when neither the provider nor Email gave a domain, or when sending failed.
    If EmailAddress <> "" Then
      Return modEmail.SendMail(CleanPhoneNumber(PhoneNumber) & "@" & EmailAddress, Message, "") = ""
    End If
    Return False
  End Function
End Class
