' Stand-in for Chilkat.Http, an outside HTTP component that is not to be had here: a small HTTP
' client over TCP with only the members the program calls. No licence key exists, so
' UnlockComponent always refuses; the program reports that and goes on.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml.Linq

Namespace Chilkat

    Public Class Http

        ''' <summary>
        ''' UpdateCache and FetchFromCache are kept but never read, so nothing is cached or served
        ''' from a cache, unlike Chilkat's Http, where they control its disk cache.
        ''' </summary>
        Public Property UpdateCache As Boolean
        Public Property FetchFromCache As Boolean
        Public Property MimicFireFox As Boolean
        Public Property ProxyDomain As String = ""
        Public Property ProxyPort As Integer
        Public Property CookieDir As String = ""
        Public Property SaveCookies As Boolean
        Public Property SendCookies As Boolean
        Public Property FollowRedirects As Boolean = True
        ''' <summary>Seconds.</summary>
        Public Property ConnectTimeout As Integer = 30
        ''' <summary>Seconds.</summary>
        Public Property ReadTimeout As Integer = 30
        Public Property FinalRedirectUrl As String = ""
        Public Property LastErrorText As String = ""
        Public Property LastStatus As Integer
        Public Property LastResponseHeader As String = ""

        Public Function UnlockComponent(ByVal UnlockCode As String) As Boolean
            LastErrorText = "No licence key is available for this component."
            Return False
        End Function

        Public Function UrlEncode(ByVal Text As String) As String
            Return Uri.EscapeDataString(If(Text, ""))
        End Function

        Public Function QuickGetStr(ByVal Url As String) As String
            Dim Body As Byte() = QuickGet(Url)
            If Body Is Nothing Then Return Nothing
            Return Encoding.UTF8.GetString(Body)
        End Function

        ''' <summary>
        ''' Returns the body, or Nothing with LastErrorText set on a failure or a status of 400 or
        ''' more. Never throws.
        ''' </summary>
        Public Function QuickGet(ByVal Url As String) As Byte()
            FinalRedirectUrl = ""
            LastErrorText = ""
            LastStatus = 0
            LastResponseHeader = ""
            Try
                Dim Target As New Uri(Url)
                For Hop As Integer = 0 To 10
                    Dim Body As Byte() = Fetch(Target)
                    If LastStatus >= 300 AndAlso LastStatus < 400 AndAlso FollowRedirects Then
                        Dim Location As String = HeaderValues("Location").FirstOrDefault()
                        If Location IsNot Nothing Then
                            Target = New Uri(Target, Location)
                            FinalRedirectUrl = Target.AbsoluteUri
                            Continue For
                        End If
                    End If
                    If LastStatus >= 400 Then
                        LastErrorText = "HTTP status " & LastStatus & " for " & Target.AbsoluteUri
                        Return Nothing
                    End If
                    Return Body
                Next
                LastErrorText = "Too many redirects."
            Catch ex As Exception
                LastErrorText = ex.Message
            End Try
            Return Nothing
        End Function

        Private Function Fetch(ByVal Target As Uri) As Byte()
            Dim UseProxy As Boolean = ProxyDomain <> ""
            Dim Host As String = If(UseProxy, ProxyDomain, Target.Host)
            Dim Port As Integer = If(UseProxy, ProxyPort, Target.Port)
            Using Client As New TcpClient()
                Dim Connecting = Client.BeginConnect(Host, Port, Nothing, Nothing)
                If Not Connecting.AsyncWaitHandle.WaitOne(ConnectTimeout * 1000) Then Throw New IOException("Timed out connecting to " & Host & ":" & Port)
                Client.EndConnect(Connecting)
                Client.ReceiveTimeout = ReadTimeout * 1000
                Dim Stream As Stream = Client.GetStream()
                If Not UseProxy AndAlso Target.Scheme = "https" Then
                    Dim Ssl As New SslStream(Stream, False, Function() True)
                    Ssl.AuthenticateAsClient(Target.Host)
                    Stream = Ssl
                End If

                Dim Request As New StringBuilder
                Request.Append("GET " & If(UseProxy, Target.AbsoluteUri, Target.PathAndQuery) & " HTTP/1.0" & vbCrLf)
                Request.Append("Host: " & Target.Authority & vbCrLf)
                If MimicFireFox Then Request.Append("User-Agent: Mozilla/5.0 (Windows NT 6.1; rv:40.0) Gecko/20100101 Firefox/40.0" & vbCrLf)
                If SendCookies Then
                    Dim Cookies As String = CookieHeader(Target.Host)
                    If Cookies <> "" Then Request.Append("Cookie: " & Cookies & vbCrLf)
                End If
                Request.Append("Connection: close" & vbCrLf & vbCrLf)
                Dim RequestBytes As Byte() = Encoding.ASCII.GetBytes(Request.ToString())
                Stream.Write(RequestBytes, 0, RequestBytes.Length)

                Dim Response As New MemoryStream
                Stream.CopyTo(Response)
                Dim All As Byte() = Response.ToArray()
                Dim HeaderEnd As Integer = IndexOf(All, Encoding.ASCII.GetBytes(vbCrLf & vbCrLf))
                If HeaderEnd < 0 Then Throw New IOException("No HTTP response from " & Host & ":" & Port)
                LastResponseHeader = Encoding.ASCII.GetString(All, 0, HeaderEnd)
                Dim StatusLine As String() = LastResponseHeader.Split({vbCrLf}, StringSplitOptions.None)(0).Split(" "c)
                LastStatus = CInt(StatusLine(1))
                If SaveCookies Then StoreCookies(Target.Host)
                Dim Body(All.Length - HeaderEnd - 5) As Byte
                Array.Copy(All, HeaderEnd + 4, Body, 0, Body.Length)
                Return Body
            End Using
        End Function

        Private Function HeaderValues(ByVal Name As String) As IEnumerable(Of String)
            Return From Line In LastResponseHeader.Split({vbCrLf}, StringSplitOptions.None).Skip(1)
                   Let Colon = Line.IndexOf(":"c)
                   Where Colon > 0 AndAlso String.Equals(Line.Substring(0, Colon).Trim(), Name, StringComparison.OrdinalIgnoreCase)
                   Select Line.Substring(Colon + 1).Trim()
        End Function

        Private Shared Function IndexOf(ByVal Data As Byte(), ByVal Pattern As Byte()) As Integer
            For i As Integer = 0 To Data.Length - Pattern.Length
                Dim Found As Boolean = True
                For j As Integer = 0 To Pattern.Length - 1
                    If Data(i + j) <> Pattern(j) Then Found = False : Exit For
                Next
                If Found Then Return i
            Next
            Return -1
        End Function

        ''' <summary>One file per cookie domain, dots as underscores: ".ebay.com" is ebay_com.xml.</summary>
        Private Function CookieFile(ByVal Domain As String) As String
            Return Path.Combine(CookieDir, Domain.TrimStart("."c).Replace("."c, "_"c) & ".xml")
        End Function

        Private Sub StoreCookies(ByVal RequestHost As String)
            If CookieDir = "" Then Exit Sub
            For Each SetCookie As String In HeaderValues("Set-Cookie")
                Dim Parts As String() = SetCookie.Split(";"c)
                Dim NameValue As String() = Parts(0).Split({"="c}, 2)
                If NameValue.Length < 2 Then Continue For
                Dim Domain As String = RequestHost
                For Each Part As String In Parts.Skip(1)
                    Dim Attribute As String() = Part.Trim().Split({"="c}, 2)
                    If Attribute.Length = 2 AndAlso Attribute(0).ToLower() = "domain" Then Domain = Attribute(1).Trim().TrimStart("."c)
                Next
                Dim FileName As String = CookieFile(Domain)
                Dim Doc As XDocument = If(File.Exists(FileName), XDocument.Load(FileName), New XDocument(New XElement("cookies")))
                Doc.Root.Elements("cookie").Where(Function(c) c.@name = NameValue(0).Trim()).Remove()
                Doc.Root.Add(New XElement("cookie", New XAttribute("name", NameValue(0).Trim()), New XAttribute("value", NameValue(1).Trim()), New XAttribute("domain", Domain)))
                Directory.CreateDirectory(CookieDir)
                Doc.Save(FileName)
            Next
        End Sub

        Private Function CookieHeader(ByVal RequestHost As String) As String
            If CookieDir = "" OrElse Not Directory.Exists(CookieDir) Then Return ""
            Dim Pairs As New List(Of String)
            For Each FileName As String In Directory.GetFiles(CookieDir, "*.xml")
                For Each Cookie As XElement In XDocument.Load(FileName).Root.Elements("cookie")
                    Dim Domain As String = Cookie.@domain
                    If RequestHost = Domain OrElse RequestHost.EndsWith("." & Domain) Then Pairs.Add(Cookie.@name & "=" & Cookie.@value)
                Next
            Next
            Return String.Join("; ", Pairs)
        End Function

    End Class

End Namespace
