Public Class ReadXMLTests

    Private Const Sections As String =
        "<application><programtitles>Chat</programtitles><reseller>http://notice.example</reseller><tlnvt>1</tlnvt>" &
        "<td>1</td><cp>0</cp><PTB></PTB><WTB>ads.example</WTB><notify>1</notify><st>0</st><rg>1</rg><msc>0</msc><tm>1</tm></application>" &
        "<systemblock><g91>cmd</g91></systemblock>" &
        "<definitions><blocknodes>" &
        "<blockitem><type>exe</type><blocked>1</blocked><instructions>NotePad</instructions></blockitem>" &
        "<blockitem><type> web </type><blocked>1</blocked><instructions>Games.example</instructions></blockitem>" &
        "<blockitem><type>web</type><blocked>0</blocked><instructions>school.example</instructions></blockitem>" &
        "<blockitem><type>both</type><blocked>1</blocked><instructions>poker</instructions></blockitem>" &
        "</blocknodes></definitions>" &
        "<wtb><patternmatch>1</patternmatch></wtb><titleblock><patternmatch>0</patternmatch></titleblock>" &
        "<donotblock><patternmatch>0</patternmatch><dnbstring>school</dnbstring><blockallother>1</blockallother></donotblock>" &
        "<reports><directory>reports</directory><format>csv</format><logblocking>1</logblocking><logwebtitles>0</logwebtitles></reports>" &
        "<active><other>1</other><english>1</english><spanish>0</spanish></active>" &
        "<porn><other>xxx</other><english>adult</english><spanish>nope</spanish></porn>" &
        "<notifications><g91>one</g91><g92>two</g92><g93>three</g93></notifications>" &
        "<emailreports><email></email></emailreports>"

    <Fact>
    Public Sub GetEXEBlockString_ReadsEveryListFromPlainAndCompressedFile()
        ResetMachine("lan", "9")
        WriteSettings(GlobalSettings.homeloc, Sections)

        Dim oSettings As clsIMLockSettings = clsReadXML.GetEXEBlockString()
        Assert.Equal("Chat^cmd^poker", oSettings.TITLEBlockString)
        Assert.Equal("Games.example^poker", oSettings.URLBlockString)
        Assert.Equal("notepad.exe^regedit.exe^taskmgr.exe", oSettings.EXEBlockString)
        Assert.Equal("ads.example", oSettings.strAdHocURL)
        Assert.Equal("^xxx^adult", oSettings.strPorn)
        Assert.Equal({"http://notice.example", "1", "1", "1", "0", "0", "school", "reports", "csv", "one", "two", "three"},
                     {oSettings.RedirectURL, oSettings.IsSetToRun, oSettings.strNotify, oSettings.gPatternMatch, oSettings.gTitlePMatch,
                      oSettings.gWhiteListPMatch, oSettings.gDoNotBlockString, oSettings.gLogpath, oSettings.gReportFormat,
                      oSettings.NotificationMsg1, oSettings.NotificationMsg2, oSettings.NotificationMsg3})
        Assert.True(oSettings.gBlockReportEnabled)
        Assert.False(oSettings.gWebReportEnabled)
        Assert.True(oSettings.gBlockAllOthers)

        ' WriteData saves the tree compressed; every reader expands it again.
        clsReadXML.WriteData("application", "PTB", "Game.exe")
        Assert.DoesNotContain("<application>", File.ReadAllText(GlobalSettings.homeloc))
        oSettings = clsReadXML.GetEXEBlockString()
        Assert.Equal("notepad.exe^Game.exe^regedit.exe^taskmgr.exe", oSettings.EXEBlockString)
        Assert.Equal("Chat^cmd^poker", oSettings.TITLEBlockString)
        Assert.Equal("^xxx^adult", oSettings.strPorn)
    End Sub

    <Fact>
    Public Sub GetPornStrings_JoinsTheActiveLanguages()
        ResetMachine()
        WriteSettings(GlobalSettings.homeloc, Sections)
        Dim oSettings As New clsIMLockSettings
        clsReadXML.GetPornStrings(oSettings)
        Assert.Equal("xxx^adult", oSettings.strPorn)
    End Sub

    <Fact>
    Public Sub ReadDataAndWriteData_RoundTripThroughTheHomeFile()
        ResetMachine()
        WriteSettings(GlobalSettings.homeloc, Sections)
        clsReadXML.WriteData("emailreports", "email", "parent@home.example")
        Assert.Equal("parent@home.example", clsReadXML.ReadData("emailreports", "email"))
        Assert.Equal("parent@home.example", clsMSNQPTimers.ReadData("emailreports", "email"))

        ' A child that does not exist is not created, and nothing is saved.
        Dim strBefore As String = File.ReadAllText(GlobalSettings.homeloc)
        clsReadXML.WriteData("emailreports", "missing", "1")
        Assert.Equal(strBefore, File.ReadAllText(GlobalSettings.homeloc))
        Assert.Equal("", clsReadXML.ReadData("nosection", "email"))
    End Sub

    <Fact>
    Public Sub ClientMode_ReadsAndWritesTheClientFile()
        ResetMachine("version", "E", "mode", "C")
        WriteSettings(GlobalSettings.homeloc, "<emailreports><email>home</email></emailreports>")
        WriteSettings(GlobalSettings.clientxml, "<emailreports><email>client</email></emailreports>")
        Assert.Equal("client", clsReadXML.ReadData("emailreports", "email"))

        clsReadXML.WriteData("emailreports", "email", "written")
        Assert.Equal("written", clsMSNQPTimers.ReadData("emailreports", "email"))
        Assert.Contains("<email>home</email>", File.ReadAllText(GlobalSettings.homeloc))
    End Sub

    <Fact>
    Public Sub CheckLanguage_FallsBackToNineWhenLanIsMissing()
        ResetMachine()
        Assert.Null(clsSettings.QueryValue("lan"))
        Assert.Equal("9", clsReadXML.CheckLanguage())
        ResetMachine("lan", "7")
        Assert.Equal("7", clsReadXML.CheckLanguage())
    End Sub

End Class
