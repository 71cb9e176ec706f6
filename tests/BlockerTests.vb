Public Class BlockerTests

    Private Shared Function Blocks(ByVal oSettings As clsIMLockSettings, ByVal strTitle As String, ByVal strURL As String) As Boolean
        oSettings.windowtitle = strTitle
        oSettings.URL = strURL
        Return clsIMLBlocker.BlockIMURLS(oSettings, "Firefox")
    End Function

    <Fact>
    Public Sub BlockIMURLS_AppliesWhitelistListsPatternsAndKeywords()
        ResetMachine()
        Dim oSettings As New clsIMLockSettings With {
            .URLBlockString = "games^", .gPatternMatch = "0", .strAdHocURL = "*casino*",
            .TITLEBlockString = "*poker*", .gTitlePMatch = "1", .strPorn = "^adult",
            .gDoNotBlockString = "school", .gWhiteListPMatch = "0"}
        Assert.True(Blocks(oSettings, "Hub", "http://www.GAMES.example/"))
        Assert.False(Blocks(oSettings, "School games", "http://games.example/"))
        Assert.True(Blocks(oSettings, "Play Poker now", "http://cards.example/"))
        Assert.False(Blocks(oSettings, "News", "http://casino.example/"))
        Assert.True(Blocks(oSettings, "Adult pages", "http://pages.example/"))
        oSettings.gTitlePMatch = "0"
        Assert.False(Blocks(oSettings, "Play Poker now", "http://cards.example/"))
        oSettings.gBlockAllOthers = True
        Assert.True(Blocks(oSettings, "News", "http://news.example/"))
        Assert.False(Blocks(oSettings, "News", "http://school.example/"))
    End Sub

    <Fact>
    Public Sub Logs_WriteTheDaysReportsOnlyWhenTheyAreOn()
        ResetMachine()
        Dim oSettings As New clsIMLockSettings With {.gLogpath = "C:/ProgramData/iml/reports", .gReportFormat = "csv", .gBlockReportEnabled = True}
        Dim strBlocked As String = Path.Combine(oSettings.gLogpath, Format(Now, "yyyyMMdd") & "_Blocked.csv")
        Dim strWeb As String = Path.Combine(oSettings.gLogpath, Format(Now, "yyyyMMdd") & "_Web.csv")

        Assert.False(Blocks(oSettings, "News", "http://news.example/"))
        clsLogging.LogBlocking2("Poker, http://cards.example/,Firefox", oSettings)
        Assert.EndsWith(",Poker, http://cards.example/,Firefox" & vbCrLf, File.ReadAllText(strBlocked))
        Assert.False(File.Exists(strWeb))

        oSettings.gBlockReportEnabled = False
        oSettings.gWebReportEnabled = True
        Blocks(oSettings, "News", "http://news.example/")
        clsLogging.LogBlocking2("Poker, http://cards.example/,Firefox", oSettings)
        Assert.Single(File.ReadAllLines(strBlocked))
        Assert.EndsWith(",News, http://news.example/,Firefox" & vbCrLf, File.ReadAllText(strWeb))

        clsLogging.ErrorLog("Internet Explorer failed", oSettings)
        Assert.EndsWith(",Internet Explorer failed" & vbCrLf, File.ReadAllText(Path.Combine(oSettings.gLogpath, "errors.log")))
    End Sub

End Class
