''' <summary>
''' The main window's start-up from an old file, its commands, and the dialogs it opens.
''' </summary>
Public Class WindowTests

    ''' <summary>
    ''' Builds an untyped column so the old file below holds only the columns this test lists, each
    ''' with the type given.
    ''' </summary>
    Private Shared Function Column(ByVal Name As String, ByVal Type As Type) As DataColumn
        Return New DataColumn(Name, Type)
    End Function

    <Fact>
    Public Sub OldSettingsFileShowsItsTabsAndClosingSavesLayout()
        ' Started sets the program up once; this test then overwrites its settings file and
        ' reopens it.
        Started()
        Run(Sub()
                ' A file from before the newer columns: no DisplayName, Enabled or later settings.
                Dim Old As New DataSet("JustDeals")
                Dim Tabs As DataTable = Old.Tables.Add("Tabs")
                Tabs.Columns.Add(Column("Name", GetType(String)))
                Tabs.Rows.Add("Cameras")
                Tabs.Rows.Add("Lenses")
                Dim Searches As DataTable = Old.Tables.Add("Searches")
                ' Every search column is a string, and the blank price and count values are the
                ' case that the grid is expected to show as a dash.
                For Each Name As String In {"Keyword", "Key", "Tab", "LowestPrice", "NewResults", "TotalResults"}
                    Searches.Columns.Add(Column(Name, GetType(String)))
                Next
                Searches.Rows.Add("nikon d300", "KEYA", "Cameras", "", "", "")
                Searches.Rows.Add("canon 40d", "KEYB", "Cameras", "", "", "")
                Searches.Rows.Add("50mm lens", "KEYC", "Lenses", "", "", "")
                ' Both layout tables get the same three rows; the saved width is later read from
                ' the second SearchColumns row, the one named Searches.
                For Each Name As String In {"SearchColumns", "ResultColumns"}
                    Dim Layout As DataTable = Old.Tables.Add(Name)
                    Layout.Columns.Add(Column("Name", GetType(String)))
                    Layout.Columns.Add(Column("Width", GetType(String)))
                    Layout.Rows.Add("Status", "20")
                    Layout.Rows.Add("Searches", "300")
                    Layout.Rows.Add("Total Results", "80")
                Next
                ' Only two settings are written, so the dash expected in ScreenX must come from
                ' opening the file.
                Dim Settings As DataTable = Old.Tables.Add("Settings")
                Settings.Columns.Add(Column("RegionName", GetType(String)))
                Settings.Columns.Add(Column("TimeBetweenChecks", GetType(String)))
                Settings.Rows.Add("United States", "30 minutes")
                Old.Tables.Add("Users").Columns.Add(Column("UserID", GetType(String)))
                ' WriteSchema stores the column types with the data, and the read at the end uses
                ' ReadSchema to get them back.
                Old.WriteXml(Folder & "JustDeals.xml", XmlWriteMode.WriteSchema)

                ' Runs the same sequence that Fresh runs after replacing the file: reopen the
                ' data, choose the tab, then rebuild tabs, columns and grid.
                OpenDatabase()
                SelectedTab = "Cameras"
                ShowTabs()
                ShowColumns()
                LoadGrid()
                ' Tab captions are padded, as the start test shows, so Trim compares the bare
                ' names.
                Assert.Equal({"Cameras", "Lenses"}, fMain.Tabs.TabPages.Cast(Of TabPage).Select(Function(t) t.Text.Trim()).ToArray())
                ' Status shows with an empty header, so the three layout rows give three headers:
                ' empty, Searches, Total Results.
                Assert.Equal({"", "Searches", "Total Results"}, fMain.lstSearches.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Text).ToArray())
                ' Only the Cameras searches appear, because the grid holds the selected tab's rows
                ' and KEYC belongs to Lenses.
                Assert.Equal({"nikon d300", "canon 40d"}, fMain.lstSearches.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).ToArray())
                ' The empty TotalResults string is shown as a dash in the column after the name.
                Assert.Equal("-", fMain.lstSearches.Items(0).SubItems(2).Text)
                Assert.Equal("-", JustDealsDataset.Tables("Settings").Rows(0)("ScreenX"))
                ' The old file had no Enabled column, yet the first search reads True, so opening
                ' must fill missing Enabled values with True.
                Assert.True(JustDealsDataset.Tables("Searches").Rows(0)("Enabled"))

                ' Setting the index alone is expected to update SelectedTab and reload the grid
                ' with the one Lenses search.
                fMain.Tabs.SelectedIndex = 1
                Assert.Equal("Lenses", SelectedTab)
                Assert.Equal({"50mm lens"}, fMain.lstSearches.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).ToArray())

                ' The new width must reach the file through the close handler and read back as the
                ' string 321, because Width is a string column there.
                fMain.lstSearches.Columns(1).Width = 321
                ' OnFormClosed is protected, so reflection raises the closing handler without
                ' closing the shared main window that later tests still use.
                GetType(Form).GetMethod("OnFormClosed", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(fMain, {New FormClosedEventArgs(CloseReason.UserClosing)})
                Dim Saved As New DataSet
                Saved.ReadXml(Folder & "JustDeals.xml", XmlReadMode.ReadSchema)
                Assert.Equal("321", Saved.Tables("SearchColumns").Rows(1)("Width"))
                ' ScreenX was a dash after opening; closing replaces it with the window's left
                ' edge as text.
                Assert.Equal(fMain.Left.ToString(), Saved.Tables("Settings").Rows(0)("ScreenX"))
            End Sub)
    End Sub

    <Fact>
    Public Sub PropertiesDialogSavesANewSearchAndCancelLeavesNoRow()
        Fresh()
        Run(Sub()
                ' The dialog opens without blocking, so the test keeps running, and the row count
                ' of one while it is open shows that the row is added before OK.
                fMain.ToolStripButtonAddSearch.PerformClick()
                Dim Dialog As frmProperties = Application.OpenForms.OfType(Of frmProperties).Single()
                Assert.True(FormExists("frmProperties"))
                ' While the dialog is open, a second AddSearch returns Nothing and adds no row.
                Assert.Null(AddSearch())
                Assert.Equal(1, JustDealsDataset.Tables("Searches").Rows.Count)

                Dialog.txtKeyword.Text = "Nikon D300"
                ' Location is stored as an index string: Canada's position in DefaultLocationName
                ' is expected back as 2.
                Dialog.cboLocation.SelectedIndex = Array.IndexOf(DefaultLocationName, "Canada")
                Dialog.chkUsePriceRange.Checked = True
                Dialog.txtUpperLimit.Text = "450"
                ' OK copies the keyword into DisplayName as well, refreshes the name shown in the
                ' grid and closes the dialog.
                Dialog.btnOK.PerformClick()
                Dim Row As DataRow = JustDealsDataset.Tables("Searches").Rows(0)
                Assert.Equal("Nikon D300", Row("DisplayName"))
                Assert.Equal("2", Row("Location"))
                Assert.True(Row("UsePriceRange"))
                Assert.Equal("450", Row("UpperLimit"))
                Assert.Equal("Nikon D300", fMain.lstSearches.Items(0).SubItems(1).Text)
                Assert.False(FormExists("frmProperties"))

                ' Cancel on a new search must take away the row the dialog added when it opened,
                ' so the count stays at one.
                fMain.ToolStripButtonAddSearch.PerformClick()
                Application.OpenForms.OfType(Of frmProperties).Single().btnCancel.PerformClick()
                Assert.Equal(1, JustDealsDataset.Tables("Searches").Rows.Count)

                ' Modify works on the selected item and loads its values into the dialog; Cancel
                ' must keep the edited keyword out of the row.
                fMain.lstSearches.Items(0).Selected = True
                fMain.ToolStripButtonModifySearch.PerformClick()
                Dialog = Application.OpenForms.OfType(Of frmProperties).Single()
                Assert.Equal("Nikon D300", Dialog.txtKeyword.Text)
                Dialog.txtKeyword.Text = "changed"
                Dialog.btnCancel.PerformClick()
                Assert.Equal("Nikon D300", JustDealsDataset.Tables("Searches").Rows(0)("Keyword"))
            End Sub)
    End Sub

    <Fact>
    Public Sub RemoveDuplicateAndColumnSortWorkOnTheSelectedSearches()
        Fresh()
        Run(Sub()
                ' NewSearch adds rows without the dialog, as importing keywords does.
                Dim Camera As String = NewSearch("Canon EOS 40D")
                NewSearch("Brass telescope")
                ' Running the camera search gives it results, which the removal at the end must
                ' delete.
                SearchNow(Camera)
                fMain.lstSearches.Items(0).Selected = True
                ' Duplicate appends the selected search as the third row with a new key and a
                ' blank TotalResults, so the results stay with the original.
                fMain.mnuDuplicate.PerformClick()
                Assert.Equal(3, JustDealsDataset.Tables("Searches").Rows.Count)
                Dim Copy As DataRow = JustDealsDataset.Tables("Searches").Rows(2)
                Assert.Equal("Canon EOS 40D", Copy("Keyword"))
                Assert.NotEqual(Camera, Copy("Key"))
                Assert.Equal("", Copy("TotalResults"))

                Dim Click As Reflection.MethodInfo = GetType(ListView).GetMethod("OnColumnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                ' OnColumnClick is protected, so reflection raises a header click; column 1 is the
                ' search name, and the first click sorts it ascending.
                Click.Invoke(fMain.lstSearches, {New ColumnClickEventArgs(1)})
                Assert.Equal({"Brass telescope", "Canon EOS 40D", "Canon EOS 40D"}, fMain.lstSearches.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).ToArray())
                ' A second click on the same column reverses the order, putting Brass telescope
                ' last.
                Click.Invoke(fMain.lstSearches, {New ColumnClickEventArgs(1)})
                Assert.Equal("Brass telescope", fMain.lstSearches.Items(2).SubItems(1).Text)
                ' Prices must sort as numbers: as text the order would be 331.50, 399.00, 49.99,
                ' but the expected order puts 49.99 first.
                Dim Prices As String() = {"331.50", "399.00", "49.99"}
                For I As Integer = 0 To 2
                    JustDealsDataset.Tables("Searches").Rows(I)("LowestPrice") = Prices(I)
                Next
                ' LoadGrid puts the new prices into the grid before the sort on column 2.
                LoadGrid()
                Click.Invoke(fMain.lstSearches, {New ColumnClickEventArgs(2)})
                Assert.Equal({"49.99", "331.50", "399.00"}, fMain.lstSearches.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(2).Text).ToArray())

                ' Item.Tag holds the search key, so only the original camera search is selected
                ' and its duplicate is left.
                For Each Item As ListViewItem In fMain.lstSearches.Items
                    Item.Selected = Item.Tag = Camera
                Next
                ' Removing must drop the search, its results and its grid row: three items less
                ' one leaves two.
                fMain.ToolStripButtonRemoveSearch.PerformClick()
                Assert.Equal(-1, SeekRecord("Searches", "Key", Camera))
                Assert.Empty(ResultsOf(Camera))
                Assert.Equal(2, fMain.lstSearches.Items.Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub DisableFlipsItsCaptionAndCancelStopsARun()
        Fresh()
        Run(Sub()
                ' The item toggles, its caption naming the next action, and the Search command is
                ' disabled while searches are off.
                fMain.DisableSearchesToolStripMenuItem1.PerformClick()
                Assert.Equal("Enable Searches", fMain.DisableSearchesToolStripMenuItem1.Text)
                Assert.False(fMain.SearchToolStripMenuItem1.Enabled)
                fMain.DisableSearchesToolStripMenuItem1.PerformClick()
                Assert.Equal("Disable Searches", fMain.DisableSearchesToolStripMenuItem1.Text)
                ' Text messages toggle the same way; the second click restores the starting state.
                fMain.DisableTextMessagesToolStripMenuItem.PerformClick()
                Assert.Equal("Enable &Text Messages", fMain.DisableTextMessagesToolStripMenuItem.Text)
                fMain.DisableTextMessagesToolStripMenuItem.PerformClick()

                NewSearch("Canon EOS 40D")
                Dim Second As String = NewSearch("Nikon D300")
                ' The match ignores the form and tests only SearchingAuctions, so the 1 ms timer
                ' cancels on the first tick after the run starts, as long as the run pumps
                ' messages.
                WhenShown(Function(f) SearchingAuctions, Sub(f) fMain.CancelSearchesToolStripMenuItem.PerformClick(), 1)
                fMain.ToolStripButtonSearchAll.PerformClick()
                ' Cancel ends the run before the second search, which gets no results and no log
                ' line naming it.
                Assert.False(SearchingAuctions)
                Assert.Empty(ResultsOf(Second))
                Assert.DoesNotContain("under ""Nikon D300""", LogText())
            End Sub)
    End Sub

    <Fact>
    Public Sub ResultsWindowListsNewAndSeenListingsAndMarksThemSeen()
        Fresh()
        Run(Sub()
                Dim Key As String = NewSearch("Canon EOS 40D")
                Dim Results As DataTable = JustDealsDataset.Tables("Results")
                ' Each row is added by position in the Results column order; only the item, the
                ' two flags and the search key vary between rows.
                Dim AddResult = Sub(Item As String, Shown As Boolean, Ignore As Boolean)
                                    Results.Rows.Add(Item, "", "Listing " & Item, "10.00", "", "2.50", "", True, "US $", "seller", "", "K" & Item, Key, Shown, Ignore, 0)
                                End Sub
                ' Three cases: new, seen, and seen but ignored; the window is expected to list
                ' only the first two.
                AddResult("1", False, False)
                AddResult("2", True, False)
                AddResult("3", True, True)
                ' NewResults of 1 is expected to show as a dash once the window has opened.
                SearchRow(Key)("NewResults") = "1"
                fMain.lstSearches.Items(0).Selected = True

                fMain.ToolStripButtonResults.PerformClick()
                Dim Window As frmResults = Application.OpenForms.OfType(Of frmResults).Single()
                Assert.Equal(2, Window.lstResults.Items.Count)
                Dim NewItem As ListViewItem = Window.lstResults.Items(0)
                Assert.Equal("New", NewItem.Text)
                ' Sub-item 6 holds the sum of price and shipping: 10.00 plus 2.50 gives 12.50.
                Assert.Equal("12.50", NewItem.SubItems(6).Text)
                ' Colours are kept in the settings as ARGB integers, one for new rows and one for
                ' rows already viewed.
                Assert.Equal(CInt(Settings("ResultsNewColor")), NewItem.ForeColor.ToArgb())
                Assert.Equal(CInt(Settings("ResultsViewedColor")), Window.lstResults.Items(1).ForeColor.ToArgb())
                ' Opening the window marks each listed row Shown, so both of the first two rows
                ' are now seen.
                Assert.True(Results.Rows.Cast(Of DataRow).Take(2).All(Function(r) r("Shown")))
                Assert.Equal("-", fMain.lstSearches.Items(0).SubItems(3).Text)
                Window.Close()

                ' With HideOldResults set, only rows not yet Shown appear, so item 4, added after
                ' the first opening, is the only one listed.
                Settings("HideOldResults") = True
                AddResult("4", False, False)
                fMain.ToolStripButtonResults.PerformClick()
                Window = Application.OpenForms.OfType(Of frmResults).Single()
                Assert.Equal({"4"}, Window.lstResults.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).ToArray())
                Window.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub OptionsWindowAddsAnAccountThatSignsInAndCancelKeepsValues()
        Fresh()
        ' The listener is made outside Run so its port is known before the options are typed and
        ' the wait for mail happens off the UI thread.
        Dim Mail As New SmtpListener
        Run(Sub()
                Dim Options As New frmOptions()
                ' Show rather than ShowDialog keeps the test running while the form is open.
                Options.Show()
                Options.txtUserID.Text = "alice"
                Options.txtPassword.Text = "wonderland"
                ' Adding the user before OK puts a row in Users, and its stored password must
                ' differ from the typed one.
                Options.btnAddUser.PerformClick()
                ' Mail fields are found by control name, searching nested containers too.
                Options.Controls.Find("DisplayName", True).Single().Text = "Deal Watcher"
                Options.Controls.Find("EmailAddress", True).Single().Text = "me@example.com"
                Options.Controls.Find("MailServer", True).Single().Text = "127.0.0.1"
                Options.Controls.Find("MailServerPort", True).Single().Text = Mail.Port.ToString()
                Options.btnOK.PerformClick()
                Assert.NotEqual("wonderland", JustDealsDataset.Tables("Users").Rows(0)("Password"))
                ' SignIn goes through the proxy setting that Started wrote, so the new account is
                ' checked against the local server.
                Assert.True(Ebay.SignIn("alice", True))
                ' An empty string is the expected result of a send that succeeded; the message
                ' text is checked after Run returns.
                Assert.Equal("", SendMail("friend@example.com", "Hello", "<b>deal</b>"))

                Options = New frmOptions()
                Options.Show()
                Options.Controls.Find("TimeBetweenChecks", True).Single().Text = "5 minutes"
                ' Cancel must drop the typed interval, leaving the default of 15 minutes.
                Options.btnCancel.PerformClick()
                Assert.Equal("15 minutes", Settings("TimeBetweenChecks"))
            End Sub)
        Assert.True(Mail.WaitFor(1))
        Assert.Contains("From: ""Deal Watcher"" <me@example.com>", Mail.Messages(0))
    End Sub

    <Fact>
    Public Sub NewTabClearLogAndBusyTimerCommands()
        Fresh()
        Run(Sub()
                ' The new-tab prompt is any window other than the main one that has a text box;
                ' the timer types the name and clicks the button whose text reads OK once its
                ' ampersand is removed.
                WhenShown(Function(f) f IsNot fMain AndAlso f.Controls.OfType(Of TextBox).Any(),
                          Sub(Box)
                              Box.Controls.OfType(Of TextBox).First().Text = "Lenses"
                              Box.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
                          End Sub)
                fMain.NewTabToolStripMenuItem.PerformClick()
                Assert.Equal({"Auctions", "Lenses"}, fMain.Tabs.TabPages.Cast(Of TabPage).Select(Function(t) t.Text.Trim()).ToArray())
                ' The new tab is expected as the sixth drop-down entry of the Search menu.
                Assert.Equal("Lenses", fMain.SearchToolStripMenuItem1.DropDownItems(5).Text)

                fMain.ClearLogToolStripMenuItem.PerformClick()
                Assert.Equal("JustDeals 2.2.52 has started.", LogText())

                ' Busy on starts the timer; after busy is off, one forced tick must stop it and
                ' put the form's icon back on appIcon.
                SetBusy(True)
                Assert.True(fMain.tmrBusy.Enabled)
                SetBusy(False)
                ' OnTick is protected, so reflection raises one tick without waiting for the
                ' interval.
                GetType(Timer).GetMethod("OnTick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(fMain.tmrBusy, {EventArgs.Empty})
                Assert.False(fMain.tmrBusy.Enabled)
                Assert.Same(fMain.Icon, fMain.appIcon.Icon)
            End Sub)
    End Sub

    <Fact>
    Public Sub ShowInNotepadWritesTheLogWithoutColourMarks()
        Fresh()
        Run(Sub()
                ' Clearing first leaves only lines this test knows about.
                fMain.ClearLogToolStripMenuItem.PerformClick()
                ' Two colours give two different colour marks, and none may reach the written
                ' file.
                Log.StatusLog("Shown in Notepad", cLog.colorWarning)
                Log.StatusLog("3 new auctions were found.", cLog.colorInformation)
                ' Deleting the file first shows that the command writes it anew.
                File.Delete(Folder & "ShowLog.txt")
                fMain.ShowLogToolStripMenuItem.PerformClick()
                AssertHoldsTheLogLines(File.ReadAllText(Folder & "ShowLog.txt"))
            End Sub)
    End Sub

    <Fact>
    Public Sub CopyToClipboardCopiesTheLogWithoutColourMarks()
        Fresh()
        Run(Sub()
                fMain.ClearLogToolStripMenuItem.PerformClick()
                Log.StatusLog("1 new auction was found.", cLog.colorInformation)
                ' Clearing makes sure the text read back was put there by the copy command.
                Clipboard.Clear()
                fMain.CopyLogToolStripMenuItem.PerformClick()
                AssertHoldsTheLogLines(Clipboard.GetText())
            End Sub)
    End Sub

    <Fact>
    Public Sub CopyOrShowOfAMissingLogFileLeavesTheLogFree()
        Fresh()
        Run(Sub()
                ' With the log file gone both commands throw an IO error, and Log.Busy must be
                ' released after each so that later logging still works.
                File.Delete(Folder & "Log.txt")
                Assert.ThrowsAny(Of IOException)(Sub() fMain.CopyLogToolStripMenuItem.PerformClick())
                Assert.False(Log.Busy)
                Assert.ThrowsAny(Of IOException)(Sub() fMain.ShowLogToolStripMenuItem.PerformClick())
                Assert.False(Log.Busy)
                ' A later StatusLog writes to the file again, showing the failures left nothing
                ' held.
                Log.StatusLog("Logged after the failed copy", cLog.colorNormal)
                Assert.Contains("Logged after the failed copy", File.ReadAllText(Folder & "Log.txt"))
            End Sub)
    End Sub

    <Fact>
    Public Sub LoadLogTrimsALogOfLineFeedsToItsLast25000Lines()
        Fresh()
        Run(Sub()
                Try
                    ' Writes 30500 lines joined by bare line feeds; keeping the last 25000 means
                    ' the first kept one is 30500 - 25000 + 1 = 5501.
                    File.WriteAllText(Folder & "Log.txt", String.Concat(Enumerable.Range(1, 30500).Select(Function(n) "Dec-01 1:00:00 am|Line " & n & "|1" & vbLf)))
                    Log.LoadLog()
                    ' LogText joins with line feeds, so splitting on them gives the lines back.
                    Dim Lines As String() = LogText().Split(ChrW(10))
                    Assert.Equal(Enumerable.Range(5501, 25000).Select(Function(n) "Line " & n), Lines.Take(25000))
                    ' After the kept lines come an empty entry and the start line.
                    Assert.Equal({"", "JustDeals 2.2.52 has started."}, Lines.Skip(25000))
                Finally
                    ' Clearing in Finally gives later tests a short log even if an assert fails.
                    fMain.ClearLogToolStripMenuItem.PerformClick()
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Checks that the text has no pipe separators and holds each grid line as time, three spaces,
    ''' message and a newline.
    ''' </summary>
    Private Sub AssertHoldsTheLogLines(ByVal Text As String)
        Assert.DoesNotContain("|", Text)
        For Each Item As ListViewItem In fMain.lstLog.Items
            Assert.Contains(Item.SubItems(0).Text & "   " & Item.SubItems(1).Text & Environment.NewLine, Text)
        Next
    End Sub

End Class
