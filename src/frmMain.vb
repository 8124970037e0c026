Imports System.IO

''' <summary>
''' The main window: its menu, toolbar and list handlers pass their work to shared routines, and it
''' holds the sorter for lstSearches and the three timers (automatic search, busy animation,
''' new-results blink) that share the tray icon appIcon.
''' </summary>
Public Class frmMain

#Region "Start-up and shutdown"

    ''' <summary>
    ''' The order matters: default tables before OpenDatabase, then folders and the log, then the
    ''' first Tabs row chosen before the tabs, columns and grid are drawn.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Each run draws its own search and result keys.
        Randomize()
        ' DefaultSettings reads the default arrays, so they are filled before the file is opened.
        InitializeRegions()
        InitializeLocations()
        InitializeDefaultColumns()
        OpenDatabase()
        modInternet.Init()

        ' CreateDirectory does nothing when the folder is already there, so this runs safely on
        ' every start.
        Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "Logs")
        Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "Auctions")

        Log.LoadLog()

        ' The first Tabs row becomes the selected tab, so the Tabs table must hold at least one
        ' row or Rows(0) throws.
        SelectedTab = CStr(JustDealsDataset.Tables("Tabs").Rows(0)("Name"))
        ShowTabs()
        ShowColumns()
        LoadGrid()

        ' "-" in either coordinate means no saved position, and the window keeps its default
        ' placement; otherwise both values must convert with CInt.
        If JustDealsDataset.Tables("Settings").Rows(0)("ScreenX") <> "-" And JustDealsDataset.Tables("Settings").Rows(0)("ScreenY") <> "-" Then
            Me.Location = New Point(CInt(JustDealsDataset.Tables("Settings").Rows(0)("ScreenX")), CInt(JustDealsDataset.Tables("Settings").Rows(0)("ScreenY")))
        End If

        RemoveClosedAuctions()

        ' search_lvs starts at Column 0, Ascending, and lstSearches_ColumnClick uses it from here
        ' on.
        search_lvs = New ListViewSorter
        appIcon.Icon = Me.Icon
        ' This also turns the automatic-search timer on, so timed searches begin only once loading
        ' has finished.
        SetAutomaticSearchInterval()
    End Sub

    ''' <summary>
    ''' Runs once the window is visible, so update and news checks start with the window already on
    ''' screen.
    ''' </summary>
    Private Sub frmMain_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        If JustDealsDataset.Tables("Settings").Rows(0)("CheckForUpdates") = True Then Utilities.CheckForUpdates()
        If JustDealsDataset.Tables("Settings").Rows(0)("CheckForNews") = True Then
            CheckForNews()
            ' The items shown now do not come back at the next start.
            JustDealsDataset.Tables("Settings").Rows(0)("LastNewsCheck") = Now
            ' Saved at once so the LastNewsCheck just set survives even if the program ends
            ' abruptly.
            SaveDatabase()
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped first so no automatic search can start during cleanup, and the tray
    ''' icon is hidden so it does not stay in the notification area after exit.
    ''' </summary>
    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        tmrAutomaticSearch.Enabled = False
        appIcon.Visible = False
        CleanupOnExit()
    End Sub

    ''' <summary>
    ''' Automatic searches run every Val(TimeBetweenChecks) minutes, so "15 minutes" gives 15.
    ''' </summary>
    Public Sub SetAutomaticSearchInterval()
        ' Val reads the leading number of the setting, and Math.Max puts a floor of 1 minute under
        ' it, so empty or non-numeric text gives 60000 ms. For example, "15 minutes" gives 15 *
        ' 60000 = 900000 ms. CInt rounds fractional minutes to whole ones, and any value above
        ' 35791 minutes overflows Integer once it is multiplied.
        tmrAutomaticSearch.Interval = CInt(Math.Max(1, Val(JustDealsDataset.Tables("Settings").Rows(0)("TimeBetweenChecks")))) * 60000
        tmrAutomaticSearch.Enabled = True
    End Sub

#End Region

#Region "Searches list"

    Private Sub Tabs_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tabs.SelectedIndexChanged
        ' Skipped while ChangingTabs is set or when no tab is selected; otherwise the trimmed
        ' caption becomes SelectedTab and the grid is reloaded for it.
        If ChangingTabs Or Tabs.SelectedTab Is Nothing Then Exit Sub
        SelectedTab = Tabs.SelectedTab.Text.Trim()
        LoadGrid()
    End Sub

    Private Sub lstSearches_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSearches.SelectedIndexChanged
        SetToolbarIcons()
    End Sub

    ''' <summary>
    ''' A second click on the same column reverses the order.
    ''' </summary>
    Private Sub lstSearches_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lstSearches.ColumnClick
        ' For example, clicking column 2 sorts it ascending, clicking it again sorts it
        ' descending, and a third click sorts it ascending again. Clicking any other column starts
        ' that column ascending.
        If search_lvs.Column = e.Column And search_lvs.Order = SortOrder.Ascending Then
            search_lvs.Order = SortOrder.Descending
        Else
            search_lvs.Column = e.Column
            search_lvs.Order = SortOrder.Ascending
        End If
        ' The sorter is attached only for this one Sort and removed afterwards, because a ListView
        ' with ListViewItemSorter set re-sorts every time items are added, which would disturb the
        ' order LoadGrid writes.
        lstSearches.ListViewItemSorter = search_lvs
        lstSearches.Sort()
        lstSearches.ListViewItemSorter = Nothing
        SetBackground(lstSearches)
    End Sub

    ''' <summary>
    ''' Returns the Tag (the search's Key) of the first selected line, or "" when nothing is
    ''' selected; each caller treats "" as no selection.
    ''' </summary>
    Private Function SelectedKey() As String
        If lstSearches.SelectedItems.Count = 0 Then Return ""
        Return CStr(lstSearches.SelectedItems(0).Tag)
    End Function

#End Region

#Region "Search commands"

    Private Sub AddSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddSearchToolStripMenuItem.Click, ToolStripButtonAddSearch.Click
        AddSearch()
    End Sub

    Private Sub ModifySearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonModifySearch.Click, mnuSearchesModify.Click, ModifyASearchToolStripMenuItem.Click, lstSearches.DoubleClick
        If SelectedKey() = "" Then Exit Sub
        ' Only one properties window is kept open at a time; if one is already registered, it is
        ' brought forward even when it belongs to another search.
        If FormsCollection.FormExists("frmProperties") Then
            FormsCollection.ShowForm("frmProperties")
            Exit Sub
        End If
        Dim fProps As New frmProperties()
        ' Key and NewSearch must be set before Initialize, which looks the row up by Key and
        ' registers the window in FormsCollection.Forms.
        fProps.Key = SelectedKey()
        fProps.NewSearch = False
        fProps.Initialize()
    End Sub

    Private Sub RemoveSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonRemoveSearch.Click, mnuSearchesRemove.Click, RemoveSearchToolStripMenuItem.Click
        Dim I As Integer
        Dim Key As String
        ' The loop runs backwards because each Remove shrinks SelectedItems; counting forwards
        ' would skip the item that follows each removed one.
        For I = lstSearches.SelectedItems.Count - 1 To 0 Step -1
            Key = CStr(lstSearches.SelectedItems(I).Tag)
            ' A search's results are removed before its own row, and the database is saved once,
            ' after the loop.
            RemoveResults(Key)
            DeleteRecord("Searches", "Key", Key)
            ' LoadGrid keeps the list as it is once the table is empty, so the line goes here.
            lstSearches.SelectedItems(I).Remove()
        Next I
        SaveDatabase()
        LoadGrid()
    End Sub

    Private Sub DuplicateSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDuplicate.Click, CopySearchToolStripMenuItem.Click
        ' With nothing selected, SelectedKey gives "" and SeekRecord is expected to return -1,
        ' which ends the command.
        Dim Row As Integer = SeekRecord("Searches", "Key", SelectedKey())
        If Row = -1 Then Exit Sub
        Dim NewRow As DataRow = JustDealsDataset.Tables("Searches").NewRow()
        ' The copy takes every column of the original; it then gets a fresh key, and its result
        ' fields are cleared so it starts with no results of its own.
        NewRow.ItemArray = JustDealsDataset.Tables("Searches").Rows(Row).ItemArray
        NewRow("Key") = GenerateKey()
        NewRow("LowestPrice") = ""
        NewRow("NewResults") = ""
        NewRow("TotalResults") = ""
        JustDealsDataset.Tables("Searches").Rows.Add(NewRow)
        SaveDatabase()
        LoadGrid()
    End Sub

    Private Sub NewTab_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewTabToolStripMenuItem.Click
        ' InputBox returns "" on Cancel, so Cancel adds nothing, and neither does a name that the
        ' Tabs table already holds.
        Dim Name As String = InputBox("Name of the new tab:", "New Tab").Trim()
        If Name = "" Or SeekRecord("Tabs", "Name", Name) > -1 Then Exit Sub
        Dim NewRow As DataRow = JustDealsDataset.Tables("Tabs").NewRow()
        NewRow("Name") = Name
        JustDealsDataset.Tables("Tabs").Rows.Add(NewRow)
        SaveDatabase()
        ShowTabs()
    End Sub

    Private Sub DisableSearches_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DisableSearchesToolStripMenuItem1.Click
        ' The menu caption is the only record of whether searches are disabled;
        ' tmrAutomaticSearch_Tick compares it with the exact text "Disable Searches", so both
        ' captions must stay as written here.
        If DisableSearchesToolStripMenuItem1.Text = "Disable Searches" Then
            DisableSearchesToolStripMenuItem1.Text = "Enable Searches"
        Else
            DisableSearchesToolStripMenuItem1.Text = "Disable Searches"
        End If
        SetToolbarIcons()
    End Sub

    Private Sub DisableTextMessages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DisableTextMessagesToolStripMenuItem.Click
        ' As with searches, the caption itself holds the on/off state, including its "&"
        ' accelerator.
        If DisableTextMessagesToolStripMenuItem.Text = "Disable &Text Messages" Then
            DisableTextMessagesToolStripMenuItem.Text = "Enable &Text Messages"
        Else
            DisableTextMessagesToolStripMenuItem.Text = "Disable &Text Messages"
        End If
    End Sub

    Private Sub SearchSelected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonSearch.Click, mnuSearchesSearch.Click, SearchSelectedToolStripMenuItem.Click
        Dim Keys As New List(Of String)
        For Each Item As ListViewItem In lstSearches.SelectedItems
            Keys.Add(CStr(Item.Tag))
        Next
        RunSearches(Keys)
    End Sub

    Private Sub SearchAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonSearchAll.Click, SearchAllToolStripMenuItem.Click
        SearchAllEnabled()
    End Sub

    ''' <summary>
    ''' Collects the Key of each row whose Enabled is True, in table order.
    ''' </summary>
    Private Sub SearchAllEnabled()
        Dim Keys As New List(Of String)
        For Each Row As DataRow In JustDealsDataset.Tables("Searches").Rows
            If Row("Enabled") = True Then Keys.Add(CStr(Row("Key")))
        Next
        RunSearches(Keys)
    End Sub

    ''' <summary>
    ''' Runs as GUI.mnuSearchByTabs_Click runs a tab. Search returns at once once Cancel has cleared
    ''' SearchingAuctions.
    ''' </summary>
    Private Sub RunSearches(ByVal Keys As List(Of String))
        ' An empty list returns before any flag is touched. Otherwise the loop waits, still
        ' pumping messages, until BusyFlag clears, and only then are SearchingAuctions and
        ' Searching set around the searches and cleared after them.
        If Keys.Count = 0 Then Exit Sub
        Do
            Application.DoEvents()
        Loop While BusyFlag
        SetSearchingAuctions(True)
        Searching = True
        For Each Key As String In Keys
            Search(Key, False)
        Next
        Searching = False
        SetSearchingAuctions(False)
    End Sub

    Private Sub CancelSearches_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelSearchesToolStripMenuItem.Click
        SetSearchingAuctions(False)
    End Sub

    Private Sub OpenInBrowser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSearchesBrowser.Click
        If SelectedKey() = "" Then Exit Sub
        ' The same SetSearchingAuctions bracket as RunSearches, but with no wait on BusyFlag, and
        ' Search gets True where RunSearches passes False.
        SetSearchingAuctions(True)
        Search(SelectedKey(), True)
        SetSearchingAuctions(False)
    End Sub

    Private Sub Results_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonResults.Click, mnuSearchesResults.Click
        If SelectedKey() = "" Then Exit Sub
        ' The frmResults constructor marks the listed results as shown and clears the search's
        ' NewResults, so simply opening this window changes the data.
        Dim fResults As New frmResults(SelectedKey())
        fResults.Show()
    End Sub

    Private Sub Options_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptionsToolStripMenuItem.Click
        Dim fOptions As New frmOptions()
        ' Modal; its OK saves the settings and calls SetAutomaticSearchInterval, so a changed
        ' TimeBetweenChecks takes effect at once.
        fOptions.ShowDialog(Me)
    End Sub

#End Region

#Region "File, Log and Help menus"

    Private Sub ImportKeywords_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImportKeywordsToolStripMenuItem.Click
        ImportKeywords()
    End Sub

    Private Sub AddSavedSearches_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddSavedSearchesToolStripMenuItem.Click
        AddSavedSearches()
    End Sub

    Private Sub Exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        ' Close raises FormClosed, which stops the timer, hides the tray icon and runs
        ' CleanupOnExit.
        Close()
    End Sub

    Private Sub ClearLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearLogToolStripMenuItem.Click
        Log.Clear()
    End Sub

    Private Sub CopyLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyLogToolStripMenuItem.Click
        Log.CopyToClipboard()
    End Sub

    Private Sub ShowLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShowLogToolStripMenuItem.Click
        Log.ShowInNotepad()
    End Sub

    Private Sub CheckForUpdates_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckForUpdatesToolStripMenuItem.Click
        Utilities.CheckForUpdates()
    End Sub

    Private Sub News_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewsToolStripMenuItem.Click
        CheckForNews()
    End Sub

#End Region

#Region "Timers and tray icon"

    Private Sub tmrAutomaticSearch_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrAutomaticSearch.Tick
        ' A tick is skipped while searches are disabled, while BusyFlag is set or while a search
        ' is still running. AutomaticSearch is True only for the duration of the run, so code
        ' inside can tell a timed run from a manual one.
        If DisableSearchesToolStripMenuItem1.Text <> "Disable Searches" Or BusyFlag Or SearchingAuctions Then Exit Sub
        AutomaticSearch = True
        SearchAllEnabled()
        AutomaticSearch = False
    End Sub

    Private Sub tmrBusy_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrBusy.Tick
        ' While BusyFlag is set, each tick swaps the tray icon between the app icon and the
        ' information icon when AnimateTrayIcon is on. Once the flag clears, the timer stops
        ' itself and puts the app icon back.
        If Not BusyFlag Then
            tmrBusy.Enabled = False
            appIcon.Icon = Me.Icon
        ElseIf JustDealsDataset.Tables("Settings").Rows(0)("AnimateTrayIcon") = True Then
            appIcon.Icon = If(appIcon.Icon Is Me.Icon, SystemIcons.Information, Me.Icon)
        End If
    End Sub

    Private Sub tmrNewResults_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrNewResults.Tick
        ' Blinks between the exclamation icon and the app icon. With BlinkingTrayIcon off, the
        ' timer stops and leaves the icon as it is.
        If JustDealsDataset.Tables("Settings").Rows(0)("BlinkingTrayIcon") = True Then
            appIcon.Icon = If(appIcon.Icon Is Me.Icon, SystemIcons.Exclamation, Me.Icon)
        Else
            tmrNewResults.Enabled = False
        End If
    End Sub

    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Bringing the window forward counts as seeing the new results, so it ends the blink and
        ' restores the app icon.
        If tmrNewResults.Enabled Then
            tmrNewResults.Enabled = False
            appIcon.Icon = Me.Icon
        End If
    End Sub

    Private Sub appIcon_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles appIcon.DoubleClick
        ' Show comes first for a hidden window, then the window is restored from minimized, and
        ' Activate raises Activated, which also stops any blinking.
        Show()
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        Activate()
    End Sub

#End Region

End Class
