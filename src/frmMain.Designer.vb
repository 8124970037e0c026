<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("&File")
        Me.ImportKeywordsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("&Import Keywords...")
        Me.AddSavedSearchesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("Add &Saved Searches from eBay")
        Me.OptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("&Options...")
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("E&xit")
        Me.SearchesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("&Searches")
        Me.AddSearchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("&Add a Search...")
        Me.ModifyASearchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("&Modify a Search...")
        Me.CopySearchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("&Copy Search")
        Me.RemoveSearchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("&Remove Search")
        Me.NewTabToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("New &Tab...")
        Me.DisableSearchesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem("Disable Searches")
        Me.DisableTextMessagesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("Disable &Text Messages")
        Me.SearchToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem("Sea&rch")
        Me.SearchSelectedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("&Search Selected")
        Me.SearchAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("Search &All")
        Me.CancelSearchesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("&Cancel Searches")
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.LogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("&Log")
        Me.ClearLogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("&Clear")
        Me.CopyLogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("C&opy to Clipboard")
        Me.ShowLogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("Show in &Notepad")
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("&Help")
        Me.CheckForUpdatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("Check for &Updates")
        Me.NewsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("&News")
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripButtonAddSearch = New System.Windows.Forms.ToolStripButton("Add")
        Me.ToolStripButtonModifySearch = New System.Windows.Forms.ToolStripButton("Modify")
        Me.ToolStripButtonRemoveSearch = New System.Windows.Forms.ToolStripButton("Remove")
        Me.ToolStripButtonSearch = New System.Windows.Forms.ToolStripButton("Search")
        Me.ToolStripButtonSearchAll = New System.Windows.Forms.ToolStripButton("Search All")
        Me.ToolStripButtonResults = New System.Windows.Forms.ToolStripButton("Results")
        Me.imgToolbar = New System.Windows.Forms.ImageList(Me.components)
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.Tabs = New System.Windows.Forms.TabControl()
        Me.lstSearches = New System.Windows.Forms.ListView()
        Me.lstLog = New System.Windows.Forms.ListView()
        Me.colLogTime = New System.Windows.Forms.ColumnHeader()
        Me.colLogText = New System.Windows.Forms.ColumnHeader()
        Me.mnuSearches = New System.Windows.Forms.ContextMenu()
        Me.mnuSearchesSearch = New System.Windows.Forms.MenuItem("&Search")
        Me.mnuSearchesBrowser = New System.Windows.Forms.MenuItem("Open in &Browser")
        Me.mnuSearchesResults = New System.Windows.Forms.MenuItem("&Results")
        Me.mnuSearchesModify = New System.Windows.Forms.MenuItem("&Modify...")
        Me.mnuDuplicate = New System.Windows.Forms.MenuItem("&Duplicate")
        Me.mnuSearchesRemove = New System.Windows.Forms.MenuItem("R&emove")
        Me.mnuSearchesChangeTab = New System.Windows.Forms.MenuItem("Change &Tab")
        Me.tmrBusy = New System.Windows.Forms.Timer(Me.components)
        Me.tmrNewResults = New System.Windows.Forms.Timer(Me.components)
        Me.tmrAutomaticSearch = New System.Windows.Forms.Timer(Me.components)
        Me.appIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.DesktopPopup = New DevelopedComponents.DesktopPopup.DesktopPopup()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ImportKeywordsToolStripMenuItem, Me.AddSavedSearchesToolStripMenuItem, Me.OptionsToolStripMenuItem, Me.ExitToolStripMenuItem})
        Me.SearchesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddSearchToolStripMenuItem, Me.ModifyASearchToolStripMenuItem, Me.CopySearchToolStripMenuItem, Me.RemoveSearchToolStripMenuItem, Me.NewTabToolStripMenuItem, Me.DisableSearchesToolStripMenuItem1, Me.DisableTextMessagesToolStripMenuItem})
        Me.SearchToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SearchSelectedToolStripMenuItem, Me.SearchAllToolStripMenuItem, Me.CancelSearchesToolStripMenuItem, Me.ToolStripSeparator1})
        Me.LogToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ClearLogToolStripMenuItem, Me.CopyLogToolStripMenuItem, Me.ShowLogToolStripMenuItem})
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CheckForUpdatesToolStripMenuItem, Me.NewsToolStripMenuItem})
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.SearchesToolStripMenuItem, Me.SearchToolStripMenuItem1, Me.LogToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.CancelSearchesToolStripMenuItem.Enabled = False
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButtonAddSearch, Me.ToolStripButtonModifySearch, Me.ToolStripButtonRemoveSearch, Me.ToolStripButtonSearch, Me.ToolStripButtonSearchAll, Me.ToolStripButtonResults})
        Me.ToolStripButtonSearch.ImageIndex = 0
        '
        'imgToolbar: blank placeholders, 0 idle and 1 searching
        '
        Me.imgToolbar.ImageSize = New System.Drawing.Size(16, 16)
        Me.imgToolbar.Images.Add(New System.Drawing.Bitmap(16, 16))
        Me.imgToolbar.Images.Add(New System.Drawing.Bitmap(16, 16))
        Me.ToolStrip1.ImageList = Me.imgToolbar
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.SplitContainer1.Panel1.Controls.Add(Me.lstSearches)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Tabs)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lstLog)
        Me.SplitContainer1.Size = New System.Drawing.Size(800, 520)
        Me.SplitContainer1.SplitterDistance = 300
        '
        'Tabs
        '
        Me.Tabs.Dock = System.Windows.Forms.DockStyle.Top
        Me.Tabs.Height = 22
        '
        'lstSearches
        '
        Me.lstSearches.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstSearches.View = System.Windows.Forms.View.Details
        Me.lstSearches.FullRowSelect = True
        Me.lstSearches.MultiSelect = True
        Me.lstSearches.HideSelection = False
        Me.lstSearches.ShowItemToolTips = True
        Me.lstSearches.ContextMenu = Me.mnuSearches
        '
        'mnuSearches
        '
        Me.mnuSearches.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuSearchesSearch, Me.mnuSearchesBrowser, Me.mnuSearchesResults, Me.mnuSearchesModify, Me.mnuDuplicate, Me.mnuSearchesRemove, Me.mnuSearchesChangeTab})
        '
        'lstLog
        '
        Me.lstLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstLog.View = System.Windows.Forms.View.Details
        Me.lstLog.FullRowSelect = True
        Me.lstLog.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.colLogTime.Width = 130
        Me.colLogText.Width = 640
        Me.lstLog.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colLogTime, Me.colLogText})
        '
        'Timers and tray icon
        '
        Me.tmrBusy.Interval = 500
        Me.tmrNewResults.Interval = 500
        Me.appIcon.Text = "JustDeals"
        Me.appIcon.Visible = True
        '
        'frmMain
        '
        Me.ClientSize = New System.Drawing.Size(800, 570)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmMain"
        Me.Text = "JustDeals"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImportKeywordsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AddSavedSearchesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SearchesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AddSearchToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ModifyASearchToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopySearchToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RemoveSearchToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewTabToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DisableSearchesToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DisableTextMessagesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SearchToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SearchSelectedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SearchAllToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CancelSearchesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents LogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ClearLogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyLogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShowLogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CheckForUpdatesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButtonAddSearch As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonModifySearch As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonRemoveSearch As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonSearch As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonSearchAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonResults As System.Windows.Forms.ToolStripButton
    Friend WithEvents imgToolbar As System.Windows.Forms.ImageList
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents Tabs As System.Windows.Forms.TabControl
    Friend WithEvents lstSearches As System.Windows.Forms.ListView
    Friend WithEvents lstLog As System.Windows.Forms.ListView
    Friend WithEvents colLogTime As System.Windows.Forms.ColumnHeader
    Friend WithEvents colLogText As System.Windows.Forms.ColumnHeader
    Friend WithEvents mnuSearches As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuSearchesSearch As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSearchesBrowser As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSearchesResults As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSearchesModify As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDuplicate As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSearchesRemove As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSearchesChangeTab As System.Windows.Forms.MenuItem
    Friend WithEvents tmrBusy As System.Windows.Forms.Timer
    Friend WithEvents tmrNewResults As System.Windows.Forms.Timer
    Friend WithEvents tmrAutomaticSearch As System.Windows.Forms.Timer
    Friend WithEvents appIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents DesktopPopup As DevelopedComponents.DesktopPopup.DesktopPopup
End Class
