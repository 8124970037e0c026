''' <summary>
''' Holds the program's single in-memory database and persists it as one XML file in the
''' application's base directory. OpenDatabase must run before any other member, because it creates
''' the shared dataset and defines every table's columns. If the file exists, its data is loaded
''' into that schema and CheckForNewFields fills values absent from older files. If it does not
''' exist, DefaultSettings seeds a starting state and SaveDatabase writes it out. SeekRecord and
''' DeleteRecord give callers a case-insensitive lookup and delete by table, field and value.
''' </summary>
Module Databases

    ''' <summary>
    ''' Shared by all callers and Nothing until OpenDatabase runs. Tables are always reached by
    ''' name, so renaming a table here breaks every lookup that uses the old name.
    ''' </summary>
    Public JustDealsDataset As DataSet


    Public Sub OpenDatabase()

        ' Each call builds a new dataset, so any rows held only in the previous instance are lost
        ' unless SaveDatabase ran first.
        JustDealsDataset = New DataSet("JustDeals")

        Dim ResultsTable As DataTable, SearchesTable As DataTable, ResultsColumnsTable As DataTable
        Dim SearchColumnsTable As DataTable, TabsTable As DataTable
        Dim SettingsTable As DataTable, UsersTable As DataTable


        ' No primary key, unique constraint or relation is declared on any table, so duplicate Key
        ' values are accepted. Nothing links a result's SearchKey to a search.
        ResultsTable = New DataTable("Results")
        JustDealsDataset.Tables.Add(ResultsTable)
        ResultsTable.Columns.Add("ItemNumber", GetType(String))
        ResultsTable.Columns.Add("Location", GetType(String))
        ResultsTable.Columns.Add("Title", GetType(String))
        ' Prices, shipping and close times are held as text, so any comparison or arithmetic on
        ' them has to parse the string first.
        ResultsTable.Columns.Add("Price", GetType(String))
        ResultsTable.Columns.Add("NotBINPrice", GetType(String))
        ResultsTable.Columns.Add("Shipping", GetType(String))
        ResultsTable.Columns.Add("Closes", GetType(String))
        ResultsTable.Columns.Add("BIN", GetType(Boolean))
        ResultsTable.Columns.Add("Currency", GetType(String))
        ResultsTable.Columns.Add("Seller", GetType(String))
        ResultsTable.Columns.Add("URL", GetType(String))
        ResultsTable.Columns.Add("Key", GetType(String))
        ResultsTable.Columns.Add("SearchKey", GetType(String))
        ResultsTable.Columns.Add("Shown", GetType(Boolean))
        ResultsTable.Columns.Add("Ignore", GetType(Boolean))
        ' Rows loaded from files written before this column existed get 0 from CheckForNewFields.
        ResultsTable.Columns.Add("MissingFromResults", GetType(Integer))


        ' Price limits are text columns like the result prices. DisplayName is filled from Keyword
        ' when an older file lacks it.
        SearchesTable = New DataTable("Searches")
        JustDealsDataset.Tables.Add(SearchesTable)
        SearchesTable.Columns.Add("DisplayName", GetType(String))
        SearchesTable.Columns.Add("Keyword", GetType(String))
        SearchesTable.Columns.Add("UsePriceRange", GetType(Boolean))
        SearchesTable.Columns.Add("UpperLimit", GetType(String))
        SearchesTable.Columns.Add("LowerLimit", GetType(String))
        SearchesTable.Columns.Add("UseAutoBid", GetType(Boolean))
        SearchesTable.Columns.Add("Category", GetType(String))
        SearchesTable.Columns.Add("Location", GetType(String))
        SearchesTable.Columns.Add("DescriptionSearch", GetType(Boolean))
        SearchesTable.Columns.Add("NotifySound", GetType(Boolean))
        SearchesTable.Columns.Add("NotifyEmail", GetType(Boolean))
        SearchesTable.Columns.Add("NotifySMS", GetType(Boolean))
        SearchesTable.Columns.Add("BiddingAccount", GetType(String))
        SearchesTable.Columns.Add("BySeller", GetType(Boolean))
        SearchesTable.Columns.Add("Seller", GetType(String))
        SearchesTable.Columns.Add("ExcludeSellers", GetType(Boolean))
        SearchesTable.Columns.Add("ExcludedSellerNames", GetType(String))
        SearchesTable.Columns.Add("IncludeNormalAuctions", GetType(Boolean))
        SearchesTable.Columns.Add("PayPal", GetType(Boolean))
        SearchesTable.Columns.Add("Enabled", GetType(Boolean))
        SearchesTable.Columns.Add("ReBid", GetType(Boolean))
        SearchesTable.Columns.Add("LowestPrice", GetType(String))
        SearchesTable.Columns.Add("NewResults", GetType(String))
        SearchesTable.Columns.Add("TotalResults", GetType(String))
        SearchesTable.Columns.Add("Key", GetType(String))
        SearchesTable.Columns.Add("Tab", GetType(String))

        ' Holds one row per grid column with its width as text. CheckForNewFields reads some rows
        ' by position, so row order carries meaning.
        SearchColumnsTable = New DataTable("SearchColumns")
        JustDealsDataset.Tables.Add(SearchColumnsTable)
        SearchColumnsTable.Columns.Add("Name", GetType(String))
        SearchColumnsTable.Columns.Add("Width", GetType(String))

        ' Only columns flagged as shown at start are seeded here. CheckForNewFields expects at
        ' least three rows, because it indexes rows 0 to 2 directly.
        ResultsColumnsTable = New DataTable("ResultColumns")
        JustDealsDataset.Tables.Add(ResultsColumnsTable)
        ResultsColumnsTable.Columns.Add("Name", GetType(String))
        ResultsColumnsTable.Columns.Add("Width", GetType(String))


        TabsTable = New DataTable("Tabs")
        JustDealsDataset.Tables.Add(TabsTable)
        TabsTable.Columns.Add("Name", GetType(String))

        ' Rows that predate AdultLogin are given False when loaded.
        UsersTable = New DataTable("Users")
        JustDealsDataset.Tables.Add(UsersTable)
        UsersTable.Columns.Add("UserID", GetType(String))
        UsersTable.Columns.Add("Password", GetType(String))
        UsersTable.Columns.Add("Cookies", GetType(String))
        UsersTable.Columns.Add("AdultLogin", GetType(Boolean))

        ' Used as a single-row table: every reader in this module goes through Rows(0), so the
        ' file must contain one Settings row.
        SettingsTable = New DataTable("Settings")
        JustDealsDataset.Tables.Add(SettingsTable)
        SettingsTable.Columns.Add("ShowSplashScreen", GetType(Boolean))
        SettingsTable.Columns.Add("HideOldResults", GetType(Boolean))
        SettingsTable.Columns.Add("UseSearchGrabber", GetType(Boolean))
        SettingsTable.Columns.Add("BlinkingTrayIcon", GetType(Boolean))
        SettingsTable.Columns.Add("AnimateTrayIcon", GetType(Boolean))
        SettingsTable.Columns.Add("ExcludeMyAuctions", GetType(Boolean))
        SettingsTable.Columns.Add("DownloadThumbnails", GetType(Boolean))
        SettingsTable.Columns.Add("CheckForMinimumFeedbackRating", GetType(Boolean))
        SettingsTable.Columns.Add("MinimumFeedbackRating", GetType(String))
        SettingsTable.Columns.Add("CheckForMinimumFeedbackPercentage", GetType(Boolean))
        SettingsTable.Columns.Add("MinimumFeedbackPercentage", GetType(String))
        SettingsTable.Columns.Add("TimeBetweenChecks", GetType(String))
        SettingsTable.Columns.Add("CheckForUpdates", GetType(Boolean))
        SettingsTable.Columns.Add("CheckForNews", GetType(Boolean))
        SettingsTable.Columns.Add("UseDesktopAlerts", GetType(Boolean))
        SettingsTable.Columns.Add("DisplayName", GetType(String))
        SettingsTable.Columns.Add("EmailAddress", GetType(String))
        SettingsTable.Columns.Add("MailServer", GetType(String))
        SettingsTable.Columns.Add("MailServerPort", GetType(String))
        SettingsTable.Columns.Add("EmailUsername", GetType(String))
        SettingsTable.Columns.Add("EmailPassword", GetType(String))
        SettingsTable.Columns.Add("UseOldEmailMethod", GetType(Boolean))
        SettingsTable.Columns.Add("MailEnableSSL", GetType(Boolean))
        SettingsTable.Columns.Add("UseProxyServer", GetType(Boolean))
        SettingsTable.Columns.Add("ProxyAddress", GetType(String))
        SettingsTable.Columns.Add("ProxyPort", GetType(String))
        SettingsTable.Columns.Add("ProxyUsername", GetType(String))
        SettingsTable.Columns.Add("ProxyPassword", GetType(String))
        SettingsTable.Columns.Add("ProxyDomain", GetType(String))
        SettingsTable.Columns.Add("RegionName", GetType(String))
        SettingsTable.Columns.Add("ZIPCode", GetType(String))
        SettingsTable.Columns.Add("DefaultLocation", GetType(String))
        SettingsTable.Columns.Add("DefaultNotifySound", GetType(Boolean))
        SettingsTable.Columns.Add("DefaultNotifyEmail", GetType(Boolean))
        SettingsTable.Columns.Add("DefaultNotifySMS", GetType(Boolean))
        SettingsTable.Columns.Add("NotifySoundFilename", GetType(String))
        SettingsTable.Columns.Add("CellularProvider", GetType(String))
        SettingsTable.Columns.Add("CellularNumber", GetType(String))
        SettingsTable.Columns.Add("CellularEmail", GetType(String))
        ' LastNewsCheck and LastBackupCheck are typed DateTime. With the existing-file branch's
        ' IgnoreSchema read, they come back as dates rather than strings.
        SettingsTable.Columns.Add("LastNewsCheck", GetType(DateTime))
        SettingsTable.Columns.Add("ScreenX", GetType(String))
        SettingsTable.Columns.Add("ScreenY", GetType(String))
        SettingsTable.Columns.Add("LastBackupCheck", GetType(DateTime))
        SettingsTable.Columns.Add("ResultsScreenWidth", GetType(String))
        SettingsTable.Columns.Add("ResultsScreenHeight", GetType(String))
        ' These colour columns are text, while the writers store Color.ToArgb integers. The
        ' DataRow converts them, so Black is held as "-16777216" and Gray as "-8355712".
        SettingsTable.Columns.Add("ResultsNewColor", GetType(String))
        SettingsTable.Columns.Add("ResultsViewedColor", GetType(String))


        ' The file's existence alone picks the branch: an existing file is loaded as-is, even if
        ' it is empty of Settings rows.
        If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "JustDeals.xml") = True Then

            ' The tables built above already hold the column types, so the schema SaveDatabase
            ' embeds is skipped and Boolean, Integer and DateTime values come back typed.
            JustDealsDataset.ReadXml(AppDomain.CurrentDomain.BaseDirectory & "JustDeals.xml", XmlReadMode.IgnoreSchema)
            ' Must follow ReadXml, since it patches the rows just loaded. Its changes stay in
            ' memory until SaveDatabase is next called.
            CheckForNewFields()

        Else

            'Default Settings
            DefaultSettings()
            ' Writing immediately means the next start takes the load branch. That file then holds
            ' exactly one Settings row and one Tabs row.
            SaveDatabase()

        End If

    End Sub

    ''' <summary>
    ''' Assigns every Settings column, so a freshly created file has no DBNull fields. It also seeds
    ''' one tab and the default column layouts.
    ''' </summary>
    Private Sub DefaultSettings()

        Dim i As Integer, NewRow As DataRow

        NewRow = JustDealsDataset.Tables("Settings").NewRow
        NewRow("HideOldResults") = False
        NewRow("UseSearchGrabber") = True
        NewRow("ShowSplashScreen") = True
        NewRow("BlinkingTrayIcon") = True
        NewRow("AnimateTrayIcon") = True
        NewRow("ExcludeMyAuctions") = False
        NewRow("DownloadThumbnails") = True
        NewRow("UseDesktopAlerts") = True
        NewRow("CheckForUpdates") = True
        NewRow("CheckForNews") = True
        ' The interval is stored as display text, not as a number of minutes.
        NewRow("TimeBetweenChecks") = "15 minutes"
        NewRow("DisplayName") = ""
        NewRow("EmailAddress") = ""
        NewRow("MailServer") = ""
        NewRow("MailServerPort") = "25"
        NewRow("EmailUsername") = ""
        NewRow("EmailPassword") = ""
        NewRow("UseOldEmailMethod") = False
        NewRow("MailEnableSSL") = False
        NewRow("UseProxyServer") = False
        NewRow("ProxyAddress") = ""
        NewRow("ProxyPort") = ""
        NewRow("ProxyUsername") = ""
        NewRow("ProxyPassword") = ""
        NewRow("ProxyDomain") = ""
        NewRow("RegionName") = "United States"
        NewRow("ZIPCode") = ""
        NewRow("DefaultLocation") = ""
        NewRow("DefaultNotifySound") = True
        NewRow("DefaultNotifyEmail") = False
        NewRow("DefaultNotifySMS") = False
        NewRow("NotifySoundFilename") = "notify.wav"
        ' Both check timestamps start at the moment the file is created.
        NewRow("LastNewsCheck") = Now
        NewRow("LastBackupCheck") = Now
        ' Both screen coordinates default to "-", the same value CheckForNewFields restores when
        ' they are missing.
        NewRow("ScreenX") = "-"
        NewRow("ScreenY") = "-"
        NewRow("CellularProvider") = "(None)"
        NewRow("CellularNumber") = ""
        NewRow("CellularEmail") = ""
        NewRow("CheckForMinimumFeedbackRating") = False
        NewRow("MinimumFeedbackRating") = "10"
        NewRow("CheckForMinimumFeedbackPercentage") = False
        NewRow("MinimumFeedbackPercentage") = "95"
        NewRow("ResultsNewColor") = Color.Black.ToArgb
        NewRow("ResultsViewedColor") = Color.Gray.ToArgb
        NewRow("ResultsScreenWidth") = "992"
        NewRow("ResultsScreenHeight") = "670"
        JustDealsDataset.Tables("Settings").Rows.Add(NewRow)

        NewRow = JustDealsDataset.Tables("Tabs").NewRow
        NewRow("Name") = "Auctions"
        JustDealsDataset.Tables("Tabs").Rows.Add(NewRow)

        ' The loop bound comes from the names array only, so the widths array must be at least as
        ' long.
        For i = 0 To UBound(JustDeals.GUI.DefaultSearchColumnNames)
            NewRow = JustDealsDataset.Tables("SearchColumns").NewRow
            NewRow("Name") = JustDeals.GUI.DefaultSearchColumnNames(i)
            NewRow("Width") = JustDeals.GUI.DefaultSearchColumnWidths(i)
            JustDealsDataset.Tables("SearchColumns").Rows.Add(NewRow)
        Next

        For i = 0 To UBound(JustDeals.GUI.DefaultResultsColumnNames)

            ' The names, widths and start-flag arrays are indexed in step, so only entries flagged
            ' True become ResultColumns rows. A result column flagged False at index 3, for
            ' example, is skipped, and the next kept entry takes its row position.
            If JustDeals.GUI.DefaultResultsColumnAtStart(i) = True Then

                NewRow = JustDealsDataset.Tables("ResultColumns").NewRow
                NewRow("Name") = JustDeals.GUI.DefaultResultsColumnNames(i)
                NewRow("Width") = JustDeals.GUI.DefaultResultsColumnWidths(i)
                JustDealsDataset.Tables("ResultColumns").Rows.Add(NewRow)

            End If

        Next

    End Sub

    ''' <summary>
    ''' Brings a file written by an earlier build up to the current columns. It replaces DBNull with
    ''' the same defaults DefaultSettings uses, and resets a few stored column widths.
    ''' </summary>
    Private Sub CheckForNewFields()


        Dim x As Integer, z As Integer

        If JustDealsDataset.Tables("ResultColumns").Rows.Count > 0 Then

            ' Runs on every load: any ResultColumns row named "Status" gets width "54", whatever
            ' the user last set.
            For x = 0 To JustDealsDataset.Tables("ResultColumns").Rows.Count - 1
                If JustDealsDataset.Tables("ResultColumns").Rows(x).Item("Name") = "Status" Then
                    JustDealsDataset.Tables("ResultColumns").Rows(x).Item("Width") = "54"
                End If
            Next

        End If

        ' Rows(0) must exist, and it does for any file written after DefaultSettings. A Settings
        ' table with no rows makes this line throw.
        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("DownloadThumbnails")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("DownloadThumbnails") = True
        End If

        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("HideOldResults")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("HideOldResults") = False
        End If

        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("BlinkingTrayIcon")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("BlinkingTrayIcon") = True
        End If

        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("DefaultLocation")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("DefaultLocation") = ""
        End If

        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("AnimateTrayIcon")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("AnimateTrayIcon") = True
        End If

        If JustDealsDataset.Tables("Searches").Rows.Count > 0 Then
            For x = 0 To JustDealsDataset.Tables("Searches").Rows.Count - 1
                ' Seller is cleared together with BySeller, but only for rows where BySeller was
                ' missing. Rows that already have BySeller keep their Seller.
                If IsDBNull(JustDealsDataset.Tables("Searches").Rows(x).Item("BySeller")) Then
                    JustDealsDataset.Tables("Searches").Rows(x).Item("BySeller") = False
                    JustDealsDataset.Tables("Searches").Rows(x).Item("Seller") = ""
                End If
            Next
        End If

        If JustDealsDataset.Tables("Searches").Rows.Count > 0 Then
            For x = 0 To JustDealsDataset.Tables("Searches").Rows.Count - 1
                ' ExcludedSellerNames is reset to empty only when ExcludeSellers itself was
                ' missing.
                If IsDBNull(JustDealsDataset.Tables("Searches").Rows(x).Item("ExcludeSellers")) Then
                    JustDealsDataset.Tables("Searches").Rows(x).Item("ExcludeSellers") = False
                    JustDealsDataset.Tables("Searches").Rows(x).Item("ExcludedSellerNames") = ""
                End If
                If IsDBNull(JustDealsDataset.Tables("Searches").Rows(x).Item("IncludeNormalAuctions")) Then
                    JustDealsDataset.Tables("Searches").Rows(x).Item("IncludeNormalAuctions") = False
                End If
                If IsDBNull(JustDealsDataset.Tables("Searches").Rows(x).Item("PayPal")) Then
                    JustDealsDataset.Tables("Searches").Rows(x).Item("PayPal") = False
                End If
                If IsDBNull(JustDealsDataset.Tables("Searches").Rows(x).Item("Enabled")) Then
                    JustDealsDataset.Tables("Searches").Rows(x).Item("Enabled") = True
                End If
                If IsDBNull(JustDealsDataset.Tables("Searches").Rows(x).Item("ReBid")) Then
                    JustDealsDataset.Tables("Searches").Rows(x).Item("ReBid") = False
                End If
                If IsDBNull(JustDealsDataset.Tables("Searches").Rows(x).Item("DisplayName")) Then
                    ' Copies the row's own Keyword. If Keyword is also DBNull, DisplayName stays
                    ' DBNull.
                    JustDealsDataset.Tables("Searches").Rows(x).Item("DisplayName") = JustDealsDataset.Tables("Searches").Rows(x).Item("Keyword")
                End If
            Next
        End If

        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("ExcludeMyAuctions")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("ExcludeMyAuctions") = False
        End If

        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("UseOldEmailMethod")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("UseOldEmailMethod") = False
        End If

        ' Matches exact stored text, so "0" and "00" are treated differently. The table needs at
        ' least one row.
        If JustDealsDataset.Tables("SearchColumns").Rows(0).Item("Width") = "0" Then
            JustDealsDataset.Tables("SearchColumns").Rows(0).Item("Width") = "20"
        End If
        ' The two positional fixes can both apply. With row 0 at "0" and row 1 at "75", row 1
        ' becomes "85", then row 0 becomes "34". Row 2 ends at "289", because the second block
        ' overwrites the "291" set here.
        If JustDealsDataset.Tables("ResultColumns").Rows(1).Item("Width") = "75" Then
            JustDealsDataset.Tables("ResultColumns").Rows(1).Item("Width") = "85"
            JustDealsDataset.Tables("ResultColumns").Rows(2).Item("Width") = "291"
        End If
        If JustDealsDataset.Tables("ResultColumns").Rows(0).Item("Width") = "0" Then
            JustDealsDataset.Tables("ResultColumns").Rows(0).Item("Width") = "34"
            JustDealsDataset.Tables("ResultColumns").Rows(2).Item("Width") = "289"
        End If

        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("ZIPCode")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("ZIPCode") = ""
        End If
        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("ScreenX")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("ScreenX") = "-"
        End If
        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("ScreenY")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("ScreenY") = "-"
        End If
        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("MailEnableSSL")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("MailEnableSSL") = False
        End If
        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("MailServerPort")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("MailServerPort") = "25"
        End If

        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("UseSearchGrabber")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("UseSearchGrabber") = True
        End If

        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("LastBackupCheck")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("LastBackupCheck") = Now
        End If

        ' Results rows missing BIN are treated as BIN True. Rows missing Currency get "US $".
        If JustDealsDataset.Tables("Results").Rows.Count > 0 Then
            For z = 0 To JustDealsDataset.Tables("Results").Rows.Count - 1

                If IsDBNull(JustDealsDataset.Tables("Results").Rows(z).Item("BIN")) Then
                    JustDealsDataset.Tables("Results").Rows(z).Item("BIN") = True
                End If
                If IsDBNull(JustDealsDataset.Tables("Results").Rows(z).Item("Currency")) Then
                    JustDealsDataset.Tables("Results").Rows(z).Item("Currency") = "US $"
                End If
                If IsDBNull(JustDealsDataset.Tables("Results").Rows(z).Item("NotBINPrice")) Then
                    JustDealsDataset.Tables("Results").Rows(z).Item("NotBINPrice") = ""
                End If

                If IsDBNull(JustDealsDataset.Tables("Results").Rows(z).Item("MissingFromResults")) Then
                    JustDealsDataset.Tables("Results").Rows(z).Item("MissingFromResults") = 0
                End If

                If IsDBNull(JustDealsDataset.Tables("Results").Rows(z).Item("Location")) Then
                    JustDealsDataset.Tables("Results").Rows(z).Item("Location") = ""
                End If

                If IsDBNull(JustDealsDataset.Tables("Results").Rows(z).Item("Ignore")) Then
                    JustDealsDataset.Tables("Results").Rows(z).Item("Ignore") = False
                End If

                If IsDBNull(JustDealsDataset.Tables("Results").Rows(z).Item("Seller")) Then
                    JustDealsDataset.Tables("Results").Rows(z).Item("Seller") = ""
                End If

                If IsDBNull(JustDealsDataset.Tables("Results").Rows(z).Item("URL")) Then
                    JustDealsDataset.Tables("Results").Rows(z).Item("URL") = ""
                End If

            Next

        End If

        ' Uses the same ARGB defaults as DefaultSettings, so fresh and migrated files store
        ' identical colour text.
        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("ResultsNewColor")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("ResultsNewColor") = Color.Black.ToArgb
        End If

        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("ResultsViewedColor")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("ResultsViewedColor") = Color.Gray.ToArgb
        End If

        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("CheckForMinimumFeedbackRating")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("CheckForMinimumFeedbackRating") = False
        End If

        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("MinimumFeedbackRating")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("MinimumFeedbackRating") = "10"
        End If

        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("CheckForMinimumFeedbackPercentage")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("CheckForMinimumFeedbackPercentage") = False
        End If

        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("MinimumFeedbackPercentage")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("MinimumFeedbackPercentage") = "95"
        End If

        ' Restores the same 992 by 670 size that DefaultSettings writes.
        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("ResultsScreenWidth")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("ResultsScreenWidth") = "992"
        End If

        If IsDBNull(JustDealsDataset.Tables("Settings").Rows(0).Item("ResultsScreenHeight")) Then
            JustDealsDataset.Tables("Settings").Rows(0).Item("ResultsScreenHeight") = "670"
        End If

        ' The Rows.Count guard only skips a loop that would run zero times anyway.
        If JustDealsDataset.Tables("Users").Rows.Count > 0 Then
            For x = 0 To JustDealsDataset.Tables("Users").Rows.Count - 1

                If IsDBNull(JustDealsDataset.Tables("Users").Rows(x).Item("AdultLogin")) Then
                    JustDealsDataset.Tables("Users").Rows(x).Item("AdultLogin") = False
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' WriteSchema embeds the table definitions, which OpenDatabase skips on the next load. The
    ''' whole file is rewritten each time; edits made since the last call exist only in memory.
    ''' </summary>
    Public Sub SaveDatabase()
        JustDealsDataset.WriteXml(AppDomain.CurrentDomain.BaseDirectory & "JustDeals.xml", XmlWriteMode.WriteSchema)
    End Sub

    ''' <summary>
    ''' Linear scan that returns the position of the first row whose field matches Value, ignoring
    ''' case, or -1 when none does. For example, Value "lamp" finds a Keyword of "Lamp". The table
    ''' and field names must exist, or the lookup throws.
    ''' </summary>
    Public Function SeekRecord(ByVal Table As String, ByVal Field As String, ByVal Value As String) As Integer

        Dim i As Integer

        For i = 0 To JustDealsDataset.Tables(Table).Rows.Count - 1
            ' ToString turns DBNull into an empty string, so searching for "" also matches rows
            ' where the field is null. Value itself must not be Nothing.
            If JustDealsDataset.Tables(Table).Rows(i).Item(Field).ToString.ToLower = Value.ToLower Then
                Return i
            End If
        Next

        ' -1 is the not-found sentinel that DeleteRecord tests for. Callers must check for it
        ' before indexing Rows.
        Return -1

    End Function

    ''' <summary>
    ''' Removes at most one row, the first match SeekRecord finds, so rows with a duplicate value
    ''' remain. The removal exists only in memory until SaveDatabase is called.
    ''' </summary>
    Public Sub DeleteRecord(ByVal Table As String, ByVal Field As String, ByVal Value As String)

        Dim i As Integer

        i = SeekRecord(Table, Field, Value)
        If i > -1 Then
            ' RemoveAt takes the row out of the collection entirely, so indexes that callers hold
            ' for later rows shift down by one.
            JustDealsDataset.Tables(Table).Rows.RemoveAt(i)
        End If

    End Sub

End Module
