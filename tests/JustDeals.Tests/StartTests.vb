''' <summary>
''' Checks the first start from no settings file: the default settings it writes and the start line
''' it logs, then, on the UI thread, the one padded default tab and five search columns.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub FirstStartWritesDefaultSettingsAndLogsTheStart()
        Started()
        Assert.Contains("<TimeBetweenChecks>15 minutes</TimeBetweenChecks>", StartSettingsFile)
        Assert.Contains("<RegionName>United States</RegionName>", StartSettingsFile)
        Assert.Contains("<Name>Auctions</Name>", StartSettingsFile)
        Assert.Contains("JustDeals 2.2.52 has started.", StartLogLines)
        Run(Sub()
                Assert.Equal("   Auctions   ", fMain.Tabs.TabPages(0).Text)
                Assert.Equal(5, fMain.lstSearches.Columns.Count)
            End Sub)
    End Sub

End Class
