' Searches the auction site for saved searches and turns each result page into rows of the Results
' table, keeping per-search totals, notifications and the grid in step. Search builds a query URL
' from one Searches row and fetches each page as guest. It walks the HTML listing by listing using
' string positions, filters and stores new listings, and records every item number it sees in the
' module-level AuctionsFromLastSearch list. It then calls RemoveClosedAuctions, which reads that
' list to age out rows the search no longer returns, so Search must fill the list before that
' call. AddSearch, ImportKeywords and AddSavedSearches create Searches rows with the same default
' columns and a random key from GenerateKey.
Imports System.Web
Imports System.IO

Module modJustDeals

  Private Searching As Boolean
  ''' <summary>
  ''' Index of the last filled slot in AuctionsFromLastSearch, so -1 means the list is empty. Search
  ''' resets it to -1 at the start of a run and raises it once per listing it parses.
  ''' RemoveClosedAuctions compares rows against the list and sets the count back to -1 when done.
  ''' </summary>
  Private AuctionsFromLastSearchCount As Int32 = -1
  ''' <summary>
  ''' Item numbers seen by the most recent Search run, kept and skipped listings alike, in page
  ''' order. Only slots 0 to AuctionsFromLastSearchCount count, since ReDim Preserve grows the array
  ''' but nothing shrinks it.
  ''' </summary>
  Private AuctionsFromLastSearch() As String

  ''' <summary>
  ''' Maps the configured RegionName to a site host by position, treating DefaultRegionNames and
  ''' DefaultRegionURLs as parallel arrays: the name at index i pairs with the URL at index i. A
  ''' region not found among the names falls back to "ebay.com". Search puts subdomains such as
  ''' "shop." and "cgi." in front of the result.
  ''' </summary>
  Public Function GetServer() As String
    Dim i As Int32
    For i = 0 To UBound(GUI.DefaultRegionNames)
      If GUI.DefaultRegionNames(i) = Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("RegionName") Then Return GUI.DefaultRegionURLs(i)
    Next
    Return "ebay.com"
  End Function

  ''' <summary>
  ''' Matches UserID case-insensitively against every UserID in the Users table, so "Buyer1" matches
  ''' a stored "buyer1". An empty table gives False, the same answer the loop would give.
  ''' </summary>
  Public Function IsMyAccount(ByVal UserID As String) As Boolean
    Dim i As Int32
    Dim User As String
    'Return true if we are currently using this Account
    If Databases.JustDealsDataset.Tables("Users").Rows.Count = 0 Then Return False
    For i = 0 To Databases.JustDealsDataset.Tables("Users").Rows.Count - 1
      User = Databases.JustDealsDataset.Tables("Users").Rows(i).Item("UserID")
      User = User.ToLower
      If UserID.ToLower = User Then Return True
    Next
    Return False
  End Function

  ''' <summary>
  ''' Builds a key of exactly 20 uppercase letters. Int(Rnd() * 26) is 0 to 25, so adding 65 gives
  ''' character codes 65 to 90, A to Z. i starts at 1 and the loop stops once it passes 20, so one
  ''' letter is appended per pass for 20 passes. Key starts as Nothing, which concatenation treats
  ''' as empty. The key is not checked against existing rows.
  ''' </summary>
  Public Function GenerateKey() As String
    Dim i As Int32 = 1
    Dim c As Int32
    Dim Key As String
    Do
      c = Int(Rnd() * 26) + 65
      Key = Key & Chr(c)
      i = i + 1
    Loop Until i > 20
    Return Key
  End Function

  ''' <summary>
  ''' Creates a Searches row with default settings and returns its key. An empty Importing argument
  ''' means an interactive add: if a properties form is already open, it is brought forward and the
  ''' function returns Nothing without adding a row. A non-empty argument means an import: the text
  ''' becomes both Keyword and DisplayName and no form opens, so ImportKeywords can add many lines
  ''' without dialogs.
  ''' </summary>
  Public Function AddSearch(Optional ByVal Importing As String = "") As String
    Dim dr As DataRow
    Dim Key As String
    If Importing = "" Then
      If FormsCollection.FormExists("frmProperties") Then
        FormsCollection.ShowForm("frmProperties")
        Exit Function
      End If
    End If
    ' Location and the three notification flags come from the single Settings row, and every other
    ' column gets a fixed default. AddSavedSearches fills the same columns, except that it sets
    ' Location to "0".
    dr = Databases.JustDealsDataset.Tables("Searches").NewRow()
    dr.Item("Keyword") = Importing
    dr.Item("DisplayName") = Importing
    dr.Item("UsePriceRange") = False
    dr.Item("UpperLimit") = ""
    dr.Item("LowerLimit") = ""
    dr.Item("UseAutoBid") = False
    dr.Item("ReBid") = False
    dr.Item("Category") = ""
    dr.Item("Location") = Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("DefaultLocation")
    dr.Item("DescriptionSearch") = False
    dr.Item("BiddingAccount") = ""
    dr.Item("BySeller") = False
    dr.Item("Seller") = ""
    dr.Item("ExcludeSellers") = False
    dr.Item("ExcludedSellerNames") = ""
    dr.Item("IncludeNormalAuctions") = False
    dr.Item("PayPal") = False
    dr.Item("Enabled") = True
    dr.Item("NotifySound") = Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("DefaultNotifySound")
    dr.Item("NotifyEmail") = Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("DefaultNotifyEmail")
    dr.Item("NotifySMS") = Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("DefaultNotifySMS")
    dr.Item("LowestPrice") = ""
    dr.Item("NewResults") = ""
    dr.Item("TotalResults") = ""
    Key = GenerateKey()
    dr.Item("Key") = Key
    ' The new search is placed on whichever tab is selected at the moment of the add.
    dr.Item("Tab") = GUI.SelectedTab
    ' The row is added before the form opens, so frmProperties can find it by the Key it is
    ' handed.
    Databases.JustDealsDataset.Tables("Searches").Rows.Add(dr)
    ' Only interactive adds open the properties form, with the new key and the NewSearch flag set
    ' before Initialize runs.
    If Importing = "" Then
      Dim fProps As New frmProperties()
      fProps.Key = Key
      fProps.NewSearch = True
      fProps.Initialize()
    End If
    Return Key
  End Function

  ''' <summary>
  ''' Deletes every Results row that belongs to the search Key, together with its thumbnail saved as
  ''' Auctions\&lt;ItemNumber&gt;.jpg in the application folder. Errors while deleting a thumbnail
  ''' are swallowed, so a file that cannot be removed does not stop the row removal.
  ''' </summary>
  Public Sub RemoveResults(ByVal Key As String)
    Dim i As Int32
    ' Walks backward so that a row taken out of the collection does not shift the indexes still to
    ' be visited.
    For i = Databases.JustDealsDataset.Tables("Results").Rows.Count - 1 To 0 Step -1
      If Databases.JustDealsDataset.Tables("Results").Rows(i).Item("SearchKey") = Key Then
        If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "Auctions\" & Databases.JustDealsDataset.Tables("Results").Rows(i).Item("ItemNumber") & ".jpg") Then
          Try
            File.Delete(System.AppDomain.CurrentDomain.BaseDirectory & "Auctions\" & Databases.JustDealsDataset.Tables("Results").Rows(i).Item("ItemNumber") & ".jpg")
          Catch
          End Try
        End If
        Databases.JustDealsDataset.Tables("Results").Rows(i).Delete()
      End If
    Next
  End Sub

  ''' <summary>
  ''' Runs one saved search identified by Key. With InBrowserOnly, the URL of the first page is
  ''' opened in the browser and nothing is parsed or stored. Otherwise each result page is fetched
  ''' and scanned, and listings are added to Results unless they are already stored, priced at zero,
  ''' over the upper limit, from an excluded seller or below the feedback minimums. Afterward it
  ''' updates totals, lowest price and the grid line, runs alerts, auto-buy, SMS and email, and then
  ''' lets RemoveClosedAuctions age out missing rows.
  ''' </summary>
  Public Sub Search(ByVal Key As String, Optional ByVal InBrowserOnly As Boolean = False)

    Dim TotalResults As Int32
    Dim AutoBidWon As Boolean
    Dim FoundBIN As Boolean = False
    Dim ItemCount As Int32
    Dim LogPosition As Int32
    Dim FoundNewResults As Boolean = False
    Dim StatusMessage As String = ""
    Dim PositionSlash As Int32
    Dim PositionPeriod As Int32
    Dim LastSlash As Int32
    Dim Symbol As String
    Dim Server As String
    Dim HTML As String
    Dim tempString As String
    Dim Title As String
    Dim CheapestKey As String
    Dim CheapestPrice As Double
    Dim Position As Int32
    Dim Position2 As Int32
    Dim PricePosition As Int32
    Dim AutoBid As Boolean
    Dim Skip As Boolean
    Dim SearchKeyword As String
    Dim URL As String
    Dim ItemURL As String
    Dim ItemNumber As String
    Dim i As Int32
    Dim j As Int32
    Dim Seller As String
    Dim LastSearch As String = ""
    Dim ListingHTML As String = ""
    Dim SMSMessage As String
    Dim EmailSubject As String
    Dim EndItem As Int32
    Dim Shipping As String
    Dim BINString As String
    Dim Location As String
    Dim Country As String
    Dim IsBIN As Boolean
    Dim FormatText As String
    Dim Closes As String
    Dim NotBINPrice As String
    Dim Feedback As String
    Dim FeedbackPercent As String
    Dim AllExcludedSellers As String
    Dim NewPageLayout As Boolean
    Dim MissingFeedback As Boolean
    Dim CheapestNewPrice As Double
    Dim EndPosition As Int32
    Dim d As Date
    Dim sellers() As String
    Dim dr As DataRow
    Dim dr2 As DataRow
    Dim dr3 As DataRow
    Dim NewKey As String
    Dim sms As cSMS
    Dim RegionName As String
    Dim Name As String
    Dim TimeMs As String
    Dim tz As Int32

    ' A stop request made before the search starts returns at once, before SetBusy or any UI
    ' change, so there is nothing to restore.
    If Not Globals.SearchingAuctions Then Exit Sub
    SetBusy(True)

    'Search
    i = SeekRecord("Searches", "Key", Key)
    ' i is the Searches row index for Key. The lookup is repeated at every page and after the
    ' loop, once DoEvents calls have let other UI code run.
    SearchKeyword = Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("Keyword")
    Name = Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("DisplayName")

    If Not InBrowserOnly Then
      Log.BlankLine()
      ' LogPosition remembers this status line, which is rewritten to "ok" at the end of the
      ' search.
      LogPosition = Log.StatusLog("Checking for new auctions under """ & ShrinkString(Name, 60) & """ ... ", cLog.colorNormal, -1)
    End If
    Dim PageNumber As Int32 = 1
    FoundNewResults = False

    'Get Search address
    If Not InBrowserOnly Then
      ' These controls stay disabled until one of the exit paths below enables them again. The
      ' InBrowserOnly path never disables them.
      fMain.Cursor = Cursors.WaitCursor
      fMain.mnuSearchesSearch.Enabled = False
      fMain.ToolStripButtonResults.Enabled = False
      fMain.ToolStripButtonSearchAll.Enabled = False
    End If

    ' Starts an empty list of seen item numbers for this run. RemoveClosedAuctions skips its
    ' missing-item pass while the count is -1.
    AuctionsFromLastSearchCount = -1

    RegionName = Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("RegionName")
    ' The region text must match these exact strings. Symbol is the currency prefix shown in logs
    ' and alerts and stored in each row's Currency column, and Country is passed as the saatc
    ' query value.
    Select Case RegionName
      Case "Ireland, Sweden, United Kingdom"
        Symbol = "£"
        Country = "3"
      Case "Australia"
        Symbol = "AU $"
        Country = "15"
      Case "Canada"
        Symbol = "C $"
        Country = "1"
      Case Else
        Symbol = "US $"
        Country = "1" 'USA
    End Select

    'Use shipping.ebay.com if ZIP code is set
    If Not Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("ZIPCode") = "" Then
      HTML = OpenURL("http://search.shipping.ebay.com/?fcid=" & Country & "&fpos=" & Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("ZIPCode") & "&vlm=1", "guest")
    End If

    ' Another guest request, made once before paging starts. The HTML returned by these requests
    ' is replaced by the search page before it is read.
    HTML = OpenURL("http://shop." & GetServer() & "/sch/FindingCustomization/?_fcsp=http%3A%2F%2Fviv.ebay.com/ws/eBayISAPI.dll?EbayTime&_fcsbm=1&_pppn=v3&_fcss=2&_fcdm=1&_fcippl=3&_fcps=2&_fcpe=3%7C2%7C5%7C4%7C7%7C50&_fcso=1&_fcpd=1&_fcie=9&_fcse=42%7C43%7C10&_fcrd=1", "guest")

    ' One pass per result page. PageNumber starts at 1, goes up while a Next link is found, and is
    ' set to 0 to end the loop.
    Do
      i = SeekRecord("Searches", "Key", Key)
      If SearchKeyword = "www" Then
      Else
        Server = "shop." & GetServer()
      End If
      ' A keyword search builds items/_W0?_nkw=<keyword>, with any spaces left after encoding
      ' turned into hyphens. An empty keyword switches to the seller's listing page,
      ' sch/m.html?_ssn=<seller>, so a search that has only a Seller still gets a URL.
      URL = HTTP.UrlEncode(Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("Keyword"))
      URL = URL.Trim
      URL = Replace(URL, " ", "-")
      If URL = "" Then
        URL = Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("Seller")
        URL = URL.Trim
        URL = HTTP.UrlEncode(URL)
        URL = "sch/m.html?_ssn=" & URL
      Else
        URL = "items/_W0?_nkw=" & URL
      End If
      ' Category is free text whose number sits in the last pair of parentheses. For example,
      ' "Widgets (1234)" yields "1234", which is added as _sacat. Text with no parentheses, or a
      ' value that is not a positive number, adds no category.
      tempString = Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("Category")
      If Trim(tempString) <> "" Then
        PositionPeriod = InStrRev(tempString, "(")
        If PositionPeriod > 0 Then
          Position2 = InStr(PositionPeriod, tempString, ")")
          If Position2 > 0 Then
            tempString = Mid(tempString, PositionPeriod + 1, Position2 - PositionPeriod - 1)
            If Val(tempString) > 0 Then
              URL = URL & "&_sacat=" & tempString & "&_catref=1" 'Category
            End If
          End If
        End If
      End If
      ' Unless normal auctions are included, LH_BIN=1 limits results to Buy It Now listings.
      If Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("IncludeNormalAuctions") = False Then URL = URL & "&LH_BIN=1" 'BIN only
      URL = URL & "&saatc=" & Country
      URL = URL & "&LH_PrefLoc=" & Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("Location")
      ' Both bounds pass through ConvertPrice before going into _udlo and _udhi. The upper bound
      ' is checked again for each listing below.
      If Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("UsePriceRange") = True Then 'Prices
        URL = URL & "&_mPrRngCbx=1&_udlo=" & ConvertPrice(Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("LowerLimit"))
        URL = URL & "&_udhi=" & ConvertPrice(Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("UpperLimit"))
      End If
      ' Description search changes the host as well as adding a flag. For any keyword other than
      ' "www", Server is rebuilt at the top of each page, so the "desc." prefix is added once per
      ' page rather than piling up.
      If Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("DescriptionSearch") = True Then 'Description
        Server = "desc." & Server
        URL = URL & "&LH_TitleDesc=1"
      End If
      ' The seller filter is added only for keyword searches, because an empty keyword already
      ' searches that seller's page.
      If SearchKeyword <> "" Then
        If Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("BySeller") = True Then
          If Not Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("Seller") = "" Then
            URL = URL & "&LH_SpecificSeller=1.."
            tempString = HTTP.UrlEncode(Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("Seller"))
            URL = URL & tempString
          End If
        End If
      End If
      If Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("PayPal") = True Then URL = URL & "&LH_PayPal=1"
      URL = URL & "&_sop=1"
      URL = URL & "&_ipg=100" 'Number of Auctions per Page
      ' The first page carries no _pgn parameter.
      If PageNumber > 1 Then
        URL = URL & "&_pgn=" & PageNumber
      End If
      ' The exclusion list is the search's ExcludedSellerNames, with the user's own accounts
      ' appended when ExcludeMyAuctions is set, all joined with commas. It is sent only when the
      ' search has names of its own.
      If Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("ExcludeSellers") = True Then
        If Not Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("ExcludedSellerNames") = "" Then
          AllExcludedSellers = ""
          AllExcludedSellers = Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("ExcludedSellerNames")
          If Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("ExcludeMyAuctions") = True Then
            If Databases.JustDealsDataset.Tables("Users").Rows.Count > 0 Then
              For j = 0 To Databases.JustDealsDataset.Tables("Users").Rows.Count - 1
                If AllExcludedSellers = "" Then
                  AllExcludedSellers = Databases.JustDealsDataset.Tables("Users").Rows(j).Item("UserID")
                Else
                  AllExcludedSellers = AllExcludedSellers & "," & Databases.JustDealsDataset.Tables("Users").Rows(j).Item("UserID")
                End If
              Next
            End If
          End If
          ' Trims whole names from the end of the list until the full URL is at most 1950
          ' characters. For example, if the URL would be 2000 characters and the last comma plus
          ' name is 60 characters, one pass removes it and leaves 1940. Own accounts sit at the
          ' end of the list, so they are the first to go.
          Do
            tempString = "http://" & Server & "/" & URL & "&LH_SpecificSeller=2.." & AllExcludedSellers
            If Len(tempString) > 1950 Then
              Position = InStrRev(AllExcludedSellers, ",")
              If Position > 0 Then AllExcludedSellers = Left(AllExcludedSellers, Position - 1)
            End If
          Loop Until Len(tempString) <= 1950
          URL = URL & "&LH_SpecificSeller=2.." & AllExcludedSellers
        End If
      End If

      ' Browser-only mode opens the first page's URL and returns. No page is fetched, so no
      ' listings or counts change.
      If InBrowserOnly Then
        URL = "http://" & Server & "/" & URL
        Utilities.RunProgram(URL)
        SetBusy(False)
        fMain.Cursor = Cursors.Arrow
        Exit Sub
      End If

      URL = "http://" & Server & "/" & URL

      ' Fetched as guest, not under any signed-in account.
      HTML = OpenURL(URL, "guest")

      Try
        ' Each page overwrites search.htm in the application folder with the raw HTML. A write
        ' failure is only printed to debug output, and the search goes on.
        Dim fs As New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "search.htm", System.IO.FileMode.Create, IO.FileAccess.Write)
        Dim r As New System.IO.StreamWriter(fs)
        r.Write(HTML)
        r.Close()
        fs.Close()
      Catch ex As Exception
        Debug.Print("encoding error")
      End Try

      ' EndItem marks where this search's listings stop, at the first of several trailing
      ' sections. Listings found after it are ignored. With none of these sections present, the
      ' whole page counts.
      EndItem = InStr(1, HTML, "> found in eBay Stores<")
      If EndItem = 0 Then EndItem = InStr(1, HTML, "found in eBay Stores<")
      If EndItem = 0 Then EndItem = InStr(1, HTML, "found from eBay international sellers")
      If EndItem = 0 Then EndItem = InStr(1, HTML, ">More items related to ")
      If EndItem = 0 Then EndItem = InStr(1, HTML, ">People also searched for<")
      If EndItem = 0 Then EndItem = Len(HTML)

      ' Position starts at the sort heading that comes before the listings, trying several English
      ' wordings and one German label. Zero here means no listing area was found.
      Position = InStr(1, HTML, ">Sort by:<")
      If Position = 0 Then Position = InStr(1, HTML, ">Sort by<")
      If Position = 0 Then Position = InStr(1, HTML, ">Sortieren nach:<")
      If Position = 0 Then Position = InStr(1, HTML, ">Preferences:<")
      If Position = 0 Then Position = InStr(1, HTML, ">active listings<")
      If Position = 0 Then Position = InStr(1, HTML, ">Sort:")

      ' A page that reports no matches is blanked, so no listing is parsed and no Next link is
      ' found, which ends paging.
      If InStr(1, HTML, "<b>0</b> results found, so we removed search options") > 0 Or InStr(1, HTML, "<b>0</b> <i>results</i> found ") > 0 Or InStr(1, HTML, "<span>0 results</span>") > 0 Or InStr(1, HTML, "</b> results found for <b>") > 0 Or InStr(1, HTML, "We couldn't find results for your exact search") > 0 Then
        HTML = ""
        Position = 0
      End If

      ' Item links present without any recognised heading mean the layout was not understood. The
      ' page is saved for support and the search ends with the UI restored, without updating
      ' totals or calling RemoveClosedAuctions.
      If HTML <> "" And Position = 0 And InStr(1, HTML, "hash=item") > 0 Then
        tempString = SaveHTMLDebugFile("Search", HTML)
        Log.BlankLine()
        Log.StatusLog("Unable to process search results, please send file below to support. (item)", cLog.colorWarning, -1)
        Log.StatusLog("The HTML has been saved at Logs\" & tempString, cLog.colorWarning, -1)
        SetBusy(False)
        fMain.Cursor = Cursors.Arrow
        fMain.mnuSearchesSearch.Enabled = True
        fMain.ToolStripButtonResults.Enabled = True
        fMain.ToolStripButtonSearchAll.Enabled = True
        Exit Sub
      End If

      ' The timeMs attribute marks the newer layout, which changes how format, price and close
      ' time are read below.
      If InStr(1, HTML, "timeMs=""") > 0 Then NewPageLayout = True

      ' Each inner pass handles one listing as Position moves forward through HTML. The loop ends
      ' when no further item link exists, when the next listing lies past EndItem, or when a stop
      ' is requested.
      If Position > 0 Then
        Do
          MissingFeedback = False
          ItemCount = ItemCount + 1
          Debug.WriteLine(ItemCount)
          ItemNumber = ""
          ItemURL = ""
          ' The item number follows "hash=item" (9 characters) up to the next quote, so
          ' hash=item1a2b3c4d5e" gives "1a2b3c4d5e". The link around it runs from the nearest a
          ' href=" before it to that same quote and becomes ItemURL.
          Position = InStr(Position + 1, HTML, "hash=item")
          If Position > 0 Then
            PositionPeriod = InStr(Position, HTML, """")
            If PositionPeriod > 0 Then
              LastSlash = PositionPeriod
              ItemNumber = Mid(HTML, Position + 9, PositionPeriod - Position - 9)
              PositionPeriod = InStr(ItemNumber, """ ")
              If PositionPeriod > 0 Then ItemNumber = Left(ItemNumber, PositionPeriod - 1)
              If LastSlash > 0 Then
                PositionSlash = InStrRev(HTML, "a href=""", LastSlash)
                If PositionSlash > 0 Then ItemURL = Mid(HTML, PositionSlash + 8, LastSlash - PositionSlash - 8)
              End If
              ' Anything from an ampersand on is dropped from the item number.
              PositionPeriod = InStr(ItemNumber, "&")
              If PositionPeriod > 0 Then ItemNumber = Left(ItemNumber, PositionPeriod - 1)
              ' For the United States region, or for any 10-character value, the item number is
              ' read as hexadecimal and turned into a decimal string. For example, "1a2b3c4d5e"
              ' becomes "112394521950". A value that is not valid hexadecimal saves the page, logs
              ' a warning and ends the search.
              If Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("RegionName") = "United States" Or Len(ItemNumber) = 10 Then
                PositionPeriod = InStr(1, ItemNumber, " ")
                If PositionPeriod > 0 Then
                  ItemNumber = Left(ItemNumber, PositionPeriod - 1)
                End If
                Try
                  ItemNumber = CDec("&h" & ItemNumber)
                Catch
                  tempString = SaveHTMLDebugFile("Search", HTML)
                  Log.BlankLine()
                  Log.StatusLog("Unable to process search results, please send file below to support. (convert)", cLog.colorWarning, -1)
                  Log.StatusLog("The HTML has been saved at Logs\" & tempString, cLog.colorWarning, -1)
                  fMain.Cursor = Cursors.Arrow
                  SetBusy(False)
                  fMain.mnuSearchesSearch.Enabled = True
                  fMain.ToolStripButtonResults.Enabled = True
                  fMain.ToolStripButtonSearchAll.Enabled = True
                  Exit Sub
                End Try
              End If
            End If
            ' Position moves back to the table that holds this listing. The listing's own HTML
            ' runs from that table to its closing tag.
            Position = InStrRev(HTML, "<table ", Position)
          End If

          ' LastSearch holds the thumbnail address for now and is reused for the item link further
          ' down.
          LastSearch = ""
          ListingHTML = ""
          If Position > 0 Then
            PositionPeriod = InStr(Position, HTML, "</table>")
            If PositionPeriod > 0 Then
              ListingHTML = Mid$(HTML, Position, PositionPeriod - Position)
              PositionSlash = InStr(1, ListingHTML.ToLower, "http://thumbs")
              If PositionSlash > 0 Then
                LastSlash = InStr(PositionSlash, ListingHTML, """")
                If LastSlash > 0 Then
                  LastSearch = Mid$(ListingHTML, PositionSlash, LastSlash - PositionSlash)
                  LastSearch = Replace(LastSearch, """ alt=""Item image", "")
                End If
              End If
            End If
          End If

          ' A listing past EndItem sets Position to 0, which skips the body below and ends the
          ' inner loop.
          If Position > EndItem Then Position = 0

          'Get Title
          If Position > 0 Then
            ' PricePosition holds the table start only until it is replaced by the price marker
            ' position, before it is used.
            PricePosition = Position
            Title = ""

            If ListingHTML <> "" Then
              ' In this markup a vip class carries the title in a title attribute. Title starts 7
              ' characters after the start of "title=", which skips the attribute name, the equals
              ' sign and the opening quote, and ends at the first quote followed by a bracket. It
              ' is then HTML-decoded, cut at any itemprop attribute, and stripped of tags, tabs
              ' and line breaks.
              PositionPeriod = InStr(ListingHTML, "class=""vip")
              If PositionPeriod > 0 Then
                PositionPeriod = InStr(PositionPeriod, ListingHTML, "title=")
                If PositionPeriod > 0 Then
                  PositionSlash = InStr(PositionPeriod + 1, ListingHTML, "'>")
                  If PositionSlash = 0 Then PositionSlash = InStr(PositionPeriod + 1, ListingHTML, """>")
                  If PositionSlash > 0 Then
                    Title = Mid(ListingHTML, PositionPeriod + 7, PositionSlash - PositionPeriod - 7)
                    Title = HttpUtility.HtmlDecode(Title)
                    PositionSlash = InStr(1, Title, "' itemprop=")
                    If PositionSlash > 0 Then Title = Left(Title, PositionSlash - 1)
                    PositionSlash = InStr(1, Title, """ itemprop=")
                    If PositionSlash > 0 Then Title = Left(Title, PositionSlash - 1)
                    Title = StripTags(Title)
                    Title = Replace(Title, Chr(9), "")
                    Title = Replace(Title, Chr(13), "")
                    Title = Replace(Title, Chr(10), "")
                  End If
                End If
              Else
                ' Otherwise the title is link text: it starts after the first '> that follows a
                ' v4lnk class, or the last item link in the listing, and runs up to the closing
                ' </a>.
                If PositionPeriod = 0 Then PositionPeriod = InStr(ListingHTML, "class=""v4lnk""")
                If PositionPeriod = 0 Then PositionPeriod = InStrRev(ListingHTML, "hash=item")
                If PositionPeriod > 0 Then
                  PositionSlash = PositionPeriod
                  PositionPeriod = InStr(PositionPeriod, ListingHTML, "'>")
                  If PositionPeriod > 0 Then
                    PositionSlash = InStr(PositionPeriod, ListingHTML, "</a>")
                    If PositionSlash > 0 Then
                      Title = Mid(ListingHTML, PositionPeriod + 2, PositionSlash - PositionPeriod - 2)
                      Title = HttpUtility.HtmlDecode(Title)
                      PositionSlash = InStr(1, Title, "' itemprop=")
                      If PositionSlash > 0 Then Title = Left(Title, PositionSlash - 1)
                      Title = StripTags(Title)
                      Title = Replace(Title, Chr(9), "")
                      Title = Replace(Title, Chr(13), "")
                      Title = Replace(Title, Chr(10), "")
                    End If
                  End If
                End If
              End If
            End If

            ' Drops a fixed link-hint phrase that some titles carry, then trims.
            Title = Replace(Title, """Click this link to access", "").Trim

            'Get Seller User ID
            Seller = ""
            ' The seller is the span text after a "seller user id:" label. The search runs on a
            ' lower-cased copy but the offsets are applied to the original HTML, which relies on
            ' lower-casing keeping the same length. With no label, Position returns to where it
            ' was and Seller stays empty.
            PositionPeriod = Position
            Position = InStr(Position, HTML.ToLower, ">seller user id:")
            If Position > 0 Then
              Position = InStr(Position, HTML.ToLower, """>")
              If Position > 0 Then
                PositionPeriod = InStr(Position, HTML, "</span>")
                If PositionPeriod > 0 Then
                  Seller = Mid(HTML, Position + 2, PositionPeriod - Position - 2)
                End If
              End If
            Else
              Position = PositionPeriod
            End If

            Location = ""
            ' EndPosition is the end of the current table row. It bounds the feedback search so
            ' that feedback from a later listing is not taken for this one.
            EndPosition = InStr(Position + 1, HTML, "</tr>")

            ' Both values start as "0", so a listing whose feedback text is not found still has
            ' numeric text for the checks below.
            Feedback = "0" : FeedbackPercent = "0"
            'Get Feedback
            PositionPeriod = Position
            Position = InStr(Position + 1, HTML.ToLower, ">feedback:")
            If Position > EndPosition Then Position = 0
            If Position > 0 Then
              Position = InStr(Position, HTML, """>")
              If Position > 0 Then
                PositionPeriod = InStr(Position + 1, HTML, "<")
                If PositionPeriod > 0 Then
                  ' The text may hold a count, a percentage, or both separated by "|". For
                  ' example, "1,234&nbsp;|&nbsp;99.8%" becomes "1234|99.8%", which splits into
                  ' Feedback "1234" and FeedbackPercent "99.8" once the percent sign is removed
                  ' below.
                  Feedback = Mid(HTML, Position + 2, PositionPeriod - Position - 2)
                  Feedback = Replace(Feedback, "&nbsp;", "")
                  Feedback = Replace(Feedback, ",", "")
                  Feedback = Replace(Feedback, " positive", "")
                  ' Text ending in a percent sign moves to FeedbackPercent and leaves the count at
                  ' "0".
                  If Right(Feedback, 1) = "%" Then
                    FeedbackPercent = Feedback
                    Feedback = "0"
                  End If
                  PositionPeriod = InStr(1, Feedback, "|")
                  If PositionPeriod > 0 Then
                    FeedbackPercent = Mid(Feedback, PositionPeriod + 1)
                    Feedback = Left(Feedback, PositionPeriod - 1)
                  End If
                  ' Text such as "1234|99.8%" ends in "%", so it was moved whole into
                  ' FeedbackPercent above. This split puts "1234" back into Feedback and leaves
                  ' "99.8%".
                  PositionPeriod = InStr(1, FeedbackPercent, "|")
                  If PositionPeriod > 0 Then
                    Feedback = Left(FeedbackPercent, PositionPeriod - 1)
                    FeedbackPercent = Mid(FeedbackPercent, PositionPeriod + 1)
                  End If
                  ' Another markup puts the count between a <wbr> tag and the word " reviews"
                  ' within the next 50 characters. When that form is present, it replaces the
                  ' count found above.
                  tempString = Mid(HTML, Position, 50)
                  PositionSlash = InStr(1, tempString, "<wbr>")
                  If PositionSlash > 0 Then
                    LastSlash = InStr(PositionSlash, tempString, " reviews")
                    If LastSlash > 0 Then
                      Feedback = Mid(tempString, PositionSlash + 5, LastSlash - PositionSlash - 5)
                    End If
                  End If
                  ' For this region the percentage is read from the text between the next two
                  ' closing span tags, and only when a positive count was found.
                  If CStr(Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("RegionName")) = "Ireland, Sweden, United Kingdom" Then
                    If Val(Feedback) > 0 Then
                      'Get % Feedback
                      Position = InStr(Position, HTML.ToLower, "</span>")
                      If Position > 0 Then
                        PositionPeriod = InStr(Position + 1, HTML.ToLower, "</span>")
                        If PositionPeriod > 0 Then
                          FeedbackPercent = Mid(HTML, Position + 7, PositionPeriod - Position - 8)
                        End If
                      End If
                    End If
                  End If
                End If
              End If
            Else
              ' MissingFeedback lets the listing bypass both feedback minimum checks instead of
              ' failing them. Position goes back to the seller position.
              MissingFeedback = True
              Debug.Print("MISSING FEEDBACK" & Title)
              Position = PositionPeriod
            End If
            ' FeedbackPercent is kept without the percent sign so Val can compare it with the
            ' setting.
            FeedbackPercent = Replace(FeedbackPercent, "%", "")

            'Check if Format is Buy It Now
            IsBIN = False
            ' Position moves to whichever comes first after it, the bids marker or the bin marker.
            ' The format text read from there decides IsBIN.
            If Position > 0 Then
              If NewPageLayout Then
                PositionPeriod = InStr(Position, HTML, "class=""bids")
                PositionSlash = InStr(Position, HTML, "<div class=""bin"">")
                If PositionPeriod < PositionSlash And PositionPeriod > 0 Then
                  Position = PositionPeriod
                ElseIf PositionSlash > Position Then
                  Position = PositionSlash
                End If
                If Position > 0 Then
                  PositionPeriod = InStr(Position, HTML, "</td>")
                  If PositionPeriod > 0 Then
                    ' FormatText receives the format cell text, with the 11-character class marker
                    ' skipped. In the newer layout, "or best offer" also counts as Buy It Now.
                    FormatText = Mid(HTML, Position + 11, PositionPeriod - Position - 11)
                    If InStr(1, FormatText.ToLower, "buy it now") > 0 Then IsBIN = True
                    If InStr(1, FormatText.ToLower, "or best offer") > 0 Then IsBIN = True
                  End If
                End If
              Else
                ' In the older layout, only the words "buy it now" mark a Buy It Now listing.
                PositionPeriod = InStr(Position, HTML, "class=""bids")
                PositionSlash = InStr(Position, HTML, "class=""bin")
                If PositionPeriod < PositionSlash And PositionPeriod > 0 Then
                  Position = PositionPeriod
                ElseIf PositionSlash > Position Then
                  Position = PositionSlash
                End If
                If Position > 0 Then
                  PositionPeriod = InStr(Position, HTML, "</td>")
                  If PositionPeriod > 0 Then
                    FormatText = Mid(HTML, Position + 11, PositionPeriod - Position - 11)
                    If InStr(1, FormatText.ToLower, "buy it now") > 0 Then IsBIN = True
                  End If
                End If
              End If
            End If

            BINString = ""
            NotBINPrice = ""

            ' Without a format cell the listing cannot be placed. The page is saved under Logs
            ' together with the URL, and the search ends with the UI restored, without updating
            ' totals.
            If Position = 0 Then
              tempString = SaveHTMLDebugFile("Debug Search", HTML)
              Log.BlankLine()
              Log.StatusLog("Unable to process search results. " & URL, cLog.colorWarning, -1)
              Log.StatusLog("The HTML has been saved at Logs\" & tempString & " - " & URL, cLog.colorWarning, -1)
              fMain.Cursor = Cursors.Arrow
              SetBusy(False)
              fMain.mnuSearchesSearch.Enabled = True
              fMain.ToolStripButtonResults.Enabled = True
              fMain.ToolStripButtonSearchAll.Enabled = True
              Exit Sub
            End If

            'Find Buy It Price
            If NewPageLayout Then
              ' The price is read from the nearest class='pr marker before the format cell. Every
              ' branch uses that same marker.
              PricePosition = InStrRev(HTML, "class='pr", Position)
            Else
              If CStr(Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("RegionName")) = "Ireland, Sweden, United Kingdom" Then
                PricePosition = InStrRev(HTML, "class='pr", Position)
              Else
                PricePosition = InStrRev(HTML, "class='pr", Position)
              End If
            End If

            Position = PricePosition
            If Position > 0 Then
              ' The price text runs from the end of the marker's tag to the next closing tag,
              ' keeping only what follows the last tag start inside it. Currency prefixes, the
              ' letter C, <div>, tabs and line feeds are removed, so "AU $12.50" becomes "12.50".
              ' Both price variables start with this value.
              PositionPeriod = InStr(Position + 9, HTML, ">")
              If PositionPeriod > 0 Then
                PositionSlash = InStr(PositionPeriod, HTML, "</")
                If PositionSlash > 0 Then
                  tempString = Mid(HTML, PositionPeriod + 1, PositionSlash - PositionPeriod - 1)
                  PositionPeriod = InStrRev(tempString, """>")
                  If PositionPeriod > 0 Then tempString = Mid(tempString, PositionPeriod + 2)
                  PositionPeriod = InStrRev(tempString, ">")
                  If PositionPeriod > 0 Then tempString = Mid(tempString, PositionPeriod + 1)
                  tempString = Replace(tempString, "AU $", "")
                  tempString = Replace(tempString, "$", "")
                  tempString = Replace(tempString, "£", "")
                  tempString = Replace(tempString, "C", "")
                  tempString = Replace(tempString, "<div>", "")
                  tempString = Replace(tempString, Chr(10), "")
                  tempString = Replace(tempString, Chr(9), "")
                  BINString = tempString
                  NotBINPrice = tempString
                End If

                ' In the older layout a second price may follow right after a </div><div> break,
                ' or the same break with a line feed between, and that value replaces NotBINPrice.
                ' With no second price, a Buy It Now listing has NotBINPrice cleared, leaving only
                ' BINString.
                If Not NewPageLayout Then
                  If PositionSlash > 0 Then
                    If Mid(HTML, PositionSlash, 11) = "</div><div>" Or Mid(HTML, PositionSlash, 11) = "</div>" & vbLf & "<div" Then
                      LastSlash = InStr(PositionSlash + 11, HTML, "<")
                      If LastSlash > 0 Then
                        tempString = Mid(HTML, PositionSlash + 11, LastSlash - PositionSlash - 11)
                        LastSlash = InStr(1, tempString, """>")
                        If LastSlash > 0 Then tempString = Mid(tempString, LastSlash + 2)
                        tempString = Replace(tempString, "AU $", "")
                        tempString = Replace(tempString, "$", "")
                        tempString = Replace(tempString, "£", "")
                        tempString = Replace(tempString, "C", "")
                        tempString = Replace(tempString, "<div>", "")
                        tempString = Replace(tempString, Chr(10), "")
                        tempString = Replace(tempString, Chr(9), "")
                        NotBINPrice = tempString
                      End If
                    Else
                      If IsBIN Then
                        NotBINPrice = "" 'Clear NotBINPrice if no bid price, but has BIN price
                      End If
                    End If
                  End If
                Else
                  ' In the newer layout the rest of the cell is searched for a "price"> span. Its
                  ' text becomes NotBINPrice, and a cell without one clears NotBINPrice.
                  If PositionSlash > 0 Then
                    LastSlash = InStr(PositionSlash, HTML, "</td>")
                    If LastSlash > 0 Then
                      tempString = Mid(HTML, PositionSlash, LastSlash - PositionSlash)
                      PositionSlash = InStr(tempString, """price"">")
                      If PositionSlash > 0 Then
                        LastSlash = InStr(PositionSlash, tempString, "</")
                        If LastSlash > 0 Then
                          tempString = Mid(tempString, PositionSlash + 8, LastSlash - PositionSlash - 8).Trim
                          tempString = Replace(tempString, "AU $", "")
                          tempString = Replace(tempString, "$", "")
                          tempString = Replace(tempString, "£", "")
                          tempString = Replace(tempString, "C", "")
                          tempString = Replace(tempString, "<div>", "")
                          tempString = Replace(tempString, Chr(10), "")
                          tempString = Replace(tempString, Chr(9), "")
                          NotBINPrice = tempString
                        End If
                      Else
                        NotBINPrice = ""
                      End If
                    End If
                  End If
                End If
              End If
            End If
            ' When two prices were read, they swap places, so BINString ends up with the second
            ' price and NotBINPrice with the first. For example, a first price of "5.00" and a
            ' second of "9.99" give BINString "9.99" and NotBINPrice "5.00".
            If Not NotBINPrice = "" And Not BINString = "" Then
              tempString = BINString
              BINString = NotBINPrice
              NotBINPrice = tempString
            End If

            Closes = ""

            'Find Closes
            If PricePosition > 0 Then
              ' The close time is searched for after the price in this order: a tme cell whose
              ' span must lie inside that same cell, then two forms of the time class, then a
              ' hidlb label. The newer layout looks for the hidlb label before the price instead
              ' of after it.
              Position = InStr(PricePosition, HTML, "class=""tme ")
              If Position > 0 Then
                PositionPeriod = InStr(Position, HTML, "</td>")
                Position = InStr(Position, HTML, "<span>")
                If Position > PositionPeriod Then Position = 0
              End If
              If Position = 0 Then Position = InStr(PricePosition, HTML, "class=""time ")
              If Position = 0 Then Position = InStr(PricePosition, HTML, "class=""time"">")
              If Position = 0 Then
                If NewPageLayout Then
                  Position = InStrRev(HTML, "class=""hidlb"">", PricePosition)
                Else
                  Position = InStr(PricePosition, HTML, "class=""hidlb"">")
                End If
              End If
            End If

            If Position > 0 Then
              ' The cell text runs from the end of the opening tag to </td>.
              Position = InStr(Position, HTML, ">")
              If Position > 0 Then
                PositionPeriod = InStr(Position, HTML, "</td>")
                If PositionPeriod > 0 Then
                  tempString = Mid(HTML, Position + 1, PositionPeriod - Position - 1)
                  ' A timeMs attribute holds milliseconds since the Unix epoch, and keeping the
                  ' first 10 digits turns it into whole seconds: "1300000000123" becomes
                  ' "1300000000", which is added as seconds to the epoch. The result is shifted by
                  ' -7 or -8 hours as eBayDaylightSavingsTime says, then by TimeZoneOffset, and
                  ' stored as text in Closes.
                  PositionPeriod = InStr(1, tempString, "timeMs=""")
                  If PositionPeriod > 0 Then
                    PositionSlash = InStr(PositionPeriod + 8, tempString, """>")
                    If PositionSlash > 0 Then
                      TimeMs = Mid(tempString, PositionPeriod + 8, PositionSlash - PositionPeriod - 8)
                      If Len(TimeMs) > 10 Then TimeMs = Left(TimeMs, 10)
                      'Convert Time from Milliseconds to real time
                      d = Date.Parse("January 1 1970 12:00:00 am")
                      d = d.AddSeconds(Val(TimeMs))
                      If eBayDaylightSavingsTime Then
                        tz = -7
                      Else
                        tz = -8
                      End If
                      d = d.AddHours(tz) 'Convert to internet time
                      Closes = d.AddHours(TimeZoneOffset())
                    End If
                  Else
                    ' Without timeMs the cell holds a relative time such as "2d 5h 10m", taken
                    ' after the last tag and passed to DateFromText. An empty result saves the
                    ' page and ends the search.
                    tempString = Replace(tempString, "</span>", "")
                    PositionPeriod = InStrRev(tempString, ">")
                    If PositionPeriod > 0 Then
                      tempString = Mid(tempString, PositionPeriod + 1)
                    End If
                    tempString = Replace(tempString, Chr(10), "")
                    tempString = Replace(tempString, Chr(9), "")
                    Closes = DateFromText(tempString.Trim)
                    If Closes = "" Then
                      tempString = SaveHTMLDebugFile("Search", HTML)
                      Log.StatusLog("Unable to process search results, please send file below to support.", cLog.colorWarning, -1)
                      Log.StatusLog("The HTML has been saved at Logs\" & tempString, cLog.colorWarning, -1)
                      SetBusy(False)
                      fMain.Cursor = Cursors.Arrow
                      fMain.mnuSearchesSearch.Enabled = True
                      fMain.ToolStripButtonResults.Enabled = True
                      fMain.ToolStripButtonSearchAll.Enabled = True
                      Exit Sub
                    End If
                  End If
                End If
              End If
            End If

            'Find Shipping
            Shipping = ""
            ' Shipping text comes from the ship cell after the price. It is taken after any "+" or
            ' "'>", without currency marks or the words shipping or postage, so "+$4.99 shipping"
            ' becomes "4.99". In the result, a number is a charge, "0.00" is free, and "" is
            ' unknown, not specified or calculated.
            If PricePosition > 0 Then
              Position = InStr(PricePosition, HTML, "class=""ship")
              If Position > 0 Then
                Position = InStr(Position, HTML, ">")
                If Position > 0 Then
                  PositionPeriod = InStr(Position, HTML, "</")
                  If PositionPeriod > 0 Then
                    Shipping = Mid(HTML, Position + 1, PositionPeriod - Position - 1)
                    PositionPeriod = InStr(Shipping, "+")
                    If PositionPeriod > 0 Then
                      Shipping = Mid(Shipping, PositionPeriod + 1)
                    End If
                    PositionPeriod = InStr(Shipping, ("'>"))
                    If PositionPeriod > 0 Then
                      Shipping = Mid(Shipping, PositionPeriod + 2)
                    End If
                    Shipping = Replace(Shipping, "AU $", "")
                    Shipping = Replace(Shipping, "$", "")
                    Shipping = Replace(Shipping, "£", "")
                    Shipping = Replace(Shipping, "+", "")
                    Shipping = Replace(Shipping, "C", "")
                    Shipping = Replace(Shipping, " shipping", "")
                    Shipping = Replace(Shipping, " postage", "")
                    Shipping = Shipping.Trim
                    ' Empty text is set to "Calculate" and then cleared by the check below, so it
                    ' also ends as "".
                    If Shipping = "" Then Shipping = "Calculate"
                    Select Case StripTags(Shipping).Trim
                      Case "Free", "Free shipping", "Free Postage", "Free Shipping"
                        Shipping = "0.00"
                      Case "Not specified", "Shipping not specified"
                        Shipping = ""
                    End Select
                    If InStr(1, Shipping.ToLower, "calculate") > 0 Then Shipping = ""
                  End If
                End If
              End If
            End If

            If Shipping Is Nothing Then Shipping = ""

            'Strips line breaks from end of material
            If Not BINString = "" Then BINString = Replace(BINString, Chr(13), "")
            If Not Shipping = "" Then Shipping = Replace(Shipping, Chr(13), "")
            If Not NotBINPrice = "" Then NotBINPrice = Replace(NotBINPrice, Chr(13), "")

#If DEBUG Then
            Debug.Print("ItemNumber = " & ItemNumber)
            Debug.Print("Location = " & Location)
            Debug.Print("Title = " & Title)
            Debug.Print("Seller = " & Seller)
            Debug.Print("Price = " & BINString)
            Debug.Print("Shipping = " & Shipping)
            Debug.Print("BIN = " & IsBIN)
            Debug.Print("NotBINPrice = " & NotBINPrice)
            Debug.Print("")
#End If

            Skip = False

            ' Skip set to True means "do not add as a new result". A listing already in Results has
            ' its missing counter reset and is not added again. j is reused below for the seller
            ' loop.
            j = SeekRecord("Results", "ItemNumber", ItemNumber)
            If Not j = -1 Then
              Databases.JustDealsDataset.Tables("Results").Rows(j).Item("MissingFromResults") = 0
              Skip = True
            End If

            ' Listings where neither price reads as a number above zero are not added.
            If Val(BINString) = 0 And Val(NotBINPrice) = 0 Then Skip = True

            'Remove auctions if outside of Price Limits
            If Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("UsePriceRange") = True Then
              ' Only the upper limit is checked here, on price plus shipping. Buy It Now listings
              ' use BINString and others use NotBINPrice. For example, 45 + 7.50 = 52.50 against a
              ' limit of 50 skips the listing.
              If IsBIN Then
                If Val(CleanPrice(BINString)) + Val(CleanPrice(Shipping)) > Val(ConvertPrice(Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("UpperLimit"))) Then Skip = True
              Else
                If Val(CleanPrice(NotBINPrice)) + Val(CleanPrice(Shipping)) > Val(ConvertPrice(Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("UpperLimit"))) Then Skip = True
              End If
            End If

            'Escape sellers flaged by user
            If Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("ExcludeSellers") = True Then
              ' Excluded names are matched exactly, including case, against the scraped seller,
              ' and empty entries from doubled commas are ignored. Names trimmed from the URL
              ' above for length are still caught here.
              sellers = Split(Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("ExcludedSellerNames"), ",")
              For j = 0 To UBound(sellers)
                If Not sellers(j) = "" Then
                  If sellers(j) = Seller Then Skip = True
                End If
              Next
            End If

            'Skip Auctions with bad feedback
            If Skip = False And MissingFeedback = False Then
              ' Compares Val of the scraped count with the setting. A count left at "0" because
              ' its text was unreadable fails any positive minimum.
              If Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("CheckForMinimumFeedbackRating") = True Then
                If Val(Feedback) < Val(Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("MinimumFeedbackRating")) Then
                  Log.StatusLog("Skipping auction #" & ItemNumber & " """ & Title & """ at " & Symbol & BINString & " on Feedback of " & Feedback & " (" & FeedbackPercent & "%)", cLog.colorWarning, -1)
                  Skip = True
                  'Create a blank Results entry so this auction won't generate a number of "Skipping auction" events for every search that contains the auction
                  dr3 = Databases.JustDealsDataset.Tables("Results").NewRow()
                  dr3.Item("ItemNumber") = ItemNumber
                  dr3.Item("Location") = Location
                  dr3.Item("Title") = Title
                  dr3.Item("Seller") = Seller
                  dr3.Item("Price") = BINString
                  dr3.Item("Shipping") = Shipping
                  dr3.Item("Closes") = Closes
                  dr3.Item("BIN") = IsBIN
                  dr3.Item("Currency") = Symbol
                  dr3.Item("NotBINPrice") = NotBINPrice
                  dr3.Item("MissingFromResults") = 0
                  dr3.Item("SearchKey") = Key
                  dr3.Item("URL") = ItemURL
                  NewKey = GenerateKey()
                  dr3.Item("Key") = NewKey
                  dr3.Item("Shown") = True
                  dr3.Item("Ignore") = True
                  Databases.JustDealsDataset.Tables("Results").Rows.Add(dr3)
                End If
              End If
            End If

            If Skip = False And MissingFeedback = False Then
              ' Runs only when the rating check above did not skip, so one listing gets at most
              ' one placeholder row from the two checks.
              If Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("CheckForMinimumFeedbackPercentage") = True Then
                If Val(FeedbackPercent) < Val(Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("MinimumFeedbackPercentage")) Then
                  Log.StatusLog("Skipping auction #" & ItemNumber & " """ & Title & """ at " & Symbol & BINString & " on Feedback of " & Feedback & " (" & FeedbackPercent & "%)", cLog.colorWarning, -1)
                  Skip = True
                  'Create a blank Results entry so this auction won't generate a number of "Skipping auction" events for every search that contains the auction
                  dr2 = Databases.JustDealsDataset.Tables("Results").NewRow()
                  dr2.Item("ItemNumber") = ItemNumber
                  dr2.Item("Location") = Location
                  dr2.Item("Title") = Title
                  dr2.Item("Seller") = Seller
                  dr2.Item("Price") = BINString
                  dr2.Item("Shipping") = Shipping
                  dr2.Item("Closes") = Closes
                  dr2.Item("BIN") = IsBIN
                  dr2.Item("Currency") = Symbol
                  dr2.Item("NotBINPrice") = NotBINPrice
                  dr2.Item("MissingFromResults") = 0
                  dr2.Item("SearchKey") = Key
                  dr2.Item("URL") = ItemURL
                  NewKey = GenerateKey()
                  dr2.Item("Key") = NewKey
                  dr2.Item("Shown") = True
                  dr2.Item("Ignore") = True
                  Databases.JustDealsDataset.Tables("Results").Rows.Add(dr2)
                End If
              End If
            End If

            'Download Thumbnail
            If Skip = False Then
              ' Thumbnails are fetched only for listings being added and only when the file is not
              ' already in the Auctions folder. Download errors are ignored.
              If Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("DownloadThumbnails") = True Then
                If Not LastSearch = "" Then
                  If Not File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "Auctions\" & ItemNumber & ".jpg") Then
                    Try
                      DownloadFile(LastSearch, System.AppDomain.CurrentDomain.BaseDirectory & "Auctions\" & ItemNumber & ".jpg")
                    Catch
                    End Try
                  End If
                End If
              End If
            End If

            ' Every listing that gets this far is recorded, skipped or not, so
            ' RemoveClosedAuctions treats it as still present. Listings past EndItem never reach
            ' this point.
            AuctionsFromLastSearchCount = AuctionsFromLastSearchCount + 1
            ReDim Preserve AuctionsFromLastSearch(AuctionsFromLastSearchCount)
            AuctionsFromLastSearch(AuctionsFromLastSearchCount) = ItemNumber

            If Skip = False Then

              ' LastSearch now becomes the item link used in the status message. A 10-character
              ' item number uses the scraped ItemURL instead.
              LastSearch = "http://cgi." & GetServer() & "/ws/eBayISAPI.dll?ViewItem&item=" & ItemNumber

              If Len(ItemNumber) = 10 Then LastSearch = ItemURL

              ' The message follows the Shipping convention: a positive number shows the charge,
              ' "0.00" shows Free Shipping, and anything else shows no shipping. StatusMessage
              ' collects one HTML line per new listing for the email sent later.
              If Val(Shipping) > 0 Then
                StatusMessage = StatusMessage & "Auction #<a href=" & LastSearch & ">" & ItemNumber & "</a> """ & Title & """ at " & Symbol & BINString & " + " & Symbol & Shipping & "<br>"
              Else
                If Shipping = "0.00" Then
                  StatusMessage = StatusMessage & "Auction #<a href=" & LastSearch & ">" & ItemNumber & "</a> """ & Title & """ at " & Symbol & BINString & " + Free Shipping<br>"
                Else
                  StatusMessage = StatusMessage & "Auction #<a href=" & LastSearch & ">" & ItemNumber & "</a> """ & Title & """ at " & Symbol & BINString & "<br>"
                End If
              End If

              If Val(Shipping) > 0 Then
                Log.StatusLog("Adding auction #" & ItemNumber & " """ & Title & """ at " & Symbol & BINString & " + " & Symbol & Shipping & " ... ok", cLog.colorNormal, -1)
              Else
                If Shipping = "0.00" Then
                  Log.StatusLog("Adding auction #" & ItemNumber & " """ & Title & """ at " & Symbol & BINString & " + Free Shipping ... ok", cLog.colorNormal, -1)
                Else
                  Log.StatusLog("Adding auction #" & ItemNumber & " """ & Title & """ at " & Symbol & BINString & " ... ok", cLog.colorNormal, -1)
                End If
              End If

              ' TotalResults counts only the rows added in this run, across all pages.
              TotalResults = TotalResults + 1
              If IsBIN Then FoundBIN = True 'Note that a BIN exists for this search

              ' New rows start with Shown and Ignore set to False, unlike the placeholder rows
              ' made by the feedback checks.
              dr = Databases.JustDealsDataset.Tables("Results").NewRow()
              dr.Item("ItemNumber") = ItemNumber
              dr.Item("Location") = Location
              dr.Item("Title") = Title
              dr.Item("Price") = BINString
              dr.Item("Seller") = Seller
              dr.Item("Shipping") = Shipping
              dr.Item("Closes") = Closes
              dr.Item("BIN") = IsBIN
              dr.Item("Currency") = Symbol
              dr.Item("NotBINPrice") = NotBINPrice
              dr.Item("MissingFromResults") = 0
              dr.Item("URL") = ItemURL
              dr.Item("SearchKey") = Key
              NewKey = GenerateKey()
              dr.Item("Key") = NewKey
              dr.Item("Shown") = False
              dr.Item("Ignore") = False
              Databases.JustDealsDataset.Tables("Results").Rows.Add(dr)
              FoundNewResults = True
              ' CheapestNewPrice holds the lowest price plus shipping among rows added in this
              ' run, and 0 means none yet. CheapestKey is that row's Key. For example, 10 + 2 =
              ' 12 and then 11 + 0 = 11 makes the second row the cheapest.
              If CheapestNewPrice = 0 Then
                CheapestNewPrice = Val(CleanPrice(BINString)) + Val(CleanPrice(Shipping))
                CheapestKey = NewKey
              Else
                If Val(CleanPrice(BINString)) + Val(CleanPrice(Shipping)) < CheapestNewPrice Then
                  CheapestNewPrice = Val(CleanPrice(BINString)) + Val(CleanPrice(Shipping))
                  CheapestKey = NewKey
                End If
              End If
              ' On a stop request, Position moves to the last character, so the next item-link
              ' search finds nothing and the inner loop ends. The page loop then ends because HTML
              ' is cleared below.
              If Not Globals.SearchingAuctions Then Position = HTML.Length - 1
              Application.DoEvents()
            End If
          End If

          Application.DoEvents()
        Loop Until Position = 0
      End If

      If Not Globals.SearchingAuctions Then HTML = ""
      ' Any of these Next-link forms moves on to the next page. Otherwise PageNumber becomes 0 and
      ' paging ends.
      If InStr(1, HTML, "class=""enabled"">Next</a>") > 0 Or InStr(1, HTML, "class=""toppg-n""><i>Next</i>") > 0 Or InStr(1, HTML, "rt=nc""><i>Next</i>") > 0 Or InStr(1, HTML, "class=""gspr next""") > 0 Then
        PageNumber = PageNumber + 1
      Else
        PageNumber = 0
      End If

    Loop Until PageNumber = 0

    'Update Searches table
    i = SeekRecord("Searches", "Key", Key)

    ' Totals change only when something new was added. NewResults and TotalResults are stored as
    ' text and grow by this run's count through Val, so an empty value counts as 0.
    If FoundNewResults = False Then
      TotalResults = 0 'None found
    Else

      Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("NewResults") = Val(Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("NewResults")) + TotalResults
      ' LowestPrice is recomputed as price plus shipping over every Results row of this search,
      ' including earlier rows and ignored placeholders, and a running value of 0 counts as unset.
      ' Format with "#.00" turns 12.5 into "12.50".
      For j = 0 To Databases.JustDealsDataset.Tables("Results").Rows.Count - 1
        If Databases.JustDealsDataset.Tables("Results").Rows(j).Item("SearchKey") = Key Then
          If CheapestPrice = 0 Then
            CheapestPrice = Val(CleanPrice(Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Price"))) + Val(CleanPrice(Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Shipping")))
          Else
            If Val(CleanPrice(Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Price"))) + Val(CleanPrice(Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Shipping"))) < CheapestPrice Then
              CheapestPrice = Val(CleanPrice(Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Price"))) + Val(CleanPrice(Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Shipping")))
            End If
          End If
        End If
      Next
      Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("TotalResults") = Val(Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("TotalResults")) + TotalResults
      Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("LowestPrice") = "" & Format(CheapestPrice, "#.00")
    End If

    'Update Grid & Row
    For j = 0 To fMain.lstSearches.Items.Count - 1
      ' Redraws, from row i, the grid item whose Tag is this search's key.
      If fMain.lstSearches.Items.Item(j).Tag = Key Then
        DrawGridLine(j, i)
        Exit For
      End If
    Next

    ' The database is saved before the alerts and any purchase attempt.
    SaveDatabase()

    If TotalResults = 0 Then
      Log.StatusLog("No new auctions since last check.", cLog.colorInformation, -1)
    Else
      ' j is the Results row of the cheapest new listing, used in the alert, SMS and email text.
      i = SeekRecord("Searches", "Key", Key)
      j = SeekRecord("Results", "Key", CheapestKey)
      Log.StatusLog(TotalResults.ToString & " new auction" & S(TotalResults) & " " & WasWere(TotalResults) & " found.", cLog.colorInformation, -1)
      ' The alert, sound, auto-buy, SMS and email happen only when at least one new listing was
      ' Buy It Now. The alert shows CheapestNewPrice, which may come from a row that is not Buy It
      ' Now.
      If FoundBIN Then
        Alerts.ShowAlert(TotalResults.ToString & " new auction" & S(TotalResults) & " under " & """" & ShrinkString(Name, 20) & """" & " " & WasWere(TotalResults) & " found, the lowest auction #" & Databases.JustDealsDataset.Tables("Results").Rows(j).Item("ItemNumber") & " " & Chr(34) & Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Title") & Chr(34) & " at " & Format(CheapestNewPrice, "#.00"), Alerts.alertGreen, 4000)
        If Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("NotifySound") = True Then
          ' The sound file named in Settings is played from the Sounds folder, and a beep is
          ' played when that file is missing.
          If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "Sounds\" & Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("NotifySoundFilename")) Then
            PlaySound(System.AppDomain.CurrentDomain.BaseDirectory & "Sounds\" & Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("NotifySoundFilename"))
          Else
            Beep()
          End If
        End If

        ' UseAutoBid is cleared and saved before buying, so a failed purchase or a later run does
        ' not buy again. It is turned back on only when ReBid is set. AutoBidWon holds
        ' UseBuyItNow's result and is reported as won or failed.
        If Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("UseAutoBid") = True Then
          Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("UseAutoBid") = False : SaveDatabase()
          AutoBid = True
          If Not CheapestKey = "" Then
            ' The purchase is attempted only when a cheapest key exists. Otherwise AutoBidWon
            ' stays False.
            AutoBidWon = Ebay.UseBuyItNow(CheapestKey, "")
          End If
          If Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("ReBid") = True Then
            Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("UseAutoBid") = True : SaveDatabase()
          End If
        End If

        ' SMS goes out only for automatic searches with NotifySMS set. The amount in the message
        ' is Val(Price) + Val(Shipping) of the cheapest new row, so "12.50" and "2.00" give 14.5.
        If Globals.AutomaticSearch Then
          If Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("NotifySMS") = True Then
            If AutoBid Then
              If AutoBidWon Then
                SMSMessage = "JustDeals bid has won #" & Databases.JustDealsDataset.Tables("Results").Rows(j).Item("ItemNumber") & " " & Chr(34) & Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Title") & Chr(34) & " for " & Val(Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Price")) + Val(Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Shipping"))
              Else
                SMSMessage = "JustDeals bid has failed on #" & Databases.JustDealsDataset.Tables("Results").Rows(j).Item("ItemNumber") & " " & Chr(34) & Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Title") & Chr(34) & " for " & Val(Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Price")) + Val(Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Shipping"))
              End If
            Else
              SMSMessage = "JustDeals: #" & Databases.JustDealsDataset.Tables("Results").Rows(j).Item("ItemNumber") & " " & Val(Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Price")) + Val(Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Shipping")) & " " & Chr(34) & Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Title") & Chr(34)
            End If
            ' The menu caption acts as the switch: messages go out only while the caption offers
            ' to disable them.
            If fMain.DisableTextMessagesToolStripMenuItem.Text = "Disable &Text Messages" Then
              sms = New cSMS
              sms.SendSMS(Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("CellularProvider"), Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("CellularNumber"), Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("CellularEmail"), SMSMessage)
            End If
          End If
        End If

        ' Email goes out only for automatic searches with NotifyEmail set. Its body is the
        ' per-listing StatusMessage, a summary line and any auto-buy outcome.
        If Globals.AutomaticSearch Then
          If Databases.JustDealsDataset.Tables("Searches").Rows(i).Item("NotifyEmail") = True Then
            StatusMessage = StatusMessage & "<br>" & TotalResults.ToString & " new auction" & S(TotalResults) & " " & WasWere(TotalResults) & " found."
            EmailSubject = "JustDeals has found new auctions under " & Chr(34) & Name & Chr(34)
            If AutoBid Then
              If AutoBidWon Then
                EmailSubject = "JustDeals has found new auctions under " & Chr(34) & Name & Chr(34) & ", Auto-Bid successful."
                StatusMessage = StatusMessage & "<br>An automatic bid has won auction #" & Databases.JustDealsDataset.Tables("Results").Rows(j).Item("ItemNumber") & " " & Chr(34) & Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Title") & Chr(34)
              Else
                EmailSubject = "JustDeals has found new auctions under " & Chr(34) & Name & Chr(34) & ", Auto-Bid failed."
                StatusMessage = StatusMessage & "<br>An automatic bid has failed on auction #" & Databases.JustDealsDataset.Tables("Results").Rows(j).Item("ItemNumber") & " " & Chr(34) & Databases.JustDealsDataset.Tables("Results").Rows(j).Item("Title") & Chr(34)
              End If
            End If
            SendMail(Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("EmailAddress"), EmailSubject, StatusMessage)
          End If
        End If
        fMain.lstLog.Refresh()
      End If
    End If

    ' Overwrites the status line started at the top of the search with "ok".
    Log.StatusLog("ok", cLog.colorNormal, LogPosition)

    ' Has to come after the page loop, because it reads the seen-item list filled above to age out
    ' this search's rows.
    RemoveClosedAuctions(Key)

    ' Saves again so the deletions and counter changes made by RemoveClosedAuctions are kept.
    SaveDatabase()

    Searching = False

    fMain.Cursor = Cursors.Arrow
    fMain.mnuSearchesSearch.Enabled = True
    fMain.ToolStripButtonResults.Enabled = True
    fMain.ToolStripButtonSearchAll.Enabled = True
    fMain.appIcon.Icon = fMain.Icon
    SetBusy(False)
    ' The new-results timer is started only when rows were added.
    If TotalResults > 0 Then fMain.tmrNewResults.Enabled = True

  End Sub

  ''' <summary>
  ''' Returns the Key of this search's Results row with the lowest Val(Price) + Val(Shipping), or ""
  ''' when the search has no rows. A running total of 0 counts as not yet set, so a row totalling 0
  ''' is replaced by the next row: totals 0, 8 and 6 return the row with 6.
  ''' </summary>
  Private Function CheapestAuction(ByVal Key As String) As String
    Dim i As Int32
    Dim CheapestPrice As Double
    Dim Cheapest As String = ""
    For i = 0 To Databases.JustDealsDataset.Tables("Results").Rows.Count - 1
      If Databases.JustDealsDataset.Tables("Results").Rows(i).Item("SearchKey") = Key Then
        If CheapestPrice = 0 Then
          CheapestPrice = Val(Databases.JustDealsDataset.Tables("Results").Rows(i).Item("Price")) + Val(Databases.JustDealsDataset.Tables("Results").Rows(i).Item("Shipping"))
          Cheapest = Databases.JustDealsDataset.Tables("Results").Rows(i).Item("Key")
        Else
          If Val(Databases.JustDealsDataset.Tables("Results").Rows(i).Item("Price")) + Val(Databases.JustDealsDataset.Tables("Results").Rows(i).Item("Shipping")) < CheapestPrice Then
            CheapestPrice = Val(Databases.JustDealsDataset.Tables("Results").Rows(i).Item("Price")) + Val(Databases.JustDealsDataset.Tables("Results").Rows(i).Item("Shipping"))
            Cheapest = Databases.JustDealsDataset.Tables("Results").Rows(i).Item("Key")
          End If
        End If
      End If
    Next
    Return Cheapest
  End Function

  ''' <summary>
  ''' Adds one search per non-empty line of a chosen text file through AddSearch's import path, so
  ''' no form opens, then reloads the grid once. Cancelling the dialog leaves FileName empty and
  ''' returns before any change. The Finally block closes the reader even if an add fails.
  ''' </summary>
  Public Sub ImportKeywords()
    Dim fd As New OpenFileDialog
    Dim txtFile As StreamReader
    Dim Textline As String
    fd.CheckFileExists = True
    fd.Filter = "Text Files (*.txt)|*.txt|All Files (*.*)|*.*"
    fd.ShowDialog()
    If fd.FileName = "" Then Exit Sub
    fMain.Cursor = Cursors.WaitCursor
    txtFile = File.OpenText(fd.FileName)
    Try
      ' Peek returns -1 at the end of the file.
      Do While txtFile.Peek() > -1
        Textline = txtFile.ReadLine()
        If Not Textline = "" Then AddSearch(Textline)
        ' DoEvents keeps the window responsive while many lines are added.
        Application.DoEvents()
      Loop
    Finally
      txtFile.Close()
    End Try
    LoadGrid()
    fMain.Cursor = Cursors.Default
  End Sub

  Public Sub AddSavedSearches()

    'Go to favorite searches and get all the saved searches

    Dim i As Int32
    Dim LogPosition As Int32
    Dim k As Int32
    Dim NewKey As String
    Dim Position As Int32
    Dim EndPosition As Int32

    Dim dr As DataRow
    Dim NewSearch As Int32
    Dim NewItem As ListViewItem
    Dim j As Int32

    Dim HTML As String
    Dim SearchName As String
    Dim UserName As String

    ' With no accounts there is nothing to fetch. While the busy flag is set, the call returns
    ' without waiting.
    If Databases.JustDealsDataset.Tables("Users").Rows.Count = 0 Then Exit Sub

    If BusyFlag Then Exit Sub
    SetBusy(True)

    fMain.Cursor = Cursors.WaitCursor
    fMain.ToolStripButtonSearch.Enabled = False
    fMain.SearchToolStripMenuItem1.Enabled = False
    fMain.mnuSearchesSearch.Enabled = False
    fMain.ToolStripButtonSearchAll.Enabled = False
    Log.BlankLine()
    LogPosition = Log.StatusLog("Retrieving favorite searches from eBay... ", cLog.colorNormal, -1)
    ' Each account is signed in, and its favorite searches page is fetched under that account's
    ' session.
    For i = 0 To Databases.JustDealsDataset.Tables("Users").Rows.Count - 1
      UserName = Databases.JustDealsDataset.Tables("Users").Rows(i).Item("UserID")
      Ebay.SignIn(UserName, False)
      HTML = OpenURL("http://my.ebay.com/ws/eBayISAPI.dll?MyeBay&LogUID=" & UserName & "&CurrentPage=MyeBayFavoriteSearches", UserName)
      Position = 1
      Do
        ' Each saved search name is the link text after a set_link marker, from the next
        ' quote-bracket to </a>. The next pass searches on from that quote-bracket, so it finds
        ' the following marker.
        Position = InStr(Position, HTML, "set_link"">")
        If Position > 0 Then
          Position = InStr(Position + 10, HTML, """>")
          If Position > 0 Then
            EndPosition = InStr(Position, HTML, "</a>")
            If EndPosition > 0 Then
              SearchName = Mid(HTML, Position + 2, EndPosition - Position - 2)
              ' A name already present as a Keyword in Searches is not added again, so repeated
              ' runs add only new favorites.
              If SeekRecord("Searches", "Keyword", SearchName) = -1 Then
                dr = Databases.JustDealsDataset.Tables("Searches").NewRow()
                dr.Item("Keyword") = SearchName
                dr.Item("DisplayName") = SearchName
                dr.Item("UsePriceRange") = False
                dr.Item("UpperLimit") = ""
                dr.Item("LowerLimit") = ""
                dr.Item("UseAutoBid") = False
                dr.Item("ReBid") = False
                dr.Item("Category") = ""
                ' Unlike AddSearch, Location is fixed at "0" instead of the default location
                ' setting.
                dr.Item("Location") = "0"
                dr.Item("DescriptionSearch") = False
                dr.Item("BiddingAccount") = ""
                dr.Item("BySeller") = False
                dr.Item("Seller") = ""
                dr.Item("ExcludeSellers") = False
                dr.Item("ExcludedSellerNames") = ""
                dr.Item("IncludeNormalAuctions") = False
                dr.Item("PayPal") = False
                dr.Item("Enabled") = True
                dr.Item("NotifySound") = Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("DefaultNotifySound")
                dr.Item("NotifyEmail") = Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("DefaultNotifyEmail")
                dr.Item("NotifySMS") = Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("DefaultNotifySMS")
                dr.Item("LowestPrice") = ""
                dr.Item("NewResults") = ""
                dr.Item("TotalResults") = ""
                NewKey = GenerateKey()
                dr.Item("Key") = NewKey
                dr.Item("Tab") = GUI.SelectedTab
                Databases.JustDealsDataset.Tables("Searches").Rows.Add(dr)
                ' A list item with one blank subitem per extra column is added first so
                ' DrawGridLine has cells to fill. The new row's index is then looked up by its
                ' key.
                NewItem = fMain.lstSearches.Items.Add("")
                For k = 1 To Databases.JustDealsDataset.Tables("SearchColumns").Rows.Count - 1
                  NewItem.SubItems.Add("")
                Next
                j = SeekRecord("Searches", "Key", NewKey)
                DrawGridLine(NewItem.Index, j)
                Log.StatusLog("Adding keyword """ & SearchName & """ ... ok", cLog.colorNormal, -1)
                NewSearch = NewSearch + 1
              End If
            End If
          End If
        End If
      Loop Until Position = 0
    Next
    ' The opening status line is set to "ok" before the count of new keywords is logged.
    Log.StatusLog("ok", cLog.colorNormal, LogPosition)
    If NewSearch = 0 Then
      Log.StatusLog("No new keywords since last check.", cLog.colorInformation, -1)
    Else
      Log.StatusLog(NewSearch.ToString & " new keyword" & S(NewSearch) & " " & WasWere(NewSearch) & " found.", cLog.colorInformation, -1)
    End If
    fMain.Cursor = Cursors.Arrow
    fMain.ToolStripButtonSearch.Enabled = True
    fMain.SearchToolStripMenuItem1.Enabled = True
    fMain.mnuSearchesSearch.Enabled = True
    fMain.ToolStripButtonSearchAll.Enabled = True
    fMain.appIcon.Icon = fMain.Icon
    SetBusy(False)
  End Sub

  ''' <summary>
  ''' Deletes Results rows whose close date has passed, then, for the given search Key, ages out
  ''' rows that Search did not see in its last run. Without a Key, or while no seen-item list is
  ''' pending, only the date pass runs.
  ''' </summary>
  Public Sub RemoveClosedAuctions(Optional ByVal Key As String = "")
    Dim i As Int32
    Dim KeepResult As Boolean
    Dim j As Int32
    Dim s As Int32

    If Databases.JustDealsDataset.Tables("Results").Rows.Count = 0 Then Exit Sub

    'Delete expired auctions
    Try
      ' Walks backward so deletions do not shift indexes still to be visited. DateDiff by day
      ' compares calendar days, so a row that closed yesterday at 23:59 gives -1 and is deleted,
      ' while one that closed earlier today gives 0 and stays. Any exception ends the pass
      ' silently.
      For i = Databases.JustDealsDataset.Tables("Results").Rows.Count - 1 To 0 Step -1
        If DateDiff(DateInterval.Day, Now, CDate(Databases.JustDealsDataset.Tables("Results").Rows(i).Item("Closes"))) < 0 Then
          Databases.JustDealsDataset.Tables("Results").Rows(i).Delete()
        End If
      Next
    Catch
    End Try

    If Not Key = "" Then
      ' Runs only after a Search has filled the list. Otherwise the count is -1.
      If AuctionsFromLastSearchCount > -1 Then
        For i = Databases.JustDealsDataset.Tables("Results").Rows.Count - 1 To 0 Step -1
          If Databases.JustDealsDataset.Tables("Results").Rows(i).Item("SearchKey") = Key Then
            KeepResult = False
            ' KeepResult ends up True when the row was seen in this run or is still tolerated.
            ' The counter is reset to 0 whenever the item is seen, so a row is deleted only on its
            ' third run in a row without appearing. For example, missing counts 1 and 2 keep the
            ' row, and 3 deletes it.
            For j = 0 To AuctionsFromLastSearchCount
              If AuctionsFromLastSearch(j) = Databases.JustDealsDataset.Tables("Results").Rows(i).Item("ItemNumber") Then KeepResult = True : Exit For
            Next
            If KeepResult = False Then
              Databases.JustDealsDataset.Tables("Results").Rows(i).Item("MissingFromResults") = Databases.JustDealsDataset.Tables("Results").Rows(i).Item("MissingFromResults") + 1
              If Databases.JustDealsDataset.Tables("Results").Rows(i).Item("MissingFromResults") < 3 Then KeepResult = True
            End If
            If KeepResult = False Then
              ' Before the row is deleted, the owning search's TotalResults drops by one,
              ' NewResults drops by one if above zero, and its grid line is redrawn.
              If fMain.lstSearches.Items.Count > 0 Then
                For j = 0 To fMain.lstSearches.Items.Count - 1
                  If fMain.lstSearches.Items(j).Tag = Databases.JustDealsDataset.Tables("Results").Rows(i).Item("SearchKey") Then
                    s = SeekRecord("Searches", "Key", fMain.lstSearches.Items.Item(j).Tag)
                    Databases.JustDealsDataset.Tables("Searches").Rows(s).Item("TotalResults") = Val(Databases.JustDealsDataset.Tables("Searches").Rows(s).Item("TotalResults")) - 1
                    If Val(Databases.JustDealsDataset.Tables("Searches").Rows(s).Item("NewResults")) > 0 Then
                      Databases.JustDealsDataset.Tables("Searches").Rows(s).Item("NewResults") = Val(Databases.JustDealsDataset.Tables("Searches").Rows(s).Item("NewResults")) - 1
                    End If
                    DrawGridLine(j, s)
                    Exit For
                  End If
                Next
              End If
              Databases.JustDealsDataset.Tables("Results").Rows(i).Delete()
            End If
          End If
        Next
        ' Resets the list so a later call does not age rows against an earlier run.
        AuctionsFromLastSearchCount = -1
      End If
    End If

  End Sub

  ''' <summary>
  ''' Turns relative remaining-time text into an absolute close-time string. Each space-separated
  ''' token is a number followed by a unit letter d, h or m, and its amount is added to the current
  ''' time; other tokens are ignored. For example, "2d 5h" read at 10:00 gives two days later at
  ''' 03:00 pm, formatted as "MMM-dd-yy hh:mm" plus a lower-case am or pm. Empty or Nothing text
  ''' logs a warning and returns "", which Search treats as a failure.
  ''' </summary>
  Private Function DateFromText(ByVal text As String) As String
    Dim i As Int32
    Dim h As Int32
    Dim d As Date = Now()
    If text = "" Or text Is Nothing Then
      Log.StatusLog("Error extracting auction date.", cLog.colorWarning, -1)
      Return ""
    Else
      Dim vals() As String = Split(text, " ")
      Dim tempstr As String
      For i = 0 To UBound(vals)
        ' h is the token without its last character, so "12h" gives 12 and "5m" gives 5.
        h = Val(Left(vals(i), vals(i).Length - 1))
        tempstr = Right(vals(i), 1)
        If tempstr = "d" Then
          d = d.AddDays(h)
        ElseIf tempstr = "h" Then
          d = d.AddHours(h)
        ElseIf tempstr = "m" Then
          d = d.AddMinutes(h)
        End If
      Next
      Dim s As String = Format(d, "MMM-dd-yy hh:mm tt")
      ' The last two characters hold the AM/PM designator, which is replaced with a lower-case am
      ' or pm.
      If s.Substring(Len(s) - 2) = "AM" Then
        s = Mid(s, 1, Len(s) - 2) & "am"
      Else
        s = Mid(s, 1, Len(s) - 2) & "pm"
      End If
      Return s
    End If
  End Function

End Module
