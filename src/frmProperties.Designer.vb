<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProperties
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tblFields = New System.Windows.Forms.TableLayoutPanel()
        Me.txtKeyword = New System.Windows.Forms.TextBox()
        Me.txtDisplayName = New System.Windows.Forms.TextBox()
        Me.txtCategory = New System.Windows.Forms.TextBox()
        Me.cboLocation = New System.Windows.Forms.ComboBox()
        Me.chkUsePriceRange = New System.Windows.Forms.CheckBox()
        Me.txtLowerLimit = New System.Windows.Forms.TextBox()
        Me.txtUpperLimit = New System.Windows.Forms.TextBox()
        Me.chkDescriptionSearch = New System.Windows.Forms.CheckBox()
        Me.chkIncludeNormalAuctions = New System.Windows.Forms.CheckBox()
        Me.chkPayPal = New System.Windows.Forms.CheckBox()
        Me.chkBySeller = New System.Windows.Forms.CheckBox()
        Me.txtSeller = New System.Windows.Forms.TextBox()
        Me.chkExcludeSellers = New System.Windows.Forms.CheckBox()
        Me.txtExcludedSellerNames = New System.Windows.Forms.TextBox()
        Me.chkEnabled = New System.Windows.Forms.CheckBox()
        Me.chkUseAutoBid = New System.Windows.Forms.CheckBox()
        Me.chkReBid = New System.Windows.Forms.CheckBox()
        Me.cboBiddingAccount = New System.Windows.Forms.ComboBox()
        Me.chkNotifySound = New System.Windows.Forms.CheckBox()
        Me.chkNotifyEmail = New System.Windows.Forms.CheckBox()
        Me.chkNotifySMS = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.tblFields.SuspendLayout()
        Me.SuspendLayout()
        '
        'tblFields: a caption beside each text and list, check boxes on their own
        '
        Me.tblFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblFields.ColumnCount = 2
        Me.tblFields.Padding = New System.Windows.Forms.Padding(8)
        Me.tblFields.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 210.0!))
        Me.tblFields.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblFields.Controls.Add(New System.Windows.Forms.Label With {.Text = "Keyword:", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 0)
        Me.txtKeyword.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblFields.Controls.Add(Me.txtKeyword, 1, 0)
        Me.tblFields.Controls.Add(New System.Windows.Forms.Label With {.Text = "Display name:", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 1)
        Me.txtDisplayName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblFields.Controls.Add(Me.txtDisplayName, 1, 1)
        Me.tblFields.Controls.Add(New System.Windows.Forms.Label With {.Text = "Category:", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 2)
        Me.txtCategory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblFields.Controls.Add(Me.txtCategory, 1, 2)
        Me.tblFields.Controls.Add(New System.Windows.Forms.Label With {.Text = "Location:", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 3)
        Me.cboLocation.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cboLocation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.tblFields.Controls.Add(Me.cboLocation, 1, 3)
        Me.chkUsePriceRange.Text = "Price range"
        Me.chkUsePriceRange.AutoSize = True
        Me.tblFields.Controls.Add(Me.chkUsePriceRange, 1, 4)
        Me.tblFields.Controls.Add(New System.Windows.Forms.Label With {.Text = "Lower limit:", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 5)
        Me.txtLowerLimit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblFields.Controls.Add(Me.txtLowerLimit, 1, 5)
        Me.tblFields.Controls.Add(New System.Windows.Forms.Label With {.Text = "Upper limit:", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 6)
        Me.txtUpperLimit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblFields.Controls.Add(Me.txtUpperLimit, 1, 6)
        Me.chkDescriptionSearch.Text = "Search titles and descriptions"
        Me.chkDescriptionSearch.AutoSize = True
        Me.tblFields.Controls.Add(Me.chkDescriptionSearch, 1, 7)
        Me.chkIncludeNormalAuctions.Text = "Include normal auctions"
        Me.chkIncludeNormalAuctions.AutoSize = True
        Me.tblFields.Controls.Add(Me.chkIncludeNormalAuctions, 1, 8)
        Me.chkPayPal.Text = "PayPal only"
        Me.chkPayPal.AutoSize = True
        Me.tblFields.Controls.Add(Me.chkPayPal, 1, 9)
        Me.chkBySeller.Text = "By seller"
        Me.chkBySeller.AutoSize = True
        Me.tblFields.Controls.Add(Me.chkBySeller, 1, 10)
        Me.tblFields.Controls.Add(New System.Windows.Forms.Label With {.Text = "Seller:", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 11)
        Me.txtSeller.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblFields.Controls.Add(Me.txtSeller, 1, 11)
        Me.chkExcludeSellers.Text = "Exclude sellers"
        Me.chkExcludeSellers.AutoSize = True
        Me.tblFields.Controls.Add(Me.chkExcludeSellers, 1, 12)
        Me.tblFields.Controls.Add(New System.Windows.Forms.Label With {.Text = "Excluded sellers (comma-separated):", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 13)
        Me.txtExcludedSellerNames.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblFields.Controls.Add(Me.txtExcludedSellerNames, 1, 13)
        Me.chkEnabled.Text = "Enabled"
        Me.chkEnabled.AutoSize = True
        Me.tblFields.Controls.Add(Me.chkEnabled, 1, 14)
        Me.chkUseAutoBid.Text = "Buy the cheapest new listing automatically"
        Me.chkUseAutoBid.AutoSize = True
        Me.tblFields.Controls.Add(Me.chkUseAutoBid, 1, 15)
        Me.chkReBid.Text = "Keep buying after a purchase"
        Me.chkReBid.AutoSize = True
        Me.tblFields.Controls.Add(Me.chkReBid, 1, 16)
        Me.tblFields.Controls.Add(New System.Windows.Forms.Label With {.Text = "Bidding account:", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 17)
        Me.cboBiddingAccount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cboBiddingAccount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.tblFields.Controls.Add(Me.cboBiddingAccount, 1, 17)
        Me.chkNotifySound.Text = "Play a sound"
        Me.chkNotifySound.AutoSize = True
        Me.tblFields.Controls.Add(Me.chkNotifySound, 1, 18)
        Me.chkNotifyEmail.Text = "Send an e-mail"
        Me.chkNotifyEmail.AutoSize = True
        Me.tblFields.Controls.Add(Me.chkNotifyEmail, 1, 19)
        Me.chkNotifySMS.Text = "Send a text message"
        Me.chkNotifySMS.AutoSize = True
        Me.tblFields.Controls.Add(Me.chkNotifySMS, 1, 20)
        '
        'btnOK and btnCancel
        '
        Me.btnOK.Text = "OK"
        Me.btnCancel.Text = "Cancel"
        Me.tblFields.Controls.Add(Me.btnOK, 0, 21)
        Me.tblFields.Controls.Add(Me.btnCancel, 1, 21)
        Me.tblFields.RowCount = 22
        '
        'frmProperties
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(560, 640)
        Me.Controls.Add(Me.tblFields)
        Me.Name = "frmProperties"
        Me.Text = "Search Properties"
        Me.tblFields.ResumeLayout(False)
        Me.tblFields.PerformLayout()
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents tblFields As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents txtKeyword As System.Windows.Forms.TextBox
    Friend WithEvents txtDisplayName As System.Windows.Forms.TextBox
    Friend WithEvents txtCategory As System.Windows.Forms.TextBox
    Friend WithEvents cboLocation As System.Windows.Forms.ComboBox
    Friend WithEvents chkUsePriceRange As System.Windows.Forms.CheckBox
    Friend WithEvents txtLowerLimit As System.Windows.Forms.TextBox
    Friend WithEvents txtUpperLimit As System.Windows.Forms.TextBox
    Friend WithEvents chkDescriptionSearch As System.Windows.Forms.CheckBox
    Friend WithEvents chkIncludeNormalAuctions As System.Windows.Forms.CheckBox
    Friend WithEvents chkPayPal As System.Windows.Forms.CheckBox
    Friend WithEvents chkBySeller As System.Windows.Forms.CheckBox
    Friend WithEvents txtSeller As System.Windows.Forms.TextBox
    Friend WithEvents chkExcludeSellers As System.Windows.Forms.CheckBox
    Friend WithEvents txtExcludedSellerNames As System.Windows.Forms.TextBox
    Friend WithEvents chkEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents chkUseAutoBid As System.Windows.Forms.CheckBox
    Friend WithEvents chkReBid As System.Windows.Forms.CheckBox
    Friend WithEvents cboBiddingAccount As System.Windows.Forms.ComboBox
    Friend WithEvents chkNotifySound As System.Windows.Forms.CheckBox
    Friend WithEvents chkNotifyEmail As System.Windows.Forms.CheckBox
    Friend WithEvents chkNotifySMS As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
