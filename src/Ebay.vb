Option Explicit On

Imports System.Web
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Signs accounts into eBay, reads eBay item pages and buys items through Buy It Now, all by
''' fetching pages with OpenURL under a given account and searching the returned HTML for fixed text
''' markers. Account and settings rows come from a shared dataset, and results are reported through
''' the status log, with the page saved as a debug file whenever a marker is not found. SignIn
''' clears the account's stored cookie files before signing in and then calls AdultSignIn.
''' RetrieveEbayAuction may call SignIn and then fetch the same page again. Prices go through
''' CleanPrice or ConvertPrice, and page times are moved to local time with TimeZoneOffset.
''' </summary>
Module Ebay

    ''' <summary>
    ''' When True, TimeZoneOffset treats eBay page times as UTC-7; otherwise it treats them as
    ''' UTC-8.
    ''' </summary>
    Public eBayDaylightSavingsTime As Boolean

    ''' <summary>
    ''' Returns the number of hours to add to an eBay page time to get local time. It takes the
    ''' local UTC offset and subtracts eBay's offset. For example, with a local offset of -5 and the
    ''' flag False, the result is -5 - (-8) = 3.
    ''' </summary>
    Public Function TimeZoneOffset() As Single

        Dim value As Single

        ' Only the whole-hours part of the offset is kept, so a +5:30 zone counts as 5.
        value = TimeZone.CurrentTimeZone.GetUtcOffset(Now).Hours
        If eBayDaylightSavingsTime = True Then value -= -7.0! Else value -= -8.0!

        Return value

    End Function
    ''' <summary>
    ''' Confirms adult access for an account that is already signed in. It returns True only when
    ''' the final page shows one of three confirmation phrases. It returns False without any request
    ''' when the region setting is not "United States" or the account's AdultLogin flag is off.
    ''' </summary>
    Public Function AdultSignIn(ByVal UserID As String, ByVal Password As String) As Boolean

        Dim HTML As String
        Dim Found As Boolean
        Dim LogPosition As Integer
        Dim UserRow As Integer
        Dim FileName As String

        If Not Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("RegionName") = "United States" Then Exit Function

        ' SeekRecord gives the row index of the matching user; the AdultLogin column on that row
        ' decides whether verification is tried at all.
        UserRow = Databases.SeekRecord("Users", "UserID", UserID)
        If Databases.JustDealsDataset.Tables("Users").Rows(UserRow).Item("AdultLogin") = False Then Exit Function

        ' The first request opens the verification page and its HTML is discarded; only the page
        ' returned by the submit request below is checked.
        HTML = OpenURL("http://signin.ebay.com/ws/eBayISAPI.dll?AdultSignIn&t=1&", UserID)
        HTML = OpenURL("https://signin.ebay.com/ws/eBayISAPI.dll?MfcISAPICommand=AdultSignIn&ru=&Submit=Submit", UserID)
        ' StatusLog returns a position, and that position is passed back later so that "ok." or
        ' "failed." is written onto this same status entry.
        LogPosition = Globals.Log.StatusLog("Verifying as an adult account... ", LogType.Normal, -1)

        ' Any one of these three phrases counts as success, since the checks are ORed together
        ' through Found.
        If InStr(1, HTML, ">Information Verified<") > 0 Then Found = True
        If InStr(1, HTML, ">Terms of Use accepted<") > 0 Then Found = True
        If InStr(1, HTML, "Thank you! You may now view these pages") > 0 Then Found = True

        If Found = False Then

            FileName = Utilities.SaveHTMLDebugFile("AdultSignIn", HTML)
            Globals.Log.StatusLog("failed.", LogType.Warning, LogPosition)
            Globals.Log.StatusLog("eBay did not recognize your account as verified to access the mature audiences section.", LogType.Warning, -1)
            Globals.Log.StatusLog("The reason has been saved at Logs\" & FileName, LogType.Warning, -1)
            Globals.Log.BlankLine()
            Return False

        Else

            Globals.Log.StatusLog("ok.", LogType.Normal, LogPosition)
            Return True

        End If

    End Function
    ''' <summary>
    ''' Signs the account into eBay and returns True when the page reached after login shows any
    ''' known signed-in marker. On failure it logs the reason and saves the page. Unless Quiet is
    ''' True, it also shows an alert; Quiet only controls that alert and not the log.
    ''' </summary>
    Public Function SignIn(ByVal UserID As String, Optional ByVal Quiet As Boolean = False) As Boolean

        Dim HTML As String
        Dim Found As Boolean
        Dim LogPosition As Integer
        Dim UserRow As Integer
        Dim FileName As String
        Dim password As String
        Dim EncryptedPassword As String
        Dim Files() As String
        Dim File As String

        ' Deletes every file in this account's Cookies folder so that the login starts with no
        ' earlier session.
        If Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "Cookies\" & MakeSafeFilename(UserID)) = True Then
            Files = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory & "Cookies\" & MakeSafeFilename(UserID), "*.*")
            For Each File In Files
                System.IO.File.Delete(File)
            Next
        End If

        LogPosition = Globals.Log.StatusLog("Signing """ & UserID & """ into eBay... ", LogType.Normal, -1)

        UserRow = Databases.SeekRecord("Users", "UserID", UserID)
        ' The stored password is decrypted only when the user row exists; otherwise password keeps
        ' its default value.
        If UserRow > -1 Then
            EncryptedPassword = CStr(Databases.JustDealsDataset.Tables("Users").Rows(UserRow).Item("Password"))
            password = Globals.Cipher.Decrypt(EncryptedPassword)
        End If

        ' The password goes into a query string, so characters such as & or + must be encoded:
        ' "a&b" becomes "a%26b".
        password = HttpUtility.UrlEncode(password)
        ' The first request loads the sign-in page and its HTML is replaced by the result of the
        ' credential request on the next line.
        HTML = OpenURL("https://signin.ebay.com/ws2/eBayISAPI.dll?SignIn&favoritenav=&sid=&ruproduct=&pp=&co_partnerId=2&ru=&i1=&ruparams=&pageType=&pa2=&bshowgif=&pa1=&pUserId=&errmsg=&UsingSSL=&runame=&siteid=0", UserID)
        HTML = OpenURL("https://signin.ebay.com/ws/eBayISAPI.dll?MfcISAPICommand=SignInWelcome&siteid=0&co_partnerId=2&UsingSSL=1&userid=" & UserID & "&pass=" & password & "&keepMeSignInOption=1&pageType=-1&i1=-1", UserID)

        If InStr(1, HTML, "Welcome to eBay,") > 0 Then Found = True
        If InStr(1, HTML, "<title>My eBay") > 0 Then Found = True
        If InStr(1, HTML, "<title>Dispute Console") > 0 Then Found = True
        If InStr(1, HTML, "My eBay Selling Manager") > 0 Then Found = True
        ' "If you are seeing this page" counts as signed in only when the page does not also ask
        ' the user to register first.
        If InStr(1, HTML, ">If you want to sign in, you'll need to register first.<") = 0 And InStr(1, HTML, "If you are seeing this page") > 0 Then Found = True
        ' The weak-password warning still means the credentials were accepted, so it counts as
        ' success and is handled in the success branch.
        If InStr(1, HTML, "The password you are using can be easily guessed by others") > 0 Then Found = True

        If Found = False Then

            FileName = Utilities.SaveHTMLDebugFile("SignIn", HTML)
            Globals.Log.StatusLog("failed.", LogType.Warning, LogPosition)
            ' A request for an image verification code is logged as a temporary block rather than
            ' as wrong account details.
            If InStr(1, HTML, "please enter the verification code hidden in the image.") > 0 Then

                Globals.Log.StatusLog("eBay has temporarily disabled software like AuctionMagic from accessing your account, this usually lasts for 24 hours.", LogType.Warning, -1)
                Globals.Log.StatusLog("They have a page regarding this at http://pages.ebay.com/help/newtoebay/verification-code.html", LogType.Warning, -1)
                Globals.Log.BlankLine()

            Else

                Globals.Log.StatusLog("eBay did not recognize your account information.", LogType.Warning, -1)
                Globals.Log.StatusLog("The reason has been saved at Logs\" & FileName, LogType.Warning, -1)
                Globals.Log.BlankLine()

            End If
            If Quiet = False Then Globals.Alerts.ShowAlert("There has been a problem signing into eBay.  Their reason has been saved at Logs\" & FileName & ".  You can send this to technical support to help diagnose it.", Globals.Alerts.alertYellow, 3500)
            Return False

        Else

            ' When the weak-password warning page was returned, an extra request is made to move
            ' past it.
            If InStr(1, HTML, "The password you are using can be easily guessed by others") > 0 Then HTML = OpenURL("https://signin.ebay.com/ws/eBayISAPI.dll?SignInWelcomePaint", "")

            Globals.Log.StatusLog("ok.", LogType.Normal, LogPosition)
            ' AdultSignIn is tried after every successful login; it returns at once unless the
            ' region and account settings allow it, and its result does not change this function's
            ' return value.
            AdultSignIn(UserID, password)
            Return True

        End If

    End Function
    ''' <summary>
    ''' Looks up the email address of a trading partner for an item from eBay's transaction page. A
    ''' value that already contains "@" is returned unchanged. On failure it logs a warning, saves
    ''' the page and returns Nothing.
    ''' </summary>
    Public Function ConvertUserID(ByVal UserID As String, ByVal ItemNumber As String) As String

        Dim HTML As String
        Dim Start As Integer
        Dim Finish As Integer
        Dim FileName As String
        Dim AccountUserID As String
        Dim EmailAddress As String

        If InStr(1, UserID, "@") > 0 Then Return UserID

        ' The first account in the Users table is the one whose view of the transaction is
        ' requested.
        AccountUserID = CStr(Databases.JustDealsDataset.Tables("Users").Rows(0).Item("UserID"))
        ' A UserID whose leading characters parse as a positive number, such as "123abc", uses the
        ' item-only URL; other IDs also pass the partner and own account IDs.
        If Val(UserID) > 0 Then
            HTML = OpenURL("http://feedback.ebay.com/ws/eBayISAPI.dll?GetAndShowTransactions&item=" & ItemNumber & "&nflw=1&page=1", "")
        Else
            HTML = OpenURL("http://feedback.ebay.com/ws1/eBayISAPI.dll?MfcISAPICommand=GetAndShowTransactions&otheruserid=" & UserID & "&useridfrom=" & AccountUserID & "&item=" & ItemNumber & "&nflw=1&page=1", "")
        End If

        ' The address is located relative to the first occurrence of the item number on the page.
        Start = InStr(1, HTML, ItemNumber)
        If Start > 0 Then

            ' For 12-character item numbers the nearest "mailto:" before the item number is taken;
            ' for other lengths the next one after it is taken. ToLower keeps the string length,
            ' so positions found in the lowered copy also index HTML.
            If Len(ItemNumber) = 12 Then
                Start = InStrRev(HTML.ToLower, "mailto:", Start)
            Else
                Start = InStr(Start, HTML.ToLower, "mailto:")
            End If

            If Start > 0 Then

                Finish = InStr(Start, HTML, """")
                If Finish > 0 Then
                    ' The 7 characters of "mailto:" are skipped and reading stops at the next
                    ' quote: with "mailto:" at 100 and the quote at 114, Mid(HTML, 107, 7) gives
                    ' the address.
                    EmailAddress = Mid(HTML, Start + 7, Finish - Start - 7)
                    Return EmailAddress
                End If

            End If

        End If

        FileName = Utilities.SaveHTMLDebugFile("ConvertUserID", HTML)
        Globals.Log.StatusLog("Converting " & UserID & " to email address... failed", LogType.Warning, -1)
        Globals.Log.StatusLog("The reason has been saved at Logs\" & FileName, LogType.Warning, -1)

    End Function
    ''' <summary>
    ''' Fetches and scrapes an item page into a structAuction. Each field is found by searching the
    ''' lowered copy for label text and then cutting the original HTML between delimiters. If
    ''' several page layouts match, later checks can overwrite earlier ones. Valid is True only when
    ''' the end of the function is reached. Early exits return Valid False, keeping whatever was
    ''' already set, including HTML.
    ''' </summary>
    Public Function RetrieveEbayAuction(ByVal ItemNumber As String) As structAuction

        Dim HTMLLower As String
        Dim Position As Integer
        Dim Position1 As Integer
        Dim Position2 As Integer
        Dim Field As String
        Dim StartDate As Date
        Dim EndDateTime As Date
        Dim HTML As String
        Dim UserID As String
        Dim UserRow As Integer
        Dim EbayFile As System.IO.StreamWriter
        Dim fs As FileStream
        Dim myExp As System.Exception
        Dim ctr As Integer
        Dim Count As Integer
        Dim SignedIn As Boolean

        ' A value with no leading number, such as "abc", gives Val 0 and is rejected before any
        ' request is made.
        If Val(ItemNumber) = 0 Then

            RetrieveEbayAuction.Valid = False
            Return RetrieveEbayAuction

        End If

        ' Pages are fetched with the first stored account's session; UserID stays empty when no
        ' accounts exist.
        If Databases.JustDealsDataset.Tables("Users").Rows.Count > 0 Then UserID = CStr(Databases.JustDealsDataset.Tables("Users").Rows(0).Item("UserID"))

' The adult-login branch below jumps back here after signing in, so the page is fetched again with
' the new session.
Retry:
        HTML = OpenURL("http://cgi.ebay.com/ws/eBayISAPI.dll?ViewItem&item=" & ItemNumber, UserID)
        ' A plain ASCII copy of the page is written to Auction.htm in the application folder, and
        ' any file error is ignored so scraping continues.
        Try
            fs = New FileStream(AppDomain.CurrentDomain.BaseDirectory & "Auction.htm", FileMode.Create, FileAccess.Write)
            EbayFile = New StreamWriter(fs)
            EbayFile.Write(ConvertToAscii(HTML))
            EbayFile.Close()
            fs.Close()
        Catch myExp
        End Try

        HTMLLower = HTML.ToLower
        ' HTML is stored before the validity checks, so the caller receives the page even when
        ' Valid is False.
        RetrieveEbayAuction.HTML = HTML

        If HTML = "" Then

            RetrieveEbayAuction.Valid = False
            Exit Function

        End If

        If InStr(1, HTMLLower, "<h2>invalid item</h2>") > 0 Then

            RetrieveEbayAuction.Valid = False
            Exit Function

        End If

        If InStr(1, HTMLLower, ">page not responding<") > 0 Then

            RetrieveEbayAuction.Valid = False
            Exit Function

        End If

        If InStr(1, HTMLLower, ">item unavailable -- seller currently away<") > 0 Then

            RetrieveEbayAuction.Valid = False
            Exit Function

        End If

        RetrieveEbayAuction.Adult = False
        If InStr(1, HTMLLower, "<b>adult login</b>") > 0 Then

            RetrieveEbayAuction.Adult = True

            ' The adult sign-in is tried at most once: if SignedIn is already True, or there is no
            ' account to use, the item is returned as invalid instead of looping.
            If UserID = "" Or SignedIn Then

                RetrieveEbayAuction.Valid = False
                Exit Function

            Else

                UserRow = Databases.SeekRecord("Users", "UserID", UserID)
                If UserRow > -1 Then
                    ' The user's AdultLogin flag is switched on so that the AdultSignIn call made
                    ' from SignIn actually verifies the account.
                    If Databases.JustDealsDataset.Tables("Users").Rows(UserRow).Item("AdultLogin") = False Then
                        Databases.JustDealsDataset.Tables("Users").Rows(UserRow).Item("AdultLogin") = True
                        Globals.Log.StatusLog("You have requested an auction in the mature audiences section, automatically enabling adult logins.", LogType.Normal, -1)
                    End If
                End If

                SignIn(UserID, False)
                SignedIn = True
                GoTo Retry

            End If

        End If

        ' Items listed under the mature audiences category are marked Adult even when the page was
        ' reached without an adult login prompt.
        If InStr(1, HTML, "Everything Else > Mature Audiences >") > 0 Then RetrieveEbayAuction.Adult = True

        RetrieveEbayAuction.ItemNumber = ItemNumber

        RetrieveEbayAuction.eBayMotors = False
        If InStr(1, HTMLLower, "motorslogo_170x35.gif") > 0 Then

            RetrieveEbayAuction.eBayMotors = True

        End If

        'Title
        '-----

        RetrieveEbayAuction.Title = ""

        ' The title is the text between the first ":" after <title> and " (item"; for
        ' "<title>eBay: Blue Vase (item 1...)" it gives "Blue Vase" after trimming.
        Position = InStr(1, HTMLLower, "<title>")
        If Position > 0 Then

            Position = InStr(Position, HTMLLower, ":")
            If Position > 0 Then

                Position1 = InStr(Position, HTMLLower, " (item")
                If Position1 > 0 Then

                    RetrieveEbayAuction.Title = Mid(HTML, Position + 1, Position1 - Position - 1)
                    RetrieveEbayAuction.Title = RetrieveEbayAuction.Title.Trim

                End If

            End If

        End If

        ' The title is HTML-decoded and then URL-decoded, and line breaks and tabs are removed.
        RetrieveEbayAuction.Title = HttpUtility.HtmlDecode(RetrieveEbayAuction.Title)
        RetrieveEbayAuction.Title = HttpUtility.UrlDecode(RetrieveEbayAuction.Title)
        RetrieveEbayAuction.Title = Replace(RetrieveEbayAuction.Title, vbCrLf, "")
        RetrieveEbayAuction.Title = Replace(RetrieveEbayAuction.Title, vbTab, "")

        'End-of-auction time

        Field = ""

        ' " (Ends " is 7 characters long, so the field starts right after it and runs to the next
        ' ")".
        Position = InStr(1, HTML, " (Ends ")
        If Position > 0 Then

            Position1 = InStr(Position, HTML, ")")
            If Position1 > 0 Then

                Field = Mid(HTML, Position + 7, Position1 - Position - 7)

            End If

        End If

        ' The " end time " layout is checked second, so when both layouts are present its value
        ' (10-character label) replaces the first one.
        Position = InStr(1, HTML, " end time ")
        If Position > 0 Then

            Position1 = InStr(Position, HTML, ")")
            If Position1 > 0 Then

                Field = Mid(HTML, Position + 10, Position1 - Position - 10)

            End If

        End If

        ' The text after the last space is dropped before CDate parses the rest, and then
        ' TimeZoneOffset hours are added. CDate raises an exception if the remaining text is not a
        ' date, and nothing here catches it.
        If Field <> "" Then

            Position = InStrRev(Field, " ")
            If Position > 0 Then

                Field = Left(Field, Position - 1)
                RetrieveEbayAuction.Closes = CDate(Field).AddHours(TimeZoneOffset())

            End If

        End If

        'Quantity

        RetrieveEbayAuction.Quantity = "1"

        ' Quantity defaults to "1" and is replaced by the first word of the table cell after the
        ' label, so "<td>5 available</td>" gives "5". If the cell has no space, the default stays.
        Position = InStr(1, HTMLLower, "quantity:" & vbCr)
        If Position > 0 Then

            Position = InStr(Position, HTMLLower, "<td>")
            If Position > 0 Then

                Position1 = InStr(Position, HTMLLower, "</td>")
                If Position1 > 0 Then

                    Field = Mid(HTML, Position + 4, Position1 - Position - 4)
                    Position = InStr(1, Field, " ")
                    If Position > 0 Then

                        RetrieveEbayAuction.Quantity = Left(Field, Position - 1)

                    End If

                End If

            End If

        Else

            ' This is the alternative layout, with the label in a span and the value in the next
            ' cell; the first word is taken in the same way.
            Position = InStr(1, HTMLLower, "quantity:</span>")
            If Position > 0 Then

                Position = InStr(Position, HTMLLower, """>")
                If Position > 0 Then

                    Position1 = InStr(Position, HTMLLower, "</td>")
                    If Position1 > 0 Then

                        Field = Mid(HTML, Position + 2, Position1 - Position - 2)
                        Position = InStr(1, Field, " ")
                        If Position > 0 Then

                            RetrieveEbayAuction.Quantity = Left(Field, Position - 1)

                        End If

                    End If

                End If

            End If

        End If

        'Seller Name
        '-----------

        RetrieveEbayAuction.Seller = ""

        ' The seller ID is read from the first "userid=" link after either seller heading, up to
        ' the next "&", and is then HTML- and URL-decoded.
        Position = InStr(1, HTMLLower, "<b>seller information</b>")
        If Position = 0 Then Position = InStr(1, HTMLLower, ">meet the seller</")
        If Position > 0 Then

            Position = InStr(Position, HTMLLower, "userid=")
            If Position > 0 Then

                Position1 = InStr(Position, HTMLLower, "&")
                If Position1 > 0 Then

                    Field = Mid(HTML, Position + 7, Position1 - Position - 7)
                    RetrieveEbayAuction.Seller = HttpUtility.HtmlDecode(Field)
                    RetrieveEbayAuction.Seller = HttpUtility.UrlDecode(RetrieveEbayAuction.Seller)

                End If

            End If

        End If

        'Seller Feedback
        '---------------

        RetrieveEbayAuction.Feedback = ""
        ' The search starts at the end of the seller link (at least position 1) and finds the link
        ' for this seller ID in the original-case HTML; the feedback value is the link text
        ' between ">" and the next "<".
        Position = InStr(Math.Max(Position1, 1), HTML, "userid=" & RetrieveEbayAuction.Seller)
        If Position > 0 Then

            Position = InStr(Position, HTML, """>")
            If Position > 0 Then
                Position1 = InStr(Position, HTML, "<")
                Field = Mid(HTML, Position + 2, Position1 - Position - 2)
                RetrieveEbayAuction.Feedback = Field
            End If

        End If

        'Minimum Bid
        '-----------

        RetrieveEbayAuction.MinimumBid = ""

        ' The minimum bid is the trimmed text between "(enter " and the next "<b>" after the
        ' maximum-bid label.
        Position = InStr(1, HTMLLower, ">your maximum bid:<")
        If Position > 0 Then

            Position = InStr(Position, HTMLLower, "(enter ")
            If Position > 0 Then

                Position1 = InStr(Position, HTMLLower, "<b>")
                If Position1 > 0 Then

                    Field = Mid(HTML, Position + 7, Position1 - Position - 7)
                    RetrieveEbayAuction.MinimumBid = Field.Trim

                End If

            End If

        End If

        'Buy it now price
        '----------------

        RetrieveEbayAuction.BuyItNowPrice = ""

        ' After the Buy It Now image, three price labels are tried in order, and the price is the
        ' bold text that follows the first one found.
        Position1 = InStr(1, HTMLLower, "alt=""buy it now""")
        If Position1 > 0 Then

            Position = InStr(Position1, HTMLLower, "> price:<")
            If Position = 0 Then Position = InStr(Position1, HTMLLower, vbTab & "price")
            If Position = 0 Then Position = InStr(Position1, HTMLLower, "price:")
            If Position > 0 Then

                Position = InStr(Position, HTMLLower, "<b>")
                If Position > 0 Then

                    Position1 = InStr(Position, HTMLLower, "</b>")
                    If Position1 > 0 Then

                        Field = Mid(HTML, Position + 3, Position1 - Position - 3)
                        RetrieveEbayAuction.BuyItNowPrice = Field.Trim

                    End If

                End If

            End If
        End If

        'Current Bid/Sold For
        '--------------------

        If RetrieveEbayAuction.BuyItNowPrice <> "" And Val(RetrieveEbayAuction.Quantity) > 1 Then

            ' Items with a Buy It Now price and a quantity above 1 get no current bid.
            RetrieveEbayAuction.CurrentBid = ""

        Else

            RetrieveEbayAuction.CurrentBid = ""

            ' The labels are tried in this order, and the first one found decides which bold value
            ' becomes the current bid.
            Position1 = InStr(1, HTMLLower, vbTab & "winning bid:")
            If Position1 = 0 Then Position1 = InStr(1, HTMLLower, ">winning bid:")
            If Position1 = 0 Then Position1 = InStr(1, HTMLLower, ">current bid:")
            If Position1 = 0 Then Position1 = InStr(1, HTMLLower, ">sold for:")
            If Position1 = 0 Then Position1 = InStr(1, HTMLLower, vbTab & "current bid:")
            If Position1 = 0 Then Position1 = InStr(1, HTMLLower, vbTab & "sold for:")
            If Position1 = 0 Then Position1 = InStr(1, HTMLLower, "nowrap>starting bid:</td>")
            If Position1 = 0 Then Position1 = InStr(1, HTMLLower, "titlepurchase"">starting bid:</span>")
            If Position1 > 0 Then

                Position = InStr(Position1, HTMLLower, "<b>")
                If Position > 0 Then

                    Position1 = InStr(Position, HTMLLower, "</b>")
                    If Position1 > 0 Then

                        Field = Mid(HTML, Position + 3, Position1 - Position - 3)
                        RetrieveEbayAuction.CurrentBid = Field

                    End If

                End If

            Else
                Position1 = InStr(1, HTMLLower, "titlepurchase"">starting bid:</span>")
                If Position1 > 0 Then
                End If

            End If

        End If

        'Number of bids
        '--------------

        RetrieveEbayAuction.NumberOfBids = ""

        ' Bid counts are not read when the page has a "purchases" link.
        If InStr(1, HTMLLower, ">purchases</a>") = 0 Then

            ' The count is the link text after the history label, up to its first space: ">7
            ' bids</a>" gives "7". The word "Bidders" in that spot is treated as no count.
            Position = InStr(1, HTMLLower, ">history:<")
            If Position = 0 Then Position = InStr(1, HTMLLower, vbTab & "history:")
            If Position > 0 Then

                Position = InStr(Position, HTMLLower, "item=")
                If Position > 0 Then

                    Position = InStr(Position, HTMLLower, ">")
                    If Position > 0 Then

                        Position1 = InStr(Position, HTMLLower, " ")
                        If Position1 > 0 Then

                            Field = Mid(HTML, Position + 1, Position1 - Position - 1)
                            If Field = "Bidders" Then Field = ""
                            RetrieveEbayAuction.NumberOfBids = Field

                        End If

                    End If

                End If

            End If

        End If

        'High bidder
        '-----------

        If Val(RetrieveEbayAuction.Quantity) > 1 Or InStr(1, HTMLLower, ">0 available") > 0 Or InStr(1, HTMLLower, ">1 available") Then

            ' "Dutch" is a marker value, used for items with quantity above 1 or with an
            ' "available" count of 0 or 1; it makes the bidder-list code below run.
            RetrieveEbayAuction.HighBidder = "Dutch"

        Else

            RetrieveEbayAuction.HighBidder = ""

            ' "Private" is another marker value, used when the high bidder's ID is hidden; it
            ' stops the label search below.
            If InStr(1, HTMLLower, ">user id kept private<") <> 0 Then

                RetrieveEbayAuction.HighBidder = "Private"

            End If

            If RetrieveEbayAuction.HighBidder = "" Then

                ' The winning-bidder, high-bidder and buyer labels are tried in order, and the
                ' first one found is used to locate the bidder's "userid=" link.
                Position = InStr(1, HTMLLower, vbTab & "winning bidder:")
                If Position = 0 Then Position = InStr(1, HTMLLower, ">winning bidder:")
                If Position = 0 Then Position = InStr(1, HTMLLower, ">high bidder:</td>")
                If Position = 0 Then Position = InStr(1, HTMLLower, "high bidder:" & vbCrLf)
                If Position = 0 Then Position = InStr(1, HTMLLower, ">high bidder:</span>")
                If Position = 0 Then Position = InStr(1, HTMLLower, ">buyer:</")
                If Position = 0 Then Position = InStr(1, HTMLLower, "buyer:</td>")
                If Position = 0 Then Position = InStr(1, HTMLLower, vbTab & "buyer:")
                If Position > 0 Then

                    Position = InStr(Position, HTMLLower, "userid=")
                    If Position > 0 Then

                        ' The ID ends at whichever comes first, "&" or a quote; when both are
                        ' found, the earlier position is used.
                        Position1 = InStr(Position, HTMLLower, "&")
                        Position2 = InStr(Position, HTMLLower, """")
                        If Position1 > Position2 Then Position1 = Position2
                        If Position1 > 0 Then

                            Field = Mid(HTML, Position + 7, Position1 - Position - 7)
                            RetrieveEbayAuction.HighBidder = Field.Trim
                            RetrieveEbayAuction.HighBidder = HttpUtility.HtmlDecode(RetrieveEbayAuction.HighBidder)
                            RetrieveEbayAuction.HighBidder = HttpUtility.UrlDecode(RetrieveEbayAuction.HighBidder)

                        End If

                    End If

                End If

            End If

        End If

        'Notes
        '-----

        RetrieveEbayAuction.Notes = ""

        'Start time
        '----------

        Position = InStr(1, HTMLLower, "start time:" & vbCr)
        ' Start time is cut like the end time: the cell text loses its last word, is parsed by
        ' CDate and then shifted by TimeZoneOffset.
        If Position > 0 Then

            Position = InStr(Position, HTMLLower, "<td>")
            If Position > 0 Then

                Position1 = InStr(Position, HTMLLower, "</td>")
                If Position1 > 0 Then

                    Field = Mid(HTML, Position + 4, Position1 - Position - 4)
                    Position = InStrRev(Field, " ")
                    If Position > 0 Then

                        RetrieveEbayAuction.StartDate = CDate(Left(Field, Position - 1))
                        RetrieveEbayAuction.StartDate = RetrieveEbayAuction.StartDate.AddHours(TimeZoneOffset())

                    End If

                End If

            End If

        End If

        ' The "starting time:" layout is checked second and overwrites the value from the layout
        ' above when both match.
        Position = InStr(1, HTMLLower, "starting time:<")
        If Position > 0 Then

            Position = InStr(Position, HTMLLower, "nowrap>")
            If Position > 0 Then

                Position1 = InStr(Position, HTMLLower, "</td>")
                If Position1 > 0 Then

                    Field = Mid(HTML, Position + 7, Position1 - Position - 7)
                    Position = InStrRev(Field, " ")
                    If Position > 0 Then

                        RetrieveEbayAuction.StartDate = CDate(Left(Field, Position - 1))
                        RetrieveEbayAuction.StartDate = RetrieveEbayAuction.StartDate.AddHours(TimeZoneOffset())

                    End If

                End If

            End If

        End If

        'Calculated duration, from start to end time
        RetrieveEbayAuction.Duration = ""
        ' Duration is the number of whole day boundaries between StartDate and Closes, stored as
        ' text.
        StartDate = RetrieveEbayAuction.StartDate
        EndDateTime = RetrieveEbayAuction.Closes
        RetrieveEbayAuction.Duration = CStr(DateDiff(DateInterval.Day, StartDate, EndDateTime))

        'Shipping Cost
        '-------------

        RetrieveEbayAuction.Shipping = ""
        ' CalculateShipping is set when the page offers a calculator instead of a fixed cost;
        ' Shipping is then left empty.
        RetrieveEbayAuction.CalculateShipping = False

        ' In this layout the cost is the cell text before " -", and it is kept only when
        ' ConvertPrice gives a value above zero, so free or non-numeric text leaves Shipping
        ' empty.
        Position = InStr(1, HTMLLower, "shipping costs:" & vbCr)
        If Position > 0 Then

            Position = InStr(Position, HTMLLower, "<td>")
            If Position > 0 Then

                Position1 = InStr(Position, HTMLLower, "</td>")
                If Position1 > 0 Then

                    Field = Mid(HTML, Position + 4, Position1 - Position - 4)
                    Position = InStr(1, Field, " -")
                    If Position > 0 Then

                        Field = Left(Field, Position - 1)
                        If Val(ConvertPrice(Field)) > 0 Then RetrieveEbayAuction.Shipping = Field.Trim

                    End If

                    If InStr(1, Field, ">Calculate shipping costs<") > 0 Then

                        RetrieveEbayAuction.CalculateShipping = True
                        RetrieveEbayAuction.Shipping = ""

                    End If

                End If

            End If

        Else

            ' In this layout the cost is the first bold text after the shipping label, with the
            ' same rule of keeping only values above zero.
            Position = InStr(1, HTMLLower, "titlepurchase"">shipping costs:</span></td>")
            If Position > 0 Then

                Position1 = InStr(Position, HTMLLower, "<b>")
                If Position1 > 0 Then

                    Position2 = InStr(Position, HTMLLower, "</b>")
                    If Position2 > 0 Then

                        Field = Mid(HTML, Position1 + 3, Position2 - Position1 - 3)
                        If Val(ConvertPrice(Field)) > 0 Then RetrieveEbayAuction.Shipping = Field.Trim
                        If InStr(1, Field, ">Calculate<") > 0 Then

                            RetrieveEbayAuction.CalculateShipping = True
                            RetrieveEbayAuction.Shipping = ""

                        End If

                    End If

                End If

            End If

        End If

        If RetrieveEbayAuction.Shipping Is Nothing Then RetrieveEbayAuction.Shipping = CStr(True)

        'Starting Bid
        '------------

        RetrieveEbayAuction.StartingBid = ""

        ' The starting bid is the text between a tab followed by "(" and "starting bid)": "\t(US
        ' $1.00 starting bid)" gives "US $1.00".
        Position1 = InStr(1, HTMLLower, "starting bid)</span></td>")
        If Position1 > 0 Then

            Position = InStrRev(HTMLLower, vbTab & "(", Position1)
            If Position > 0 Then

                Field = Mid(HTML, Position + 2, Position1 - Position - 2)
                RetrieveEbayAuction.StartingBid = Field.Trim

            End If

        Else

            ' In this layout the value is the text from the next `">` after the label up to the
            ' closing </td>.
            Position1 = InStr(1, HTMLLower, "starting bid:</span></td>")
            If Position1 > 0 Then

                Position1 = InStr(Position1, HTML, """>")
                If Position1 > 0 Then

                    Position2 = InStr(Position1, HTML, "</td>")
                    Field = Mid(HTML, Position1 + 2, Position2 - Position1 - 2)
                    RetrieveEbayAuction.StartingBid = Field.Trim

                End If

            End If

        End If

        ' When a tab-prefixed "starting bid:" label is present, the current bid value is copied as
        ' the starting bid.
        If InStr(1, HTMLLower, vbTab & "starting bid:") > 0 Then RetrieveEbayAuction.StartingBid = RetrieveEbayAuction.CurrentBid

        'Reserve
        '-------

        If InStr(1, HTMLLower, ">reserve met<") > 0 Then

            ' Reserve and ReserveMet are only set when a marker is present. If both markers
            ' appear, the "not met" check runs second and wins.
            RetrieveEbayAuction.Reserve = True
            RetrieveEbayAuction.ReserveMet = True

        End If

        If InStr(1, HTMLLower, ">reserve not met<") > 0 Then

            RetrieveEbayAuction.Reserve = True
            RetrieveEbayAuction.ReserveMet = False

        End If

        ' ImmediatePaymentRequired is True only when the page shows that phrase; otherwise it is
        ' False.
        If InStr(1, HTMLLower, ">immediate payment required<") > 0 Then

            RetrieveEbayAuction.ImmediatePaymentRequired = True

        Else

            RetrieveEbayAuction.ImmediatePaymentRequired = False

        End If

        'Dutch bidders
        '-------------

        RetrieveEbayAuction.DutchBidders = ""

        ' For multi-quantity items, bidder IDs are collected from the bid history page into a
        ' comma-separated list, and NumberOfBids becomes the number of IDs found.
        If RetrieveEbayAuction.HighBidder = "Dutch" Then

            RetrieveEbayAuction.NumberOfBids = ""

            ' When the seller is one of the stored accounts, the seller's own session opens the
            ' bids page that is shown to a signed-in seller.
            If IsMyAccount(RetrieveEbayAuction.Seller) Then

                UserID = RetrieveEbayAuction.Seller
                CheckCookies(UserID)
                HTML = OpenURL("http://offer.ebay.com/ws/eBayISAPI.dll?ViewBidsLogin&item=" & ItemNumber, UserID)

                HTMLLower = HTML.ToLower
                Position = InStr(1, HTMLLower, ">buyers history</td>")
                Count = 0
                If Position > 0 Then

                    Do

                        ' Each match of "viewfeedback&amp;userid=" (24 characters long) gives one
                        ' ID, read up to the next quote. The search restarts one character later,
                        ' and the loop ends when no more matches are found.
                        Position = InStr(Position + 1, HTMLLower, "viewfeedback&amp;userid=")
                        If Position > 0 Then

                            Position1 = InStr(Position, HTMLLower, """")
                            If Position1 > 0 Then

                                Field = Mid(HTML, Position + 24, Position1 - Position - 24)
                                Field = HttpUtility.HtmlDecode(Field)
                                Field = HttpUtility.UrlDecode(Field)
                                Count += 1
                                If RetrieveEbayAuction.DutchBidders = "" Then

                                    RetrieveEbayAuction.DutchBidders = Field

                                Else

                                    RetrieveEbayAuction.DutchBidders &= "," & Field

                                End If

                            End If

                        End If

                    Loop Until Position = 0
                    If Count > 0 Then

                        RetrieveEbayAuction.NumberOfBids = CStr(Count)

                    End If

                End If

            Else
                ' Otherwise the public bids page is tried with each stored account in turn,
                ' stopping at the first page that has a "user id" column heading.
                If Databases.JustDealsDataset.Tables("Users").Rows.Count > 0 Then
                    For ctr = 0 To Databases.JustDealsDataset.Tables("Users").Rows.Count - 1
                        UserID = CStr(Databases.JustDealsDataset.Tables("Users").Rows(ctr).Item("UserID"))
                        CheckCookies(UserID)
                        HTML = OpenURL("http://offer.ebay.com/ws/eBayISAPI.dll?ViewBids&item=" & ItemNumber, UserID)

                        HTMLLower = HTML.ToLower
                        Position = InStr(1, HTMLLower, "<b>user id</b>")
                        Count = 0
                        If Position > 0 Then

                            Do

                                ' Each pass moves past one feedback link and reads the next one,
                                ' so only every second link after the heading is collected.
                                Position = InStr(Position + 1, HTMLLower, "viewfeedback&amp;userid=")
                                If Position > 0 Then

                                    Position = InStr(Position + 1, HTMLLower, "viewfeedback&amp;userid=")
                                    If Position > 0 Then
                                        Position1 = InStr(Position, HTMLLower, """")
                                        If Position1 > 0 Then

                                            Field = Mid(HTML, Position + 24, Position1 - Position - 24)
                                            Field = HttpUtility.HtmlDecode(Field)
                                            Field = HttpUtility.UrlDecode(Field)
                                            Count += 1
                                            If RetrieveEbayAuction.DutchBidders = "" Then

                                                RetrieveEbayAuction.DutchBidders = Field

                                            Else

                                                RetrieveEbayAuction.DutchBidders &= "," & Field

                                            End If

                                        End If

                                    End If

                                End If

                            Loop Until Position = 0
                            If Count > 0 Then

                                RetrieveEbayAuction.NumberOfBids = CStr(Count)

                            End If
                            ' The loop stops after the first account whose page had the heading,
                            ' even when no IDs were collected.
                            Exit For

                        End If

                    Next ctr
                End If

            End If

            ' If nothing was collected and UserID (the seller, or the last account tried) is a
            ' stored account, the signed-in bids page is tried as a fallback.
            If RetrieveEbayAuction.DutchBidders = "" And IsMyAccount(UserID) Then

                CheckCookies(UserID)

                HTML = OpenURL("http://offer.ebay.com/ws/eBayISAPI.dll?ViewBidsLogin&item=" & ItemNumber, UserID)
                HTMLLower = HTML.ToLower
                Position = InStr(1, HTMLLower, ">buyers history</td>")
                Count = 0
                If Position > 0 Then

                    Do

                        Position = InStr(Position + 1, HTMLLower, "viewfeedback&amp;userid=")
                        If Position > 0 Then

                            Position1 = InStr(Position, HTMLLower, """")
                            If Position1 > 0 Then

                                Field = Mid(HTML, Position + 24, Position1 - Position - 24)
                                Field = HttpUtility.HtmlDecode(Field)
                                Field = HttpUtility.UrlDecode(Field)
                                Count += 1
                                If RetrieveEbayAuction.DutchBidders = "" Then

                                    RetrieveEbayAuction.DutchBidders = Field

                                Else

                                    RetrieveEbayAuction.DutchBidders &= "," & Field

                                End If

                            End If

                        End If

                    Loop Until Position = 0
                    If Count > 0 Then

                        RetrieveEbayAuction.NumberOfBids = CStr(Count)

                    End If

                End If

            End If

        End If
        ' Valid is set only here, after every field has been scraped.
        RetrieveEbayAuction.Valid = True

    End Function
    ''' <summary>
    ''' Turns displayed price text into a plain number string using the Windows currency separators
    ''' of the current user. Everything up to the first space is dropped, then a leading "$" is
    ''' removed. If there is no decimal separator, one is added with "00", and thousands separators
    ''' are removed. With "." and ",": "US $1,234" becomes "$1,234", then "1,234", then "1,234.00",
    ''' then "1234.00".
    ''' </summary>
    Public Function CleanPrice(ByVal Price As String) As String

        Dim Position As Integer
        Dim Key1 As RegistryKey
        Dim Key2 As RegistryKey
        Dim Separator As String

        CleanPrice = Trim(Price)
        Position = InStr(1, CleanPrice, " ")
        If Position > 0 Then CleanPrice = Trim(Mid(CleanPrice, Position + 1))
        If Left(CleanPrice, 1) = "$" Then CleanPrice = Mid(CleanPrice, 2)

        ' The decimal separator is read from the user's International settings in the registry, so
        ' the result follows the local format rather than a fixed one.
        Key1 = Registry.CurrentUser.OpenSubKey("Control Panel\International", True)
        Separator = CStr(Key1.GetValue("sMonDecimalSep"))
        Key1.Close()
        If InStr(1, CleanPrice, Separator) = 0 Then CleanPrice = CleanPrice & Separator & "00"

        ' The thousands separator is removed after the decimal check, so a price that has only
        ' thousands separators still gets a decimal part added.
        Key2 = Registry.CurrentUser.OpenSubKey("Control Panel\International", True)
        Separator = CStr(Key2.GetValue("sMonThousandSep"))
        Key2.Close()
        CleanPrice = Replace(CleanPrice, Separator, "")

        Return CleanPrice

    End Function
    ''' <summary>
    ''' Returns CleanPrice's result with any thousands separators removed.
    ''' </summary>
    Public Function ConvertPrice(ByVal Price As String) As String

        Dim Key As RegistryKey
        Dim ThousandSeparator As String

        ConvertPrice = CleanPrice(Trim(Price))

        Key = Registry.CurrentUser.OpenSubKey("Control Panel\International", True)
        ThousandSeparator = CStr(Key.GetValue("sMonThousandSep"))
        Key.Close()
        ConvertPrice = Replace(ConvertPrice, ThousandSeparator, "")

    End Function
    ''' <summary>
    ''' Buys one unit of a stored result through Buy It Now. It first gets a confirmation token from
    ''' eBay's confirm page, then submits the purchase with that token, and passes a buyer notice
    ''' page when one appears. It returns True only when the final page shows a purchase
    ''' confirmation, and returns False when the result key is not found.
    ''' </summary>
    Public Function UseBuyItNow(ByVal Key As String, Optional ByVal User As String = "") As Boolean

        Dim Row As Integer
        Dim Price As String
        Dim UserID As String
        Dim LogPosition As Integer
        Dim HTML As String
        Dim HTMLLower As String
        Dim Position As Integer
        Dim Position1 As Integer
        Dim Position2 As Integer
        Dim BidConfirm As String
        Dim FileName As String
        Dim ItemNumber As String
        Dim SearchRow As Integer
        Dim myStok As String
        Dim myFiredFilterID As String

        Row = Databases.SeekRecord("Results", "Key", Key)
        If Row = -1 Then Exit Function

        Price = CStr(Databases.JustDealsDataset.Tables("Results").Rows(Row).Item("Price"))
        ItemNumber = CStr(Databases.JustDealsDataset.Tables("Results").Rows(Row).Item("ItemNumber"))
        ' Without an explicit account, the bidding account set on the search that produced this
        ' result is used.
        If User = "" Then
            SearchRow = Databases.SeekRecord("Searches", "Key", CStr(Databases.JustDealsDataset.Tables("Results").Rows(Row).Item("SearchKey")))
            UserID = CStr(Databases.JustDealsDataset.Tables("Searches").Rows(SearchRow).Item("BiddingAccount"))
        Else
            UserID = User
        End If

        Globals.Log.BlankLine()
        ' A fresh sign-in is done before buying; its result is not checked, and the confirm-page
        ' token check below catches a failed session.
        SignIn(UserID, False)
        LogPosition = Globals.Log.StatusLog("Preparing to use Buy it Now on auction #" & ItemNumber & " """ & Databases.JustDealsDataset.Tables("Results").Rows(Row).Item("Title") & """... ", LogType.Normal, -1)

        HTML = OpenURL("http://offer.ebay.com/ws/eBayISAPI.dll?MfcISAPICommand=BinConfirm&fb=1&co_partnerid=&item=" & ItemNumber & "&quantity=1", UserID)
        HTMLLower = HTML.ToLower

        BidConfirm = ""
        ' The token can appear in three forms; each form that matches overwrites the one before,
        ' so the last match wins. Here it is the text inside <uiid> tags (6-character opening
        ' tag).
        Position = InStr(1, HTMLLower, "<uiid>")
        If Position > 0 Then

            Position1 = InStr(Position, HTMLLower, "</uiid>")
            If Position1 > 0 Then

                BidConfirm = Mid(HTML, Position + 6, Position1 - Position - 6)
                BidConfirm = BidConfirm.Trim

            End If

        End If

        'Main BidConfirm check
        '---------------------

        Position = InStr(1, HTMLLower, "name=""uiid""")
        ' In the second form an input named "uiid" is followed by value="..."; the offset 7 skips
        ' `value="`.
        If Position > 0 Then

            Position1 = InStr(Position, HTMLLower, "value=")
            If Position1 > 0 Then

                Position2 = InStr(Position1, HTMLLower, """>")
                If Position2 > 0 Then

                    BidConfirm = Mid(HTML, Position1 + 7, Position2 - Position1 - 7)
                    BidConfirm = BidConfirm.Trim

                End If

            End If

        End If

        ' In the third form the value attribute comes before `name="uiid">`, so the search for
        ' value= runs backward from the name.
        Position = InStr(1, HTMLLower, "name=""uiid"">")
        If Position > 0 Then

            Position1 = InStrRev(HTMLLower, "value=", Position)
            If Position1 > 0 Then

                Position2 = InStr(Position1 + 7, HTMLLower, """")
                If Position2 > 0 Then

                    BidConfirm = Mid(HTML, Position1 + 7, Position2 - Position1 - 7)
                    BidConfirm = BidConfirm.Trim

                End If

            End If

        End If

        'Check before giving up
        '----------------------

        If BidConfirm = "" Then

            ' Without a token the purchase cannot be submitted, so the confirm page is saved and
            ' False is returned.
            Globals.Log.StatusLog("failed.", LogType.Warning, LogPosition)
            FileName = Utilities.SaveHTMLDebugFile("UseBuyItNow", HTML)
            Globals.Log.StatusLog("eBay has reported that your bid isn't valid.", LogType.Warning, -1)
            Globals.Log.StatusLog("The reason has been saved at Logs\" & FileName, LogType.Warning, -1)
            Globals.Log.StatusLog("", LogType.Normal, -1)
            Return False

        End If

        Globals.Log.StatusLog("ok.", LogType.Normal, LogPosition)
        LogPosition = Globals.Log.StatusLog("Submitting Buy it Now bid for auction #" & ItemNumber & "... ", LogType.Normal, -1)

        ' The purchase is submitted with quantity 1 and the token taken from the confirm page.
        HTML = OpenURL("http://offer.ebay.com/ws/eBayISAPI.dll?MfcISAPICommand=BinConfirm&uiid=" & BidConfirm & "&item=" & ItemNumber & "&Quantity=1&javascriptenabled=0&mode=1", UserID)
        HTMLLower = HTML.ToLower

        ' A buyer notice page asks for confirmation; its hidden stok and firedFilterId values are
        ' read and sent back with the same request so the purchase goes ahead.
        If InStr(1, HTMLLower, ">attention buyer<") > 0 Then
            myStok = ""
            myFiredFilterID = ""
            ' Each hidden value is found by searching backward from the field name to the nearest
            ' value=" and reading up to the closing quote.
            Position = InStr(1, HTML, """firedFilterId""")
            If Position > 0 Then
                Position = InStrRev(HTML, "value=""", Position)
                If Position > 0 Then

                    Position1 = InStr(Position + 7, HTML, """")
                    If Position1 > 0 Then myFiredFilterID = Mid(HTML, Position + 7, Position1 - Position - 7)

                End If

            End If
            Position = InStr(1, HTML, """stok""")
            If Position > 0 Then
                Position = InStrRev(HTML, "value=""", Position)
                If Position > 0 Then

                    Position1 = InStr(Position + 7, HTML, """")
                    If Position1 > 0 Then myStok = Mid(HTML, Position + 7, Position1 - Position - 7)

                End If

            End If
            Globals.Log.StatusLog("Bypassing bid notice for auction #" & ItemNumber, LogType.Normal, -1)
            HTML = OpenURL("http://offer.ebay.com/ws/eBayISAPI.dll?MfcISAPICommand=BinConfirm&uiid=" & BidConfirm & "&item=" & ItemNumber & "&Quantity=1&javascriptenabled=0&mode=1&stok=" & myStok & "&firedFilterId=" & myFiredFilterID, UserID)
            HTMLLower = HTML.ToLower
        End If

        ' Any of these three phrases counts as a completed purchase; any other page is saved and
        ' treated as a failure.
        If InStr(1, HTMLLower, "you bought this item") > 0 Or InStr(1, HTMLLower, "you just bought this item") > 0 Or InStr(1, HTML, ">Thanks! Please pay for your item<") > 0 Then

            Globals.Log.StatusLog("ok.", LogType.Normal, LogPosition)
            Return True

        Else

            Globals.Log.StatusLog("failed.", LogType.Warning, LogPosition)
            FileName = Utilities.SaveHTMLDebugFile("UseBuyItNow", HTML)
            Globals.Log.StatusLog("eBay has reported that your bid isn't valid.", LogType.Warning, -1)
            Globals.Log.StatusLog("The reason has been saved at Logs\" & FileName, LogType.Warning, -1)
            Globals.Log.StatusLog("", LogType.Normal, -1)
            Return False

        End If

    End Function
    ''' <summary>
    ''' Holds the scraped fields of one item page. Prices, counts and IDs are kept as the text shown
    ''' on the page.
    ''' </summary>
    Public Structure structAuction

        ''' <summary>
        ''' Valid is True only when RetrieveEbayAuction reached the end of its scraping.
        ''' </summary>
        Dim Valid As Boolean
        Dim ItemNumber As String
        Dim Title As String
        ''' <summary>
        ''' Closes and StartDate have already been shifted to local time by TimeZoneOffset.
        ''' </summary>
        Dim Closes As Date
        Dim Seller As String
        Dim MinimumBid As String
        Dim NumberOfBids As String
        ''' <summary>
        ''' HighBidder is either a bidder ID or one of the marker values "Dutch" and "Private".
        ''' </summary>
        Dim HighBidder As String
        Dim Notes As String
        Dim StartDate As DateTime
        ''' <summary>
        ''' Duration is the number of whole days from StartDate to Closes, stored as text.
        ''' </summary>
        Dim Duration As String
        Dim Quantity As String
        Dim BuyItNowPrice As String
        Dim Shipping As String
        Dim CurrentBid As String
        Dim eBayMotors As Boolean
        ''' <summary>
        ''' DutchBidders is a comma-separated list of bidder IDs, filled only for multi-quantity
        ''' items.
        ''' </summary>
        Dim DutchBidders As String
        Dim StartingBid As String
        Dim Reserve As Boolean
        Dim ReserveMet As Boolean
        Dim Feedback As String
        ''' <summary>
        ''' HTML is the raw item page as fetched, kept even when Valid is False.
        ''' </summary>
        Dim HTML As String
        ''' <summary>
        ''' CalculateShipping is True when the page offered a shipping calculator instead of a fixed
        ''' cost.
        ''' </summary>
        Dim CalculateShipping As Boolean
        Dim Adult As Boolean
        Dim ImmediatePaymentRequired As Boolean

    End Structure
    ''' <summary>
    ''' Returns the lowest shipping charge that the shipping calculator shows for this item to the
    ''' stored ZIP code. It returns an empty string when no ZIP code is set or the page shows no
    ''' charges.
    ''' </summary>
    Public Function CalculateShipping(ByVal ItemNumber As String) As String

        Dim HTML As String
        Dim Start, Finish As Integer
        Dim CurrentShipping As String = ""
        Dim ThisShipping As String

        If Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("ZIPCode") = "" Then Return ""

        HTML = OpenURL("http://payments.ebay.com/ws/eBayISAPI.dll?EmitBuyerShippingCalculator&itemId=" & ItemNumber & "&transactionId=&destinationZipCode=" & Databases.JustDealsDataset.Tables("Settings").Rows(0).Item("ZIPCode") & "&intl=true", "")
        ' The whole page is HTML-decoded first, so the label can be searched with a plain "&".
        HTML = HttpUtility.HtmlDecode(HTML)

        ThisShipping = ""

        ' The loop goes through every "Shipping & Handling:" label and each search continues from
        ' the last "<b>" found. It ends when no further label (or bold tag) is found, which sets
        ' Start to 0.
        Start = 1
        Do

            Start = InStr(Start, HTML, "Shipping & Handling:")
            If Start > 0 Then

                Start = InStr(Start, HTML, "<b>")
                If Start > 0 Then

                    Finish = InStr(Start, HTML, "</b>")
                    If Finish > 0 Then

                        ThisShipping = Mid(HTML, Start + 3, Finish - Start - 3)
                        ThisShipping = CleanPrice(ThisShipping)
                        If CurrentShipping = "" Then

                            CurrentShipping = ThisShipping

                        Else

                            ' Charges are compared with Val on the cleaned strings, so "4.50"
                            ' beats "12.00" and the smallest charge is kept.
                            If Val(ThisShipping) < Val(CurrentShipping) Then CurrentShipping = ThisShipping

                        End If

                    End If

                End If

            End If

        Loop Until Start = 0

        ' The result is in CleanPrice form, such as "4.50".
        Return CurrentShipping

    End Function
    ''' <summary>
    ''' Encodes the text to ASCII and decodes it back; with ASCIIEncoding's default replacement, any
    ''' non-ASCII character comes back as "?".
    ''' </summary>
    Public Function ConvertToAscii(ByVal Text As String) As String

        Dim Buffer As Byte()
        Dim myEncoder As New System.Text.ASCIIEncoding

        Buffer = myEncoder.GetBytes(Text)

        Return myEncoder.GetString(Buffer)

    End Function
End Module
