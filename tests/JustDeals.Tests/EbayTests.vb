''' <summary>
''' Sign-in, Buy It Now, item pages and the vendor's site, through the eBay stand-in.
''' </summary>
Public Class EbayTests

    ''' <summary>
    ''' Adds a Users row with the password passed through Cipher.Encrypt, so the row holds it in the
    ''' same form the cipher round trip in MailTests checks; Adult fills AdultLogin, which is False
    ''' unless asked for.
    ''' </summary>
    Private Shared Sub AddAccount(ByVal UserID As String, ByVal Password As String, Optional ByVal Adult As Boolean = False)
        Dim User As DataRow = JustDealsDataset.Tables("Users").NewRow()
        User("UserID") = UserID
        User("Password") = Cipher.Encrypt(Password)
        User("AdultLogin") = Adult
        JustDealsDataset.Tables("Users").Rows.Add(User)
    End Sub

    ''' <summary>
    ''' Calls the timer's protected OnTick by reflection, so the Tick handlers run at once on this
    ''' thread without starting the timer or waiting out its interval.
    ''' </summary>
    Private Shared Sub RaiseTick(ByVal Timer As Timer)
        GetType(Timer).GetMethod("OnTick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Timer, {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub SignInKeepsTheSessionCookieAndAWrongPasswordIsLogged()
        Fresh()
        Run(Sub()
                AddAccount("alice", "wonderland", True)
                AddAccount("bob", "wrong password")
                ' alice's account is made with AdultLogin set, so signing in is expected to keep
                ' her session cookie under her own folder and to log the adult check as passed.
                Assert.True(Ebay.SignIn("alice", True))
                Assert.True(File.Exists(Folder & "Cookies\alice\ebay_com.xml"))
                Assert.Contains("Verifying as an adult account... ok.", LogText())

                Assert.False(Ebay.SignIn("bob", True))
                Assert.Contains("eBay did not recognize your account information.", LogText())
                Assert.NotEmpty(Directory.GetFiles(Folder & "Logs", "* SignIn.htm"))
            End Sub)
    End Sub

    <Fact>
    Public Sub SavedSearchesOfTheAccountAreAddedOnce()
        Fresh()
        Run(Sub()
                AddAccount("alice", "wonderland")
                ' Running the import twice checks duplicates: each saved search of the account
                ' must appear once, in the order shown.
                AddSavedSearches()
                AddSavedSearches()
                Assert.Equal({"Canon EOS 40D", "Nikon D300"}, JustDealsDataset.Tables("Searches").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Keyword"))).ToArray())

                ' An added search runs in the same session.
                Dim Key As String = JustDealsDataset.Tables("Searches").Rows(SeekRecord("Searches", "Keyword", "Nikon D300"))("Key")
                ' The search found by its keyword is run at once, and only the one listing
                ' matching it is expected among its results.
                SearchNow(Key)
                Assert.Equal({"110000000005"}, ResultsOf(Key).Select(Function(r) CStr(r("ItemNumber"))).ToArray())
            End Sub)
    End Sub

    <Fact>
    Public Sub AutomaticSearchBuysTheCheapestNewListingAndSendsBothNotices()
        Fresh()
        ' The listener takes a free loopback port, and the settings below point the program's mail
        ' at it.
        Dim Mail As New SmtpListener
        Run(Sub()
                AddAccount("alice", "wonderland")
                Settings("EmailAddress") = "me@example.com"
                Settings("MailServer") = "127.0.0.1"
                Settings("MailServerPort") = Mail.Port.ToString()
                Settings("CellularProvider") = "Verizon"
                ' The number is written with a country digit, spaces, parentheses and a dash; the
                ' recipients expected below show it reduced to its ten digits, leading 1 dropped,
                ' at the Verizon gateway.
                Settings("CellularNumber") = "1 (212) 555-0100"
                Dim Key As String = NewSearch("Canon EOS 40D", Sub(r)
                                                                 r("UseAutoBid") = True
                                                                 r("BiddingAccount") = "alice"
                                                                 r("NotifyEmail") = True
                                                                 r("NotifySMS") = True
                                                             End Sub)
                ' One tick runs the automatic search; afterwards AutomaticSearch is expected
                ' False, the cheapest new listing bought by alice, UseAutoBid cleared on the
                ' search, and two messages sent: the e-mail and the text message.
                RaiseTick(fMain.tmrAutomaticSearch)

                Assert.False(AutomaticSearch)
                Assert.Equal("alice", Server.Listings.Single(Function(l) l.ItemNumber = "110000000003").Buyer)
                Assert.False(SearchRow(Key)("UseAutoBid"))
                Assert.True(Mail.WaitFor(2))
                Assert.Contains("2125550100@vtext.com", Mail.Recipients)
                Assert.Contains("me@example.com", Mail.Recipients)
                Assert.Contains(Mail.Messages, Function(m) m.Contains("Auto-Bid successful."))

                ' A bought listing is gone from later searches; with searches disabled the tick does nothing.
                fMain.DisableSearchesToolStripMenuItem1.PerformClick()
                Dim Other As String = NewSearch("Nikon D300")
                RaiseTick(fMain.tmrAutomaticSearch)
                Assert.Empty(ResultsOf(Other))
                fMain.DisableSearchesToolStripMenuItem1.PerformClick()
            End Sub)
    End Sub

    <Fact>
    Public Sub BuyItNowStopsWhenTheConfirmationHasNoToken()
        Fresh()
        Run(Sub()
                AddAccount("alice", "wonderland")
                ' Sixteen values in the Results column order; the twelfth, KAUCTION, is the search
                ' key that UseBuyItNow is given, and the first is the item number it reports in
                ' the log.
                JustDealsDataset.Tables("Results").Rows.Add("110000000004", "", "Canon EOS 40D body only", "120.00", "", "9.99", "", False, "US $", "camerashop", "", "KAUCTION", "", False, False, 0)
                ' The run is expected to stop at the preparing step: the log ends that step with
                ' "failed." and never shows the submitting line.
                Assert.False(Ebay.UseBuyItNow("KAUCTION", "alice"))
                Assert.Contains("Preparing to use Buy it Now on auction #110000000004 ""Canon EOS 40D body only""... failed.", LogText())
                Assert.DoesNotContain("Submitting Buy it Now bid for auction #110000000004", LogText())
            End Sub)
    End Sub

    <Fact>
    Public Sub ItemPageShippingAndUserIDComeFromTheStandIn()
        Fresh()
        Run(Sub()
                AddAccount("alice", "wonderland")
                Dim Listing As EbayStandIn.Listing = Server.Listings.Single(Function(l) l.ItemNumber = "110000000001")
                Dim Auction As Ebay.structAuction = Ebay.RetrieveEbayAuction("110000000001")
                Assert.True(Auction.Valid)
                Assert.Equal("Canon EOS 40D camera body", Auction.Title)
                Assert.Equal("camerashop", Auction.Seller)
                Assert.Equal("US $249.99", Auction.BuyItNowPrice)
                ' The close time is expected to be the listing's end shifted back eight hours and
                ' then by TimeZoneOffset, within one second: an end of 20:00 with an offset of 5
                ' gives 20:00 − 8 h + 5 h = 17:00.
                Dim Expected As DateTime = Listing.Ends.AddHours(-8).AddHours(Ebay.TimeZoneOffset())
                Assert.InRange((Auction.Closes - Expected).TotalSeconds, -1, 1)
                Assert.Equal("7", Auction.Duration)
                Assert.False(Ebay.RetrieveEbayAuction("110000000099").Valid)

                Settings("ZIPCode") = "10001"
                ' With a ZIP code set, the shipping for the listing is expected as a bare amount
                ' without a currency sign.
                Assert.Equal("12.50", Ebay.CalculateShipping("110000000002"))
                Assert.Equal("sales@camerashop.example", Ebay.ConvertUserID("camerashop", "110000000001"))

                ' The seller's own listing of several: each buyer is read once.
                AddAccount("camerashop", "shutter")
                ' Signed in as the seller, a listing of three with one buyer is expected to give
                ' that buyer once in DutchBidders and a bid count of "1".
                Listing.Quantity = 3
                Listing.Buyer = "alice"
                Auction = Ebay.RetrieveEbayAuction("110000000001")
                Assert.Equal("alice", Auction.DutchBidders)
                Assert.Equal("1", Auction.NumberOfBids)

                ' In the mature audiences section the first account signs in once and reads it.
                Server.Listings.Single(Function(l) l.ItemNumber = "110000000005").Adult = True
                Auction = Ebay.RetrieveEbayAuction("110000000005")
                Assert.True(Auction.Valid)
                Assert.Equal("Nikon D300 camera body", Auction.Title)
                Assert.True(JustDealsDataset.Tables("Users").Rows(0)("AdultLogin"))

                ' A page without the title and seller block still reads.
                Dim Pages As New PageListener With {.Proxied = "<html><body>Listing moved</body></html>"}
                Settings("ProxyPort") = Pages.Port.ToString()
                Assert.True(Ebay.RetrieveEbayAuction("110000000001").Valid)
            End Sub)
    End Sub

    <Fact>
    Public Sub UpdateCheckOffersTheNewerVersionAndNewsShowsOnlyNewItems()
        Fresh()
        Run(Sub()
                Dim Message As String = ""
                ' Catches the update offer when it is shown, keeps the text of all its controls
                ' for the check below and answers No, so nothing is installed.
                WhenShown(Function(f) TypeOf f Is cMessageBox, Sub(Box)
                                                                   Message = String.Join(" ", Box.Controls.Cast(Of Control).Select(Function(c) c.Text))
                                                                   CType(Box.Controls("btnNo"), Button).PerformClick()
                                                               End Sub)
                Assert.True(Utilities.CheckForUpdates())
                Assert.Contains("v2.3.0", Message)

                ' LastNewsCheck is set so that only feed items dated after it are expected in the
                ' news form: the version item shows, the holiday item does not.
                Settings("LastNewsCheck") = New DateTime(2026, 12, 1)
                CheckForNews()
                Dim News As cNews = Application.OpenForms.OfType(Of cNews).Single()
                Assert.Contains("Version 2.3.0", News.txtNews.Text)
                Assert.DoesNotContain("Holiday deals", News.txtNews.Text)
                News.Close()

                ' A feed that ends with a line feed after its last "#".
                Dim Pages As New PageListener With {.Proxied = "2026-12-10 14:00" & vbLf & "Version 2.3.0" & vbLf & "A new version is ready." & vbLf & "#" & vbLf}
                Settings("ProxyPort") = Pages.Port.ToString()
                CheckForNews()
                News = Application.OpenForms.OfType(Of cNews).Single()
                Assert.Contains("A new version is ready.", News.txtNews.Text)
                News.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub OpenURLAndDownloadFileReadALocalServer()
        Started()
        Dim Pages As New PageListener
        Run(Sub()
                ' Proxy off and a new Chilkat.Http in modInternet.HTTP, so the requests below go
                ' straight to the listener's own addresses.
                Settings("UseProxyServer") = False
                modInternet.HTTP = New Chilkat.Http
                Dim LogLines As Integer = fMain.lstLog.Items.Count
                ' The redirect is expected to be followed to /page, a 404 to give an empty result,
                ' and none of the three requests to add a log line.
                Assert.Equal("<html>the page</html>", OpenURL(Pages.Url("/page")))
                Assert.Equal("<html>the page</html>", OpenURL(Pages.Url("/redirect")))
                Assert.True(String.IsNullOrEmpty(OpenURL(Pages.Url("/missing"))))
                Assert.Equal(LogLines, fMain.lstLog.Items.Count)

                ' The port is taken and released at once, leaving a loopback port with nothing
                ' listening, so the connection is refused and the internet problem is expected in
                ' the log.
                Dim Closed As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
                Closed.Start()
                Dim ClosedPort As Integer = CType(Closed.LocalEndpoint, Net.IPEndPoint).Port
                Closed.Stop()
                Assert.True(String.IsNullOrEmpty(OpenURL("http://127.0.0.1:" & ClosedPort & "/page")))
                Assert.Contains("An internet problem has occured while communicating with eBay.", LogText())

                ' The file is deleted first so the first download writes it anew; the second
                ' download over the existing file must leave the same text.
                File.Delete(Folder & "Auctions\page.jpg")
                DownloadFile(Pages.Url("/page"), Folder & "Auctions\page.jpg")
                Assert.Equal("<html>the page</html>", File.ReadAllText(Folder & "Auctions\page.jpg"))
                DownloadFile(Pages.Url("/page"), Folder & "Auctions\page.jpg")
                Assert.Equal("<html>the page</html>", File.ReadAllText(Folder & "Auctions\page.jpg"))
            End Sub)
    End Sub

End Class
