Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A local SMTP server for the tests: greets in two lines sent apart, keeps each message's
''' envelope recipients and text (taking off the period that starts a stuffed line), answers 550
''' to the recipients listed in Refused and 501 to a sender path with a space before its ">".
''' </summary>
Public Class SmtpListener
    ''' <summary>
    ''' Listening on port 0 lets the system pick a free port, read back here for the tests to give
    ''' the program.
    ''' </summary>
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' Messages and Recipients are filled on the accepting thread under SyncLock Me while tests
    ''' read them; Refused is read there too, so it is filled before any mail is sent.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Recipients As New List(Of String)
    Public ReadOnly Refused As New List(Of String)
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)

    Public Sub New()
        Listener.Start()
        Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        ' Connections are served one at a time on a background thread, each conversation running
        ' to its end before the next accept; a SocketException, as when the listener stops, ends
        ' the loop.
        Dim Acceptor As New Thread(Sub()
                                       Try
                                           Do
                                               Converse(Listener.AcceptTcpClient())
                                           Loop
                                       Catch ex As SocketException
                                       End Try
                                   End Sub) With {.IsBackground = True}
        Acceptor.Start()
    End Sub

    Private Sub Converse(ByVal Client As TcpClient)
        Using Client
            Dim Reader As New IO.StreamReader(Client.GetStream(), Encoding.ASCII)
            Dim Writer As New IO.StreamWriter(Client.GetStream(), Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
            ' The greeting comes as a "220-" line and, 100 ms later, a "220 " line, so a client
            ' has to read past the first line and cannot get both in one read.
            Writer.WriteLine("220-localhost")
            Thread.Sleep(100)
            Writer.WriteLine("220 ready")
            Do
                Dim Line As String = Reader.ReadLine()
                If Line Is Nothing Then Exit Do
                ' The verb is the text before the first space or colon, upper-cased: "MAIL
                ' FROM:<x>" gives "MAIL", "RCPT TO:<x>" gives "RCPT".
                Dim Verb As String = Line.Split(" "c, ":"c)(0).ToUpper()
                If Verb = "MAIL" AndAlso Line.Contains(" >") Then
                    Writer.WriteLine("501 syntax error in the sender path")
                ElseIf Verb = "RCPT" Then
                    ' The address runs from after the first "<" with trailing ">" and spaces
                    ' trimmed: "RCPT TO:<a@b >" gives "a@b"; without "<", IndexOf gives −1 and the
                    ' whole line is kept.
                    Dim Address As String = Line.Substring(Line.IndexOf("<"c) + 1).TrimEnd(">"c, " "c)
                    If Refused.Contains(Address) Then
                        Writer.WriteLine("550 no such user")
                    Else
                        SyncLock Me
                            Recipients.Add(Address)
                        End SyncLock
                        Writer.WriteLine("250 ok")
                    End If
                ElseIf Verb = "DATA" Then
                    Writer.WriteLine("354 go on")
                    Dim Text As New StringBuilder
                    Do
                        Dim DataLine As String = Reader.ReadLine()
                        ' Data lines are read until a lone "." or the end of the stream; one
                        ' leading dot is removed, so a stuffed "..x" is kept as ".x". AppendLine
                        ' ends each line with Environment.NewLine, which is why MailTests compares
                        ' against it.
                        If DataLine Is Nothing OrElse DataLine = "." Then Exit Do
                        If DataLine.StartsWith(".") Then DataLine = DataLine.Substring(1)
                        Text.AppendLine(DataLine)
                    Loop
                    SyncLock Me
                        Messages.Add(Text.ToString())
                    End SyncLock
                    Writer.WriteLine("250 queued")
                ElseIf Verb = "QUIT" Then
                    Writer.WriteLine("221 bye")
                    Exit Do
                Else
                    ' Every other command, such as HELO, EHLO or a well-formed MAIL, is simply
                    ' accepted.
                    Writer.WriteLine("250 ok")
                End If
            Loop
        End Using
    End Sub

    ''' <summary>Waits up to ten seconds for Count messages.</summary>
    Public Function WaitFor(ByVal Count As Integer) As Boolean
        ' 100 checks 100 ms apart give the ten seconds; returns True as soon as Count messages
        ' have arrived.
        For I As Integer = 1 To 100
            If Messages.Count >= Count Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function
End Class

''' <summary>
''' A plain local web server: /page answers a page, /redirect sends to /page, anything else 404.
''' As the program's proxy, it answers every absolute URL with Proxied when that is set.
''' </summary>
Public Class PageListener
    Public ReadOnly Port As Integer
    Public Proxied As String
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)

    Public Sub New()
        Listener.Start()
        Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        ' Each connection carries one request; its answer is written and the connection closed
        ' before the next accept.
        Dim Acceptor As New Thread(Sub()
                                       Do
                                           Using Client As TcpClient = Listener.AcceptTcpClient()
                                               Dim Reader As New IO.StreamReader(Client.GetStream(), Encoding.ASCII)
                                               Dim Path As String = Reader.ReadLine().Split(" "c)(1)
                                               ' Headers are skipped up to the blank line; at the
                                               ' end of the stream ReadLine gives Nothing, which VB
                                               ' compares equal to "", so the loop ends then too.
                                               Do While Reader.ReadLine() <> ""
                                               Loop
                                               Dim Answer As String
                                               If Proxied IsNot Nothing AndAlso Path.StartsWith("http://") Then
                                                   ' HTTP/1.0 answers carry no Content-Length; the body
                                                   ' ends when the connection closes at End Using.
                                                   Answer = "HTTP/1.0 200 OK" & vbCrLf & vbCrLf & Proxied
                                               ElseIf Path = "/page" Then
                                                   Answer = "HTTP/1.0 200 OK" & vbCrLf & vbCrLf & "<html>the page</html>"
                                               ElseIf Path = "/redirect" Then
                                                   ' The Location is relative, so a client must resolve
                                                   ' it against this listener's address to reach /page.
                                                   Answer = "HTTP/1.0 302 Found" & vbCrLf & "Location: /page" & vbCrLf & vbCrLf
                                               Else
                                                   Answer = "HTTP/1.0 404 Not Found" & vbCrLf & vbCrLf & "missing"
                                               End If
                                               Dim Bytes As Byte() = Encoding.ASCII.GetBytes(Answer)
                                               Client.GetStream().Write(Bytes, 0, Bytes.Length)
                                           End Using
                                       Loop
                                   End Sub) With {.IsBackground = True}
        Acceptor.Start()
    End Sub

    Public Function Url(ByVal Path As String) As String
        Return "http://127.0.0.1:" & Port & Path
    End Function
End Class
