''' <summary>
''' The listings found for one search. Opening it marks them as seen.
''' </summary>
Public Class frmResults
    Inherits Form

    ''' <summary>
    ''' Each line carries its Results DataRow in Tag, used when marking results as shown and when
    ''' opening one in the browser.
    ''' </summary>
    Friend WithEvents lstResults As New ListView
    Private ReadOnly SearchKey As String

    ''' <summary>
    ''' Builds the window, lists the results, then marks the listed results as shown and saves, all
    ''' before the window appears.
    ''' </summary>
    Public Sub New(ByVal Key As String)
        SearchKey = Key
        Dim Settings As DataRow = JustDealsDataset.Tables("Settings").Rows(0)
        Dim Search As Integer = SeekRecord("Searches", "Key", Key)

        Text = "Results - " & CStr(JustDealsDataset.Tables("Searches").Rows(Search)("DisplayName"))
        ' The size comes from Settings, and frmResults_FormClosed writes it back there.
        Size = New Size(CInt(Settings("ResultsScreenWidth")), CInt(Settings("ResultsScreenHeight")))
        lstResults.Dock = DockStyle.Fill
        lstResults.View = View.Details
        lstResults.FullRowSelect = True
        Controls.Add(lstResults)

        ' The headers come from the ResultColumns table, and CellText fills each cell by matching
        ' on its header text.
        For Each Column As DataRow In JustDealsDataset.Tables("ResultColumns").Rows
            lstResults.Columns.Add(CStr(Column("Name")), CInt(Column("Width")))
        Next

        For Each Result As DataRow In JustDealsDataset.Tables("Results").Rows
            ' Lists this search's results that are not ignored; with HideOldResults on, only those
            ' not yet shown.
            If Result("SearchKey") = Key And Result("Ignore") = False And (Settings("HideOldResults") = False Or Result("Shown") = False) Then
                Dim Item As New ListViewItem
                Item.Tag = Result
                For I As Integer = 0 To lstResults.Columns.Count - 1
                    ' The first column is the item's own Text, and every later column is a
                    ' subitem.
                    If I = 0 Then Item.Text = CellText(Result, lstResults.Columns(I).Text) Else Item.SubItems.Add(CellText(Result, lstResults.Columns(I).Text))
                Next
                ' The colour is picked before Shown is set below, so a new result gets
                ' ResultsNewColor now and ResultsViewedColor the next time the window opens.
                Item.ForeColor = Color.FromArgb(CInt(If(Result("Shown") = True, Settings("ResultsViewedColor"), Settings("ResultsNewColor"))))
                lstResults.Items.Add(Item)
            End If
        Next
        SetBackground(lstResults)

        For Each Item As ListViewItem In lstResults.Items
            CType(Item.Tag, DataRow)("Shown") = True
        Next
        ' The counter of new results is cleared, and the matching line in the main list is redrawn
        ' to show it.
        JustDealsDataset.Tables("Searches").Rows(Search)("NewResults") = ""
        For I As Integer = 0 To fMain.lstSearches.Items.Count - 1
            If fMain.lstSearches.Items(I).Tag = Key Then DrawGridLine(I, Search)
        Next
        SaveDatabase()
    End Sub

    ''' <summary>
    ''' Maps a header to its cell text; a header not listed here gives "".
    ''' </summary>
    Private Function CellText(ByVal Result As DataRow, ByVal ColumnName As String) As String
        Select Case ColumnName
            Case "Status"
                Return If(Result("Shown") = True, "", "New")
            Case "Item"
                Return Result("ItemNumber").ToString()
            Case "Description"
                Return Result("Title").ToString()
            Case "Price"
                Return Result("Currency").ToString() & Result("Price").ToString()
            Case "BIN Price"
                Return ShowBlank(Result("NotBINPrice").ToString())
            Case "Shipping"
                ' Only the exact text "0.00" shows as "Free"; any other value goes through
                ' ShowBlank.
                If Result("Shipping").ToString() = "0.00" Then Return "Free"
                Return ShowBlank(Result("Shipping").ToString())
            Case "Total"
                ' Val turns each cleaned price into a number, with empty text giving 0. For
                ' example, if CleanPrice yields "12.50" and "3.00", the cell shows "15.50".
                Return Format(Val(CleanPrice(Result("Price").ToString())) + Val(CleanPrice(Result("Shipping").ToString())), "0.00")
            Case "Seller"
                Return Result("Seller").ToString()
            Case "Closes"
                Return Result("Closes").ToString()
        End Select
        Return ""
    End Function

    Private Sub lstResults_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstResults.DoubleClick
        If lstResults.SelectedItems.Count = 0 Then Exit Sub
        Dim Result As DataRow = CType(lstResults.SelectedItems(0).Tag, DataRow)
        ' A stored URL is used as it is; otherwise the item page address is built from GetServer
        ' and the item number.
        If Result("URL").ToString() <> "" Then
            RunProgram(Result("URL").ToString())
        Else
            RunProgram("http://cgi." & GetServer() & "/ws/eBayISAPI.dll?ViewItem&item=" & Result("ItemNumber").ToString())
        End If
    End Sub

    Private Sub frmResults_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Saved on every close, so the next results window opens at this size.
        JustDealsDataset.Tables("Settings").Rows(0)("ResultsScreenWidth") = Width.ToString()
        JustDealsDataset.Tables("Settings").Rows(0)("ResultsScreenHeight") = Height.ToString()
        SaveDatabase()
    End Sub
End Class
