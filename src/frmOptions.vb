''' <summary>
''' Every column of the Settings row, and the eBay accounts of the Users table. Nothing changes
''' until OK; Cancel leaves every value as it was.
''' </summary>
Public Class frmOptions
    Inherits Form

    ''' <summary>
    ''' Holds one label and one editor per Settings column. Each editor is named after its column,
    ''' so btnOK_Click finds it again with Controls(ColumnName).
    ''' </summary>
    Private ReadOnly SettingsPanel As New TableLayoutPanel
    Friend WithEvents lstUsers As New ListView
    Friend WithEvents txtUserID As New TextBox
    Friend WithEvents txtPassword As New TextBox
    Friend WithEvents chkAdultLogin As New CheckBox
    Friend WithEvents btnAddUser As New Button
    Friend WithEvents btnRemoveUser As New Button
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button

    Public Sub New()
        Text = "Options"
        ClientSize = New Size(640, 600)
        Dim Settings As DataRow = JustDealsDataset.Tables("Settings").Rows(0)

        SettingsPanel.Dock = DockStyle.Fill
        SettingsPanel.AutoScroll = True
        SettingsPanel.ColumnCount = 2
        SettingsPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 240))
        SettingsPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' The editor is chosen by the column: Boolean columns get a check box, RegionName and
        ' CellularProvider get a drop-down list, names ending in "Password" get an empty masked
        ' box, and every other column gets a text box holding its current value.
        For Each Column As DataColumn In JustDealsDataset.Tables("Settings").Columns
            Dim Editor As Control
            If Column.DataType Is GetType(Boolean) Then
                ' A DBNull value is shown unchecked.
                Editor = New CheckBox With {.Checked = Not IsDBNull(Settings(Column)) AndAlso Settings(Column) = True}
            ElseIf Column.ColumnName = "RegionName" Or Column.ColumnName = "CellularProvider" Then
                Dim Choices As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                If Column.ColumnName = "RegionName" Then
                    Choices.Items.AddRange(DefaultRegionNames)
                Else
                    ' "(None)" comes first, ahead of the provider names read from cSMS.
                    Choices.Items.Add("(None)")
                    For Each Provider As cSMS.structProvider In New cSMS().Providers
                        Choices.Items.Add(Provider.Name)
                    Next
                End If
                ' If the stored text matches no entry, the drop-down is left with no selection,
                ' and btnOK_Click then keeps the old value.
                Choices.SelectedItem = Settings(Column).ToString()
                Editor = Choices
            ElseIf Column.ColumnName.EndsWith("Password") Then
                ' Stored encrypted: left empty, and only a password typed in replaces it.
                Editor = New TextBox With {.UseSystemPasswordChar = True}
            Else
                Editor = New TextBox With {.Text = Settings(Column).ToString()}
            End If
            ' The name must equal the column name, because that name is the key btnOK_Click uses
            ' to find the editor.
            Editor.Name = Column.ColumnName
            Editor.Dock = DockStyle.Fill
            ' With two columns, each label and its editor fill one row of the panel.
            SettingsPanel.Controls.Add(New Label With {.Text = Column.ColumnName, .AutoSize = True, .Anchor = AnchorStyles.Left})
            SettingsPanel.Controls.Add(Editor)
        Next

        Dim UsersPanel As New Panel With {.Dock = DockStyle.Bottom, .Height = 170}
        lstUsers.View = View.Details
        lstUsers.FullRowSelect = True
        lstUsers.Columns.Add("eBay account", 200)
        lstUsers.Columns.Add("Adult login", 90)
        lstUsers.SetBounds(8, 8, 250, 150)
        For Each User As DataRow In JustDealsDataset.Tables("Users").Rows
            ' Each list line carries its Users DataRow in Tag, and btnOK_Click compares these rows
            ' with the table.
            lstUsers.Items.Add(New ListViewItem({CStr(User("UserID")), CStr(User("AdultLogin"))}) With {.Tag = User})
        Next
        txtUserID.SetBounds(340, 8, 180, 22)
        txtPassword.SetBounds(340, 36, 180, 22)
        txtPassword.UseSystemPasswordChar = True
        chkAdultLogin.SetBounds(340, 64, 180, 22)
        chkAdultLogin.Text = "Adult login"
        btnAddUser.SetBounds(530, 8, 100, 26)
        btnAddUser.Text = "Add account"
        btnRemoveUser.SetBounds(530, 40, 100, 26)
        btnRemoveUser.Text = "Remove"
        btnOK.SetBounds(450, 132, 85, 26)
        btnOK.Text = "OK"
        btnCancel.SetBounds(545, 132, 85, 26)
        btnCancel.Text = "Cancel"
        UsersPanel.Controls.Add(New Label With {.Text = "User ID:", .Bounds = New Rectangle(266, 11, 70, 20)})
        UsersPanel.Controls.Add(New Label With {.Text = "Password:", .Bounds = New Rectangle(266, 39, 70, 20)})
        UsersPanel.Controls.AddRange(New Control() {lstUsers, txtUserID, txtPassword, chkAdultLogin, btnAddUser, btnRemoveUser, btnOK, btnCancel})

        Controls.Add(SettingsPanel)
        Controls.Add(UsersPanel)
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' The account is listed at once and joins the Users table on OK.
    ''' </summary>
    Private Sub btnAddUser_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddUser.Click
        ' A blank user ID is ignored. NewRow creates the row detached, so until OK it exists only
        ' in the list, and Cancel drops it.
        If txtUserID.Text.Trim() = "" Then Exit Sub
        Dim User As DataRow = JustDealsDataset.Tables("Users").NewRow()
        User("UserID") = txtUserID.Text.Trim()
        ' The password is encrypted as soon as the account is added, so the plain text is kept
        ' only in the box, which is then cleared.
        User("Password") = Cipher.Encrypt(txtPassword.Text)
        User("Cookies") = ""
        User("AdultLogin") = chkAdultLogin.Checked
        lstUsers.Items.Add(New ListViewItem({CStr(User("UserID")), CStr(User("AdultLogin"))}) With {.Tag = User})
        txtUserID.Text = ""
        txtPassword.Text = ""
        chkAdultLogin.Checked = False
    End Sub

    Private Sub btnRemoveUser_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemoveUser.Click
        ' Only the list lines go; the matching table rows are deleted in btnOK_Click.
        For Each Item As ListViewItem In lstUsers.SelectedItems
            Item.Remove()
        Next
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim Settings As DataRow = JustDealsDataset.Tables("Settings").Rows(0)
        ' The order of the checks matters: check boxes first, then Password columns, where empty
        ' text keeps the stored value, then dates, which change only when the text parses, then
        ' drop-downs, which change only when an item is selected, and finally plain text.
        For Each Column As DataColumn In JustDealsDataset.Tables("Settings").Columns
            Dim Editor As Control = SettingsPanel.Controls(Column.ColumnName)
            If TypeOf Editor Is CheckBox Then
                Settings(Column) = CType(Editor, CheckBox).Checked
            ElseIf Column.ColumnName.EndsWith("Password") Then
                If Editor.Text <> "" Then Settings(Column) = Cipher.Encrypt(Editor.Text)
            ElseIf Column.DataType Is GetType(DateTime) Then
                If IsDate(Editor.Text) Then Settings(Column) = CDate(Editor.Text)
            ElseIf TypeOf Editor Is ComboBox Then
                If CType(Editor, ComboBox).SelectedItem IsNot Nothing Then Settings(Column) = CType(Editor, ComboBox).SelectedItem
            Else
                ' The DataRow converts the text to the column's type, so text that cannot convert
                ' raises an exception here.
                Settings(Column) = Editor.Text
            End If
        Next

        Dim Listed As New List(Of DataRow)
        For Each Item As ListViewItem In lstUsers.Items
            Listed.Add(CType(Item.Tag, DataRow))
        Next
        ' Table rows no longer in the list are deleted. The loop runs backwards because Delete
        ' removes added rows outright, which shifts the rows after them.
        For I As Integer = JustDealsDataset.Tables("Users").Rows.Count - 1 To 0 Step -1
            If Not Listed.Contains(JustDealsDataset.Tables("Users").Rows(I)) Then JustDealsDataset.Tables("Users").Rows(I).Delete()
        Next
        ' Only accounts added in this session are still Detached, so existing rows are not added
        ' twice. A new account removed before OK was never attached and is simply dropped.
        For Each User As DataRow In Listed
            If User.RowState = DataRowState.Detached Then JustDealsDataset.Tables("Users").Rows.Add(User)
        Next

        SaveDatabase()
        ' Called after saving because TimeBetweenChecks may have changed.
        fMain.SetAutomaticSearchInterval()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
