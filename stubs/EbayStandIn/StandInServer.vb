' Stand-in for eBay's web pages and the vendor's site, which cannot be reached here. The program
' reaches it through its own proxy setting, so every request line carries an absolute URL; each
' page is computed from the data file and the request, in the markup the program's parsers read.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Web

Public Class Listing
    Public ItemNumber As String
    Public Title As String
    Public Description As String
    Public Seller As String
    Public Feedback As Integer
    Public FeedbackPercent As String
    Public Price As Decimal
    Public BuyItNow As Boolean
    Public Bids As Integer
    ''' <summary>Nothing when shipping is free.</summary>
    Public Shipping As String
    Public Ends As DateTime
    Public Category As String
    Public PayPal As Boolean
    Public Buyer As String
    ''' <summary>In the mature audiences section: shown only to an adult-verified session.</summary>
    Public Adult As Boolean
    Public Quantity As Integer = 1
End Class

Public Class Account
    Public UserID As String
    Public Password As String
    Public Email As String
    Public AdultVerified As Boolean
    Public Favourites As String()
End Class

Public Class StandInServer
    Private Shared ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>eBay states its times in Pacific time (UTC-8).</summary>
    Private Shared ReadOnly Pacific As TimeSpan = TimeSpan.FromHours(-8)

    Public ReadOnly Listings As New List(Of Listing)
    Public ReadOnly Accounts As New List(Of Account)
    Public NewestVersion As String = ""
    Public NewestVersionDate As String = ""
    Public ReadOnly News As New List(Of String())
    Private ReadOnly Sessions As New Dictionary(Of String, String)
    Private ReadOnly Offers As New Dictionary(Of String, String)
    Private Listener As TcpListener

    Public Sub New(ByVal DataFile As String)
        Dim Started As DateTime = DateTime.UtcNow
        For Each Line As String In File.ReadAllLines(DataFile)
            Dim F As String() = Line.Split("|"c)
            Select Case F(0)
                Case "listing"
                    Listings.Add(New Listing With {.ItemNumber = F(1), .Title = F(2), .Description = F(3), .Seller = F(4),
                        .Feedback = CInt(F(5)), .FeedbackPercent = F(6), .Price = Decimal.Parse(F(7), Invariant), .BuyItNow = F(8) = "BIN",
                        .Bids = CInt(F(9)), .Shipping = If(F(10) = "free", Nothing, F(10)), .Ends = Started.AddHours(Double.Parse(F(11), Invariant)),
                        .Category = F(12), .PayPal = F(13) = "yes"})
                Case "account"
                    Accounts.Add(New Account With {.UserID = F(1), .Password = F(2), .Email = F(3), .AdultVerified = F(4) = "yes",
                        .Favourites = F(5).Split({","c}, StringSplitOptions.RemoveEmptyEntries)})
                Case "version"
                    NewestVersion = F(1)
                    NewestVersionDate = F(2)
                Case "news"
                    News.Add(F)
            End Select
        Next
    End Sub

    ''' <summary>Listens on 127.0.0.1; port 0 takes a free one. Returns the port.</summary>
    Public Function Start(ByVal Port As Integer) As Integer
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Dim Acceptor As New Thread(Sub()
                                       Try
                                           Do
                                               Dim Client As TcpClient = Listener.AcceptTcpClient()
                                               Dim Worker As New Thread(Sub() Serve(Client)) With {.IsBackground = True}
                                               Worker.Start()
                                           Loop
                                       Catch ex As SocketException
                                       Catch ex As ObjectDisposedException
                                       End Try
                                   End Sub) With {.IsBackground = True}
        Acceptor.Start()
        Return CType(Listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Public Sub [Stop]()
        Listener.Stop()
    End Sub

    Private Sub Serve(ByVal Client As TcpClient)
        Using Client
            Dim Stream As NetworkStream = Client.GetStream()
            Dim Reader As New StreamReader(Stream, Encoding.ASCII)
            Dim RequestLine As String = Reader.ReadLine()
            If RequestLine Is Nothing Then Exit Sub
            Dim Cookies As New Dictionary(Of String, String)
            Dim HostHeader As String = ""
            Do
                Dim Header As String = Reader.ReadLine()
                If String.IsNullOrEmpty(Header) Then Exit Do
                If Header.StartsWith("Host:", StringComparison.OrdinalIgnoreCase) Then HostHeader = Header.Substring(5).Trim()
                If Header.StartsWith("Cookie:", StringComparison.OrdinalIgnoreCase) Then
                    For Each Pair As String In Header.Substring(7).Split(";"c)
                        Dim NameValue As String() = Pair.Trim().Split({"="c}, 2)
                        If NameValue.Length = 2 Then Cookies(NameValue(0)) = NameValue(1)
                    Next
                End If
            Loop
            Dim Target As String = RequestLine.Split(" "c)(1)
            If Target.StartsWith("/") Then Target = "http://" & HostHeader & Target

            Dim Answer As Response
            Try
                SyncLock Me
                    Answer = Respond(New Uri(Target), Cookies)
                End SyncLock
            Catch ex As Exception
                Answer = New Response With {.Status = "500 Internal Server Error", .Body = Encoding.UTF8.GetBytes(ex.Message)}
            End Try

            Dim Head As New StringBuilder
            Head.Append("HTTP/1.0 " & Answer.Status & vbCrLf)
            Head.Append("Content-Type: " & Answer.ContentType & vbCrLf)
            Head.Append("Content-Length: " & Answer.Body.Length & vbCrLf)
            If Answer.SetCookie IsNot Nothing Then Head.Append("Set-Cookie: " & Answer.SetCookie & vbCrLf)
            Head.Append("Connection: close" & vbCrLf & vbCrLf)
            Dim HeadBytes As Byte() = Encoding.ASCII.GetBytes(Head.ToString())
            Stream.Write(HeadBytes, 0, HeadBytes.Length)
            Stream.Write(Answer.Body, 0, Answer.Body.Length)
        End Using
    End Sub

    Private Class Response
        Public Status As String = "200 OK"
        Public ContentType As String = "text/html; charset=utf-8"
        Public Body As Byte()
        Public SetCookie As String
    End Class

    Private Shared Function Page(ByVal Html As String, Optional ByVal Status As String = "200 OK") As Response
        Return New Response With {.Status = Status, .Body = Encoding.UTF8.GetBytes(Html)}
    End Function

    Private Shared Function PlainPage(ByVal Title As String) As Response
        Return Page("<html><head><title>" & Title & "</title></head><body>" & Title & "</body></html>")
    End Function

    Private Function Respond(ByVal Target As Uri, ByVal Cookies As Dictionary(Of String, String)) As Response
        Dim Host As String = Target.Host.ToLower()
        Dim Query As Specialized.NameValueCollection = HttpUtility.ParseQueryString(Target.Query)
        ' eBayISAPI.dll names its command first ("?ViewItem&item=1") or as MfcISAPICommand.
        Dim Command As String = If(Query("MfcISAPICommand"), If(Target.Query.Length > 1, Target.Query.Substring(1).Split("&"c)(0), ""))
        Dim User As String = Nothing
        If Cookies.ContainsKey("session") Then Sessions.TryGetValue(Cookies("session"), User)

        If Host.StartsWith("www.vendor.example") Then Return VendorFile(Target.AbsolutePath)
        ' Every thumbnail URL gets the same blank 1×1 JPEG, whatever item number its path names,
        ' unlike eBay, which serves the listing's own picture.
        If Host.StartsWith("thumbs.") Then Return New Response With {.ContentType = "image/jpeg", .Body = BlankJpeg()}
        If Host.StartsWith("shop.") OrElse Host.StartsWith("desc.shop.") Then
            If Target.AbsolutePath.StartsWith("/items/") OrElse Target.AbsolutePath.StartsWith("/sch/m.html") Then Return SearchPage(Host.StartsWith("desc."), Query)
            Return PlainPage("Preferences")
        End If
        If Host.StartsWith("signin.") Then
            If Command = "SignInWelcome" Then Return SignInWelcome(Query("userid"), Query("pass"))
            If Command = "AdultSignIn" Then
                If User IsNot Nothing AndAlso FindAccount(User).AdultVerified Then Return PlainPage("Information Verified")
                Return PlainPage("Mature audiences: please sign in with a verified account")
            End If
            Return PlainPage("Sign in")
        End If
        If Host.StartsWith("offer.") Then
            If Command = "BinConfirm" Then Return BinConfirm(User, Query("item"), Query("uiid"))
            If Command = "ViewBidsLogin" Then Return BuyersHistory(User, Query("item"))
            If Command.StartsWith("ViewBids") Then Return ViewBids(Query("item"))
        End If
        If Host.StartsWith("my.") AndAlso User IsNot Nothing Then
            Return Page("<html><head><title>My eBay: Favorite searches</title></head><body><table>" &
                String.Concat(FindAccount(User).Favourites.Select(Function(Name) "<tr><td class=""set_link""><a href=""http://shop.ebay.com/items/_W0?_nkw=" & HttpUtility.UrlEncode(Name) & """>" & HttpUtility.HtmlEncode(Name) & "</a></td></tr>")) &
                "</table></body></html>")
        End If
        If Host.StartsWith("cgi.") AndAlso Command = "ViewItem" Then Return ItemPage(FindListing(Query("item")), User)
        If Host.StartsWith("payments.") Then
            Dim Item As Listing = FindListing(Query("itemId"))
            If Item Is Nothing Then Return PlainPage("Shipping calculator")
            Return Page("<html><body><div>Shipping &amp; Handling: <b>US $" & ShippingAmount(Item) & "</b> to " & HttpUtility.HtmlEncode(Query("destinationZipCode")) & "</div></body></html>")
        End If
        If Host.StartsWith("feedback.") Then Return Transactions(If(Query("otheruserid"), FindListing(Query("item"))?.Seller))
        Return PlainPage("Welcome")
    End Function

    Private Function FindAccount(ByVal UserID As String) As Account
        Return Accounts.FirstOrDefault(Function(a) String.Equals(a.UserID, UserID, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function FindListing(ByVal ItemNumber As String) As Listing
        Return Listings.FirstOrDefault(Function(l) l.ItemNumber = ItemNumber)
    End Function

    Private Shared Function ShippingAmount(ByVal Item As Listing) As String
        Return If(Item.Shipping, "0.00")
    End Function

    Private Shared Function PacificTime(ByVal Utc As DateTime) As String
        ' The offset is fixed at eight hours and the label is always PST, so in summer these times
        ' are an hour behind eBay's pages, which switch to PDT while daylight saving time is in
        ' force.
        Return (Utc + Pacific).ToString("MM/dd/yyyy HH:mm:ss", Invariant) & " PST"
    End Function

    Private Function VendorFile(ByVal Path As String) As Response
        Select Case Path.ToLower()
            Case "/justdeals/currentversion2.txt"
                Return New Response With {.ContentType = "text/plain", .Body = Encoding.UTF8.GetBytes(NewestVersion & ":" & NewestVersionDate)}
            Case "/justdeals/news.txt"
                ' Date, header and lines of each item, each closed by "#"; nothing after the last.
                Dim Text As String = String.Join(vbLf, News.Select(Function(n) n(1) & vbLf & n(2) & vbLf & n(3).Replace("\n", vbLf) & vbLf & "#"))
                Return New Response With {.ContentType = "text/plain", .Body = Encoding.UTF8.GetBytes(Text)}
            Case "/justdeals/downloads.htm"
                Return PlainPage("JustDeals " & NewestVersion & " of " & NewestVersionDate & " is ready to download")
        End Select
        Return Page("<html><body>Not found</body></html>", "404 Not Found")
    End Function

    Private Shared Function BlankJpeg() As Byte()
        Using Image As New Drawing.Bitmap(1, 1), Data As New MemoryStream
            Image.Save(Data, Drawing.Imaging.ImageFormat.Jpeg)
            Return Data.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The listings still on sale that the URL's filters let through, a page of them at a time.
    ''' </summary>
    Private Function SearchPage(ByVal InDescriptions As Boolean, ByVal Query As Specialized.NameValueCollection) As Response
        Dim Found As IEnumerable(Of Listing) = Listings.Where(Function(l) l.Buyer Is Nothing AndAlso l.Ends > DateTime.UtcNow)
        If Query("_ssn") IsNot Nothing Then Found = Found.Where(Function(l) String.Equals(l.Seller, Query("_ssn"), StringComparison.OrdinalIgnoreCase))
        If Query("_nkw") IsNot Nothing Then
            Dim Words As String() = Query("_nkw").ToLower().Split({" "c, "+"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim Descriptions As Boolean = InDescriptions Or Query("LH_TitleDesc") = "1"
            Found = Found.Where(Function(l) Words.All(Function(w) l.Title.ToLower().Contains(w) OrElse (Descriptions AndAlso l.Description.ToLower().Contains(w))))
        End If
        If Query("LH_BIN") = "1" Then Found = Found.Where(Function(l) l.BuyItNow)
        If Query("LH_PayPal") = "1" Then Found = Found.Where(Function(l) l.PayPal)
        If Query("_sacat") IsNot Nothing Then Found = Found.Where(Function(l) l.Category = Query("_sacat"))
        If Val(Query("_udlo")) > 0 Then Found = Found.Where(Function(l) l.Price >= CDec(Val(Query("_udlo"))))
        If Val(Query("_udhi")) > 0 Then Found = Found.Where(Function(l) l.Price <= CDec(Val(Query("_udhi"))))
        For Each Filter As String In If(Query.GetValues("LH_SpecificSeller"), New String() {})
            Dim Names As String() = Filter.Substring(3).ToLower().Split(","c)
            If Filter.StartsWith("1..") Then Found = Found.Where(Function(l) Names.Contains(l.Seller.ToLower()))
            If Filter.StartsWith("2..") Then Found = Found.Where(Function(l) Not Names.Contains(l.Seller.ToLower()))
        Next
        ' Results always come back ending soonest first, whatever sort order the query asks for,
        ' whereas eBay honours the sort chosen in its search URL.
        Dim All As List(Of Listing) = Found.OrderBy(Function(l) l.Ends).ToList()
        Dim PerPage As Integer = If(Val(Query("_ipg")) > 0, CInt(Val(Query("_ipg"))), 50)
        Dim PageNumber As Integer = If(Val(Query("_pgn")) > 0, CInt(Val(Query("_pgn"))), 1)

        Dim Html As New StringBuilder("<html><head><title>eBay search</title></head><body>")
        If All.Count = 0 Then
            Html.Append("<div class=""count""><span>0 results</span></div></body></html>")
            Return Page(Html.ToString())
        End If
        Html.Append("<div class=""count"">" & All.Count & " active listings</div><div class=""sort""><b>Sort by:</b> Time: ending soonest</div>")
        For Each Item As Listing In All.Skip((PageNumber - 1) * PerPage).Take(PerPage)
            Dim Title As String = HttpUtility.HtmlEncode(Item.Title)
            Html.Append("<table class=""li""><tr><td class=""pic""><img src=""http://thumbs.ebaystatic.com/pict/" & Item.ItemNumber & ".jpg"" alt=""Item image""></td>")
            Html.Append("<td class=""dtl""><a href=""http://cgi.ebay.com/ws/eBayISAPI.dll?ViewItem&item=" & Item.ItemNumber & "&hash=item" & Convert.ToInt64(Item.ItemNumber).ToString("x") & """ class=""vip"" title='" & Title & "'>" & Title & "</a>")
            Html.Append(" <span class=""lbl"">Seller user id:</span> <span class=""sel"">" & Item.Seller & "</span> <span class=""lbl"">Feedback:</span><span class=""fb"">" & Item.Feedback & "|" & Item.FeedbackPercent & "%</span></td></tr>")
            Html.Append("<tr><td class='prc'><div class=""g-b"">$" & Item.Price.ToString("0.00", Invariant) & "</div></td>")
            Html.Append("<td class=""fmt""><div class=""" & If(Item.BuyItNow, "bin"">Buy It Now", "bids"">" & Item.Bids & " bids") & "</div></td>")
            Html.Append("<td class=""ship"">" & If(Item.Shipping Is Nothing, "Free shipping", "+$" & Item.Shipping & " shipping") & "</td>")
            Html.Append("<td class=""time""><span timeMs=""" & CLng((Item.Ends - New DateTime(1970, 1, 1)).TotalMilliseconds) & """>" & CInt((Item.Ends - DateTime.UtcNow).TotalHours) & "h</span></td></tr></table>")
        Next
        ' The relative link carries only _pgn, so following it keeps the path but drops this
        ' query's keywords, seller and other filters, and the next page lists from every unsold
        ' listing still running; eBay's next-page links carry the whole search on.
        If PageNumber * PerPage < All.Count Then Html.Append("<a class=""gspr next"" href=""?_pgn=" & (PageNumber + 1) & """>Next</a>")
        Html.Append("</body></html>")
        Return Page(Html.ToString())
    End Function

    Private Function SignInWelcome(ByVal UserID As String, ByVal Password As String) As Response
        Dim Account As Account = FindAccount(UserID)
        If Account Is Nothing OrElse Account.Password <> Password Then
            Return PlainPage("Sign in: the user ID or password you entered is incorrect")
        End If
        Dim Token As String = Guid.NewGuid().ToString("N")
        Sessions(Token) = Account.UserID
        Dim Welcome As Response = Page("<html><head><title>Welcome</title></head><body>Welcome to eBay, " & HttpUtility.HtmlEncode(Account.UserID) & "</body></html>")
        Welcome.SetCookie = "session=" & Token & "; Domain=.ebay.com; Path=/"
        Return Welcome
    End Function

    ''' <summary>
    ''' Without uiid, a signed-in account gets one for a Buy It Now listing; with it, the purchase
    ''' is made and the listing leaves the searches.
    ''' </summary>
    Private Function BinConfirm(ByVal User As String, ByVal ItemNumber As String, ByVal Uiid As String) As Response
        If User Is Nothing Then Return PlainPage("Sign in")
        Dim Item As Listing = FindListing(ItemNumber)
        If Item Is Nothing OrElse Not Item.BuyItNow OrElse Item.Buyer IsNot Nothing Then Return PlainPage("This item is no longer available")
        If String.IsNullOrEmpty(Uiid) Then
            Uiid = Guid.NewGuid().ToString("N")
            Offers(Uiid) = User & "|" & ItemNumber
            Return Page("<html><body><form><input type=""hidden"" name=""uiid"" value=""" & Uiid & """><input type=""submit"" value=""Confirm""></form></body></html>")
        End If
        If Not Offers.ContainsKey(Uiid) OrElse Offers(Uiid) <> User & "|" & ItemNumber Then Return PlainPage("Your offer has expired")
        Offers.Remove(Uiid)
        Item.Buyer = User
        Return PlainPage("You bought this item: " & HttpUtility.HtmlEncode(Item.Title))
    End Function

    Private Function ViewBids(ByVal ItemNumber As String) As Response
        Dim Item As Listing = FindListing(ItemNumber)
        Dim Html As New StringBuilder("<html><body><table><tr><td><b>User ID</b></td></tr>")
        ' Only the buyer, if there is one, is listed, even when the item page shows several bids;
        ' eBay's bid history names each bidder.
        If Item IsNot Nothing AndAlso Item.Buyer IsNot Nothing Then
            Html.Append("<tr><td><a href=""http://feedback.ebay.com/ws/eBayISAPI.dll?ViewFeedback&amp;userid=" & Item.Buyer & """>" & Item.Buyer & "</a></td></tr>")
        End If
        Return Page(Html.Append("</table></body></html>").ToString())
    End Function

    ''' <summary>The buyers of a listing, shown to its signed-in seller.</summary>
    Private Function BuyersHistory(ByVal User As String, ByVal ItemNumber As String) As Response
        Dim Item As Listing = FindListing(ItemNumber)
        If Item Is Nothing OrElse Not String.Equals(User, Item.Seller, StringComparison.OrdinalIgnoreCase) Then Return PlainPage("Sign in")
        Dim Html As New StringBuilder("<html><body><table><tr><td>Buyers history</td></tr>")
        If Item.Buyer IsNot Nothing Then
            Html.Append("<tr><td><a href=""http://feedback.ebay.com/ws/eBayISAPI.dll?ViewFeedback&amp;userid=" & Item.Buyer & """>" & Item.Buyer & "</a></td></tr>")
        End If
        Return Page(Html.Append("</table></body></html>").ToString())
    End Function

    Private Function ItemPage(ByVal Item As Listing, ByVal User As String) As Response
        If Item Is Nothing Then Return Page("<html><head><title>eBay: Invalid item</title></head><body><h2>Invalid Item</h2></body></html>")
        If Item.Adult AndAlso (User Is Nothing OrElse Not FindAccount(User).AdultVerified) Then Return PlainPage("<b>Adult login</b>")
        Dim Seller As String = HttpUtility.UrlEncode(Item.Seller)
        Dim Html As New StringBuilder
        Html.Append("<html><head><title>eBay: " & HttpUtility.HtmlEncode(Item.Title) & " (item " & Item.ItemNumber & " end time " & PacificTime(Item.Ends) & ")</title></head><body>")
        ' The start time is always seven days before the end, whereas eBay listings can run for
        ' other durations, such as one, three, five or ten days.
        Html.Append("<table><tr><td>Start time:" & vbCr & "</td><td>" & PacificTime(Item.Ends.AddDays(-7)) & "</td></tr>")
        If Item.Quantity > 1 Then Html.Append("<tr><td>Quantity:" & vbCr & "</td><td>" & Item.Quantity & " available</td></tr>")
        If Item.BuyItNow Then
            Html.Append("<tr><td><img alt=""Buy It Now""> <span>Price:</span> <b>US $" & Item.Price.ToString("0.00", Invariant) & "</b></td></tr>")
        Else
            Html.Append("<tr><td><span>Current bid:</span> <b>US $" & Item.Price.ToString("0.00", Invariant) & "</b></td></tr>")
            Html.Append("<tr><td><span>History:</span> <a href=""http://offer.ebay.com/ws/eBayISAPI.dll?ViewBids&item=" & Item.ItemNumber & """>" & Item.Bids & " bids</a></td></tr>")
        End If
        Html.Append("<tr><td>Shipping costs:" & vbCr & "</td><td>" & If(Item.Shipping Is Nothing, "Free - Standard", "US $" & Item.Shipping & " - Standard") & "</td></tr></table>")
        Html.Append("<div><b>Seller information</b> <a href=""http://myworld.ebay.com/?userid=" & Seller & "&ssPageName=S"">" & Item.Seller & "</a>")
        Html.Append(" (<a href=""http://feedback.ebay.com/ws/eBayISAPI.dll?ViewFeedback&userid=" & Seller & """>" & Item.Feedback & "</a>)</div>")
        Html.Append("<div>" & HttpUtility.HtmlEncode(Item.Description) & "</div></body></html>")
        Return Page(Html.ToString())
    End Function

    ''' <summary>
    ''' The user's transactions: each listing sold or bought by the user, after the user's e-mail
    ''' address.
    ''' </summary>
    Private Function Transactions(ByVal UserID As String) As Response
        Dim Account As Account = FindAccount(UserID)
        Dim Html As New StringBuilder("<html><head><title>Feedback</title></head><body><table>")
        If Account IsNot Nothing Then
            For Each Item As Listing In Listings.Where(Function(l) String.Equals(l.Seller, Account.UserID, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(l.Buyer, Account.UserID, StringComparison.OrdinalIgnoreCase))
                Html.Append("<tr><td><a href=""mailto:" & Account.Email & """>" & Account.UserID & "</a></td><td>" & HttpUtility.HtmlEncode(Item.Title) & " (" & Item.ItemNumber & ")</td></tr>")
            Next
        End If
        Return Page(Html.Append("</table></body></html>").ToString())
    End Function
End Class
