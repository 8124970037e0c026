''' <summary>
''' The properties of one search, the Searches row whose Key is set before Initialize.
''' </summary>
Public Class frmProperties

    ''' <summary>
    ''' Set by the caller before Initialize. Initialize and btnOK_Click each look the row up again
    ''' by this key rather than keeping it.
    ''' </summary>
    Public Key As String
    ''' <summary>
    ''' True for a search just added: closing without OK removes its row again.
    ''' </summary>
    Public NewSearch As Boolean
    ''' <summary>
    ''' Set only by OK, so FormClosed can tell a saved new search from an abandoned one.
    ''' </summary>
    Private Saved As Boolean

    Public Sub Initialize()
        Dim Row As DataRow = JustDealsDataset.Tables("Searches").Rows(SeekRecord("Searches", "Key", Key))

        ' The lists are filled before the row's values are selected in them.
        cboLocation.Items.AddRange(DefaultLocationName)
        For Each User As DataRow In JustDealsDataset.Tables("Users").Rows
            cboBiddingAccount.Items.Add(CStr(User("UserID")))
        Next

        txtKeyword.Text = Row("Keyword").ToString()
        txtDisplayName.Text = Row("DisplayName").ToString()
        txtCategory.Text = Row("Category").ToString()
        ' The row holds the location's number; the first name with that number is shown.
        cboLocation.SelectedIndex = Math.Max(0, Array.IndexOf(DefaultLocationNumber, Row("Location").ToString()))
        ' Check boxes take the row's values directly, so these columns must hold Booleans, not
        ' DBNull.
        chkUsePriceRange.Checked = Row("UsePriceRange")
        txtLowerLimit.Text = Row("LowerLimit").ToString()
        txtUpperLimit.Text = Row("UpperLimit").ToString()
        chkDescriptionSearch.Checked = Row("DescriptionSearch")
        chkIncludeNormalAuctions.Checked = Row("IncludeNormalAuctions")
        chkPayPal.Checked = Row("PayPal")
        chkBySeller.Checked = Row("BySeller")
        txtSeller.Text = Row("Seller").ToString()
        chkExcludeSellers.Checked = Row("ExcludeSellers")
        txtExcludedSellerNames.Text = Row("ExcludedSellerNames").ToString()
        chkEnabled.Checked = Row("Enabled")
        chkUseAutoBid.Checked = Row("UseAutoBid")
        chkReBid.Checked = Row("ReBid")
        ' IndexOf gives -1 when the saved account is no longer among the Users rows, which leaves
        ' no selection; OK then stores "".
        cboBiddingAccount.SelectedIndex = cboBiddingAccount.Items.IndexOf(Row("BiddingAccount").ToString())
        chkNotifySound.Checked = Row("NotifySound")
        chkNotifyEmail.Checked = Row("NotifyEmail")
        chkNotifySMS.Checked = Row("NotifySMS")

        ' Registering here is what lets frmMain's FormExists check find this window; the window is
        ' shown non-modally.
        FormsCollection.Forms.Add(Me)
        Show()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim Row As DataRow = JustDealsDataset.Tables("Searches").Rows(SeekRecord("Searches", "Key", Key))

        Row("Keyword") = txtKeyword.Text.Trim()
        Row("DisplayName") = txtDisplayName.Text.Trim()
        ' An empty display name falls back to the keyword; for example, keyword "lamp" with
        ' display name "" stores "lamp" for both.
        If Row("DisplayName") = "" Then Row("DisplayName") = Row("Keyword")
        Row("Category") = txtCategory.Text
        ' No selection (-1) stores the first location number.
        Row("Location") = DefaultLocationNumber(Math.Max(0, cboLocation.SelectedIndex))
        Row("UsePriceRange") = chkUsePriceRange.Checked
        Row("LowerLimit") = txtLowerLimit.Text.Trim()
        Row("UpperLimit") = txtUpperLimit.Text.Trim()
        Row("DescriptionSearch") = chkDescriptionSearch.Checked
        Row("IncludeNormalAuctions") = chkIncludeNormalAuctions.Checked
        Row("PayPal") = chkPayPal.Checked
        Row("BySeller") = chkBySeller.Checked
        Row("Seller") = txtSeller.Text.Trim()
        Row("ExcludeSellers") = chkExcludeSellers.Checked
        Row("ExcludedSellerNames") = txtExcludedSellerNames.Text.Trim()
        Row("Enabled") = chkEnabled.Checked
        Row("UseAutoBid") = chkUseAutoBid.Checked
        Row("ReBid") = chkReBid.Checked
        Row("BiddingAccount") = If(cboBiddingAccount.SelectedItem, "")
        Row("NotifySound") = chkNotifySound.Checked
        Row("NotifyEmail") = chkNotifyEmail.Checked
        Row("NotifySMS") = chkNotifySMS.Checked

        ' Saved is set before Close, because closing raises FormClosed, which would otherwise
        ' delete a new search's row.
        Saved = True
        SaveDatabase()
        ' LoadGrid redraws the searches list with the edited values.
        LoadGrid()
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub frmProperties_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' A new search left without OK takes its empty row with it.
        If NewSearch And Not Saved Then DeleteRecord("Searches", "Key", Key)
        ' Unregistered so the next Modify command opens a fresh window instead of looking for this
        ' closed one.
        FormsCollection.Forms.Remove(Me)
    End Sub

End Class
