''' <summary>
''' Search runs against the eBay stand-in, through the program's proxy setting.
''' </summary>
Public Class SearchTests

    <Fact>
    Public Sub SearchAddsTheMatchingBuyItNowListingsOnce()
        Fresh()
        Run(Sub()
                Dim Key As String = NewSearch("Canon EOS 40D")
                SearchNow(Key)

                Dim Found As List(Of DataRow) = ResultsOf(Key)
                ' Sorted before comparing, so the order rows come back in does not matter; only
                ' the three Buy It Now listings are expected.
                Assert.Equal({"110000000001", "110000000002", "110000000003"}, Found.Select(Function(r) CStr(r("ItemNumber"))).OrderBy(Function(n) n).ToArray())
                Dim Body As DataRow = Found.Single(Function(r) r("ItemNumber") = "110000000001")
                Assert.Equal("Canon EOS 40D camera body", Body("Title"))
                Assert.Equal("camerashop", Body("Seller"))
                Assert.Equal("249.99", Body("Price"))
                ' A listing with free shipping is expected to store "0.00" rather than an empty
                ' value.
                Assert.Equal("0.00", Body("Shipping"))
                Assert.Equal("4.99", Found.Single(Function(r) r("ItemNumber") = "110000000003")("Shipping"))
                Assert.True(Found.All(Function(r) r("Shown") = False And r("Ignore") = False))
                ' The counts and lowest price are kept on the search row as strings; the lowest of
                ' the three prices also shows in the third column of the search list.
                Assert.Equal("3", SearchRow(Key)("TotalResults"))
                Assert.Equal("3", SearchRow(Key)("NewResults"))
                Assert.Equal("49.99", SearchRow(Key)("LowestPrice"))
                Assert.Contains("3 new auctions were found.", LogText())
                ' Each new listing's picture is saved under Auctions with its item number as the
                ' name.
                Assert.True(File.Exists(Folder & "Auctions\110000000001.jpg"))
                Assert.Equal("49.99", fMain.lstSearches.Items(0).SubItems(2).Text)

                ' A second run finds only listings it already has: no rows are added and the last
                ' log line, split on line feeds, reports nothing new.
                SearchNow(Key)
                Assert.Equal(3, ResultsOf(Key).Count)
                Assert.Equal("No new auctions since last check.", LogText().Split(ChrW(10)).Last())
            End Sub)
    End Sub

    <Fact>
    Public Sub NormalAuctionsAreReadFromTheirOwnFormatAndPrice()
        Fresh()
        Run(Sub()
                ' With normal auctions included, the auction-only listing is added too, with BIN
                ' False and its auction price.
                Dim Key As String = NewSearch("Canon EOS 40D", Sub(r) r("IncludeNormalAuctions") = True)
                SearchNow(Key)
                Dim Found As List(Of DataRow) = ResultsOf(Key)
                Assert.Equal({"110000000001", "110000000002", "110000000003", "110000000004"}, Found.Select(Function(r) CStr(r("ItemNumber"))).OrderBy(Function(n) n).ToArray())
                Dim Auction As DataRow = Found.Single(Function(r) r("ItemNumber") = "110000000004")
                Assert.False(Auction("BIN"))
                Assert.Equal("120.00", Auction("Price"))
            End Sub)
    End Sub

    <Fact>
    Public Sub UnreadableResultsPageIsSavedAndTheSearchCommandsComeBack()
        Fresh()
        ' A results page whose only link is an item URL of a form the reader cannot take apart;
        ' ProxyPort is set after NewSearch, so only the search itself goes to this page.
        Dim Pages As New PageListener With {.Proxied = "<html><a href=""http://cgi.ebay.com/ws/eBayISAPI.dll?ViewItem&item=1&hash=item1a"">A listing</a></html>"}
        Run(Sub()
                Dim Key As String = NewSearch("Canon EOS 40D")
                Settings("ProxyPort") = Pages.Port.ToString()
                SearchNow(Key)
                ' The failed read is expected to be logged with its reason and the toolbar buttons
                ' turned back on.
                Assert.Contains("Unable to process search results, please send file below to support. (item)", LogText())
                Assert.True(fMain.ToolStripButtonSearchAll.Enabled)
                Assert.True(fMain.ToolStripButtonResults.Enabled)
            End Sub)
    End Sub

    <Fact>
    Public Sub PriceLimitExcludedSellerAndFeedbackMinimumKeepListingsOut()
        Fresh()
        Run(Sub()
                ' Three runs, each from a fresh start: the price range drops 110000000002,
                ' excluding a seller by name leaves one listing, and a minimum feedback keeps the
                ' listing as a row marked Ignore with a skip line logged.
                Dim Key As String = NewSearch("Canon EOS 40D", Sub(r)
                                                                 r("UsePriceRange") = True
                                                                 r("LowerLimit") = "1"
                                                                 r("UpperLimit") = "300"
                                                             End Sub)
                SearchNow(Key)
                Assert.Equal({"110000000001", "110000000003"}, ResultsOf(Key).Select(Function(r) CStr(r("ItemNumber"))).OrderBy(Function(n) n).ToArray())
            End Sub)
        Fresh()
        Run(Sub()
                Dim Key As String = NewSearch("Canon EOS 40D camera", Sub(r)
                                                                        r("ExcludeSellers") = True
                                                                        r("ExcludedSellerNames") = "lenslover"
                                                                    End Sub)
                SearchNow(Key)
                Assert.Equal({"110000000001"}, ResultsOf(Key).Select(Function(r) CStr(r("ItemNumber"))).ToArray())
            End Sub)
        Fresh()
        Run(Sub()
                Settings("CheckForMinimumFeedbackRating") = True
                Settings("MinimumFeedbackRating") = "10"
                Dim Key As String = NewSearch("battery grip")
                SearchNow(Key)
                Assert.True(ResultsOf(Key).Single()("Ignore"))
                Assert.Contains("Skipping auction #110000000003", LogText())
            End Sub)
    End Sub

    <Fact>
    Public Sub SearchFollowsEveryResultsPage()
        Fresh()
        Run(Sub()
                ' Range(10, 120) gives 10 to 129, so 120 spare listings with distinct item
                ' numbers, more than one results page; all 120 are expected.
                For Each Extra As Integer In Enumerable.Range(10, 120)
                    Server.Listings.Add(New EbayStandIn.Listing With {.ItemNumber = "1200000000" & Extra, .Title = "Spare lens cap " & Extra, .Description = "", .Seller = "capmaker",
                        .Feedback = 50, .FeedbackPercent = "99", .Price = 2D, .BuyItNow = True, .Ends = DateTime.UtcNow.AddDays(2), .Category = "625"})
                Next
                Dim Key As String = NewSearch("lens cap")
                SearchNow(Key)
                Assert.Equal(120, ResultsOf(Key).Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub ListingGoneFromTheStandInIsRemovedAfterTheThirdRunWithoutIt()
        Fresh()
        Run(Sub()
                Dim Key As String = NewSearch("Canon EOS 40D")
                SearchNow(Key)
                Server.Listings.RemoveAll(Function(l) l.ItemNumber = "110000000003")
                SearchNow(Key)
                SearchNow(Key)
                Assert.Contains(ResultsOf(Key), Function(r) r("ItemNumber") = "110000000003")
                SearchNow(Key)
                Assert.DoesNotContain(ResultsOf(Key), Function(r) r("ItemNumber") = "110000000003")
                Assert.Equal(2, ResultsOf(Key).Count)
            End Sub)
    End Sub

End Class
