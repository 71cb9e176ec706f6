Public Class TimersTests

    Private Shared Function MailSettings(ByVal intPort As Integer, ByVal strEmailReports As String) As String
        Return "<reports><directory>C:/ProgramData/iml/reports</directory><format>csv</format></reports>" &
            "<emailreports><email>parent@home.example</email>" & strEmailReports & "</emailreports>" &
            "<smtp><server>127.0.0.1</server><uid></uid><pw></pw><port>" & intPort & "</port></smtp>"
    End Function

    Private Shared Function Received(ByVal oListener As SmtpListener) As MimeMessage
        Dim oMessage As MimeMessage = Nothing
        Assert.True(oListener.Messages.TryTake(oMessage, 75000))
        Return oMessage
    End Function

    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim dtEnd As Date = Now.AddSeconds(75)
        Do Until condition() OrElse Now > dtEnd
            Threading.Thread.Sleep(250)
        Loop
    End Sub

    <Fact>
    Public Sub DailyReport_IsMailedAtTheSetTimeAndLastRunRecorded()
        Using oListener As New SmtpListener
            ResetMachine()
            ' The timers tick every 30 seconds; the report goes in the set minute or the next.
            WriteSettings(GlobalSettings.homeloc, MailSettings(oListener.Port, "<send>1</send><time>" & Format(Now.AddSeconds(30), "HH:mm") & "</time>"))
            Dim oTimers As New clsMSNQPTimers
            Assert.Equal("IM Lock Report", Received(oListener).Subject)
            WaitFor(Function() clsMSNQPTimers.QueryValue("LastRun") <> "")
            Assert.False(clsUtils.CheckScheduler())
        End Using
    End Sub

    <Fact>
    Public Sub SendReportMail_ZipsTheDaysReportsOrSaysThereIsNoActivity()
        Using oListener As New SmtpListener
            ResetMachine()
            WriteSettings(GlobalSettings.homeloc, MailSettings(oListener.Port, "<blockedreport>1</blockedreport><usereport>1</usereport>"))
            Directory.CreateDirectory("C:/ProgramData/iml/reports")
            Dim oTimers As New clsMSNQPTimers
            oTimers.SendReportMail()
            Dim oMessage As MimeMessage = Received(oListener)
            Assert.StartsWith("No Activity For This Period", oMessage.TextBody)
            Assert.Empty(oMessage.Attachments)

            Dim oSettings As New clsIMLockSettings With {.gLogpath = "C:/ProgramData/iml/reports", .gReportFormat = "csv", .gBlockReportEnabled = True, .gWebReportEnabled = True}
            clsLogging.LogBlocking2("Poker, http://cards.example/,Firefox", oSettings)
            clsLogging.LogWebTitles("News, http://news.example/,Firefox", oSettings)
            File.WriteAllText("C:/ProgramData/iml/reports/20200101_Blocked.csv", "old")
            File.SetLastWriteTime("C:/ProgramData/iml/reports/20200101_Blocked.csv", #1/1/2020#)
            oTimers.SendReportMail()

            oMessage = Received(oListener)
            Assert.Equal("IM Lock Report", oMessage.Subject)
            Assert.Contains("The report you requested is attached", oMessage.TextBody)
            Assert.Contains("Your Report Details</font>", oMessage.HtmlBody)
            Dim oZip As MimePart = Assert.Single(oMessage.Attachments)
            Assert.Equal("report.zip", oZip.FileName)
            Dim oContent As New MemoryStream
            oZip.Content.DecodeTo(oContent)
            oContent.Position = 0
            Dim strNames = New ZipArchive(oContent).Entries.Select(Function(e) e.Name).OrderBy(Function(n) n)
            Assert.Equal({Format(Now, "yyyyMMdd") & "_Blocked.csv", Format(Now, "yyyyMMdd") & "_Web.csv"}, strNames)
        End Using
    End Sub

    <Fact>
    Public Sub NetworkTick_CopiesANewerShareFileAndDownloadStopsAtTheRefusedUnlock()
        ResetMachine("version", "E", "mode", "C", "Internet", "0", "path", clsSettings.ShareLoc())
        WriteSettings(GlobalSettings.clientxml, "<application><version>E</version></application><emailreports><email>old</email></emailreports>")
        File.SetLastWriteTime(GlobalSettings.clientxml, Now.AddDays(-1))
        WriteSettings(clsSettings.ShareLoc(), "<application><version>E</version></application><emailreports><email>shared</email></emailreports>")
        Dim oTimers As New clsMSNQPTimers
        WaitFor(Function() clsReadXML.ReadData("emailreports", "email") = "shared")
        Assert.Equal("shared", clsReadXML.ReadData("emailreports", "email"))

        ' With Internet on, the tick schedules the next download and calls DownloadURL, which
        ' stops at the component's refused unlock.
        Microsoft.Win32.Registry.SetValue(GlobalSettings.regvalue, "Internet", "1")
        Microsoft.Win32.Registry.SetValue(GlobalSettings.regvalue, "url", "http://127.0.0.1:9/iml.xml")
        Microsoft.Win32.Registry.SetValue(GlobalSettings.regvalue, "increment", "h")
        Microsoft.Win32.Registry.SetValue(GlobalSettings.regvalue, "rate", "1")
        WriteSettings(clsSettings.ShareLoc(), "<application><version>E</version></application><emailreports><email>later</email></emailreports>")
        GlobalSettings.tag = ""
        WaitFor(Function() GlobalSettings.tag <> "" AndAlso CDate(GlobalSettings.tag) > Now.AddMinutes(30))
        Assert.True(CDate(GlobalSettings.tag) > Now.AddMinutes(30))
        Assert.Equal("shared", clsReadXML.ReadData("emailreports", "email"))
        Assert.False(oTimers.DownloadURL("http://127.0.0.1:9/iml.xml"))
    End Sub

    <Fact>
    Public Sub CheckValidURL_RefusesAURLWithoutTheFileNameOrHttp()
        Assert.False(clsMSNQPTimers.CheckValidURL("http://127.0.0.1:9/settings.xml"))
        Assert.False(clsMSNQPTimers.CheckValidURL("ftp://127.0.0.1:9/iml.xml"))
    End Sub

    <Fact>
    Public Sub CheckForDelete_RestoresProgramsAndSettingsButKeepsAnExistingFile()
        ResetMachine()
        Directory.CreateDirectory(GlobalSettings.sys32)
        For Each strFile As String In {"imlock.exe", "dsrviml.exe", "qimlsrv.exe"}
            File.WriteAllText(GlobalSettings.sys32 & strFile, strFile)
        Next
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "winiml.dat"), GlobalSettings.sys32 & "winiml.dat")
        Dim oTimers As New clsMSNQPTimers
        oTimers.CheckForDelete()
        For Each strFile As String In {"imlock.exe", "dsrviml.exe", "qimlsrv.exe"}
            Assert.Equal(strFile, File.ReadAllText(GlobalSettings.installdir32 & strFile))
        Next
        Assert.Equal("C:/ProgramData/iml/reports", clsReadXML.ReadData("reports", "directory"))

        File.WriteAllText(GlobalSettings.homeloc, "kept")
        oTimers.CheckForDelete()
        Assert.Equal("kept", File.ReadAllText(GlobalSettings.homeloc))
    End Sub

    <Fact>
    Public Sub TimerTimer_RunsAndReturnsWhenUninstallIsSet()
        ResetMachine("uninstall", "1")
        Dim oSettings As New clsIMLockSettings With {.EXEBlockString = "game.exe"}
        Dim oTimers As New clsMSNQPTimers
        oTimers.Timer_Timer(oSettings)
        Microsoft.Win32.Registry.SetValue(GlobalSettings.regvalue, "uninstall", "0")
        oTimers.Timer_Timer(oSettings)
        Assert.Equal("game.exe", oSettings.EXEBlockString)
    End Sub

End Class
