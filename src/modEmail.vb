' Sends one HTML email using the sender, SMTP host, port, credentials and SSL flag stored in the
' first row of the Settings table. An empty return string means the send succeeded. Any exception,
' such as a malformed address or an SMTP failure, is caught and its message is returned instead,
' so callers test the string rather than catch.
Imports System.Net.Mail
Imports System.Net

Module modEmail
    Public Function SendMail(txtTo As String, txtSubject As String, txtBody As String) As String
        Try
            Dim mail = New MailMessage()
            Dim FromString As String

            ' A non-empty DisplayName gives a From of the form "Name <address>", which MailAddress
            ' splits into display name and address. Otherwise the bare EmailAddress is used.
            If Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("DisplayName") <> "" Then
                FromString = Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("DisplayName") & " <" & Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("EmailAddress") & ">"
            Else
                FromString = Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("EmailAddress")
            End If
            mail.From = New MailAddress(FromString)
            mail.To.Add(New MailAddress(txtTo))
            mail.Subject = txtSubject
            mail.Body = txtBody
            mail.IsBodyHtml = True

            Dim client = New SmtpClient()
            client.Host = Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("MailServer")
            client.Port = Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("MailServerPort")

            ' Credentials are set only when a username is stored, and the stored password goes
            ' through Cipher.Decrypt first. Without a username the client keeps its default
            ' credential behaviour.
            If Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("EmailUsername") <> "" Then
                Dim basicAuth As New  _
                    System.Net.NetworkCredential(Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("EmailUsername"), _
                                                 Cipher.Decrypt(CStr(Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("EmailPassword"))))
                client.UseDefaultCredentials = False
                client.Credentials = basicAuth
            End If

            ' SSL is turned on only for a True flag, so any other value leaves the client's
            ' default.
            If Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("MailEnableSSL") = True Then
                client.EnableSsl = True
            End If

            client.Send(mail)
            client.Dispose()
            mail.Dispose()

            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Module
