''' <summary>
''' File > Import Keywords, answering its file dialog as a person would.
''' </summary>
Public Class ImportTests

    ''' <summary>
    ''' Every control under Parent at any depth, each one followed by its own descendants, built by
    ''' recursion over Controls.
    ''' </summary>
    Private Shared Function AllControls(ByVal Parent As Control) As IEnumerable(Of Control)
        Return Parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    <Fact>
    Public Sub ImportReadsEachNonEmptyLineAsASearch()
        Fresh()
        Dim Keywords As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
        ' The blank line between the two keywords must not become a search, so two rows and two
        ' list items are expected.
        File.WriteAllText(Keywords, "canon 40d" & vbCrLf & vbCrLf & "nikon d300" & vbCrLf)
        Run(Sub()
                ' Matches the first form other than fMain that holds a combo box, that is the
                ' open-file dialog; the path goes into its editable combo box, and the button
                ' reading "Open" once its "&" mnemonic is removed is clicked.
                WhenShown(Function(f) f IsNot fMain AndAlso AllControls(f).OfType(Of ComboBox).Any(),
                          Sub(Dialog)
                              AllControls(Dialog).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = Keywords
                              AllControls(Dialog).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Open").PerformClick()
                          End Sub)
                fMain.ImportKeywordsToolStripMenuItem.PerformClick()
                Assert.Equal({"canon 40d", "nikon d300"}, JustDealsDataset.Tables("Searches").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Keyword"))).ToArray())
                Assert.Equal(2, fMain.lstSearches.Items.Count)
            End Sub)
    End Sub

End Class
