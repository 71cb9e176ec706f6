' Loads a settings XML file and turns it into a clsIMLockSettings object of block lists and flags,
' and also writes single values back to that file. Most lists are built as "^"-separated strings
' of executables, URLs, window titles and phrase lists, and each entry is appended only when its
' enabling child holds exactly "1". Two registry values, "version" and "mode", choose whether
' GlobalSettings.clientxml or GlobalSettings.homeloc is the file. Every read or write loads that
' file again and unzips its tree, and WriteData zips it again before saving. So a value written by
' WriteData is seen by the next read.
Imports Chilkat

''' <summary>
''' All members are Shared and keep no state between calls, so every method reloads the file itself
''' and callers may use them in any order.
''' </summary>
Public Class clsReadXML


    Public Shared Sub ProcessRun(ByRef oIMLockSettings As clsIMLockSettings)
        Dim activate As Date = Date.Now
        Dim expirydate As String
        Dim seltemplate As String
        expirydate = ReadData("application", "version")
        seltemplate = QueryValue("mode")
        Dim strlan1 As String
        strlan1 = CheckLanguage()

        Try

            Exit Sub

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Builds the full settings object in one pass over a single loaded tree, but the wtb pattern,
    ''' the system-block flags and nothing else go through ReadData, which reopens the file. An
    ''' exception at any step, such as a missing section making xmlNode Nothing, skips everything
    ''' after it, and the object comes back filled only up to that point.
    ''' </summary>
    Public Shared Function GetEXEBlockString() As clsIMLockSettings
        Dim xmlNode As Chilkat.Xml = Nothing
        Dim xml As New Chilkat.Xml
        Dim strLang As String
        strLang = CheckLanguage()
        Dim oIMLockSettings As New clsIMLockSettings
        Try
            ' "And" does not short-circuit, so both registry values are read every time; only the
            ' pair "E" and "C" together selects the client file.
            If QueryValue("version") = "E" And QueryValue("mode") = "C" Then
                xml.LoadXmlFile(GlobalSettings.clientxml)
            Else
                xml.LoadXmlFile(GlobalSettings.homeloc)
            End If
            ' Reverses the ZipTree that WriteData applies before saving, so the child contents
            ' read below come back as plain text.
            xml.UnzipTree()
            ' Each lookup passes the current node as the point to search after, so the cursor
            ' moves through the tree from one section to the next instead of restarting at the
            ' top.
            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "application")

            oIMLockSettings.TITLEBlockString = xmlNode.GetChildContent("programtitles")
            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "application")
            oIMLockSettings.RedirectURL = xmlNode.GetChildContent("reseller")
            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "application")
            oIMLockSettings.IsSetToRun = xmlNode.GetChildContent("tlnvt")

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "application")

            ' Both the td and cp switches append the same systemblock entry for the current
            ' language. With programtitles "Chat", both switches "1" and language "9", the tag
            ' read is "g91" and its text is added twice, giving "Chat^X^X" when g91 holds "X".
            If xmlNode.GetChildContent("td") = "1" Then
                If oIMLockSettings.TITLEBlockString = "" Then
                    xmlNode = xml.SearchForTag(xmlNode, "config")
                    xmlNode = xml.SearchForTag(xmlNode, "systemblock")
                    oIMLockSettings.TITLEBlockString = xmlNode.GetChildContent("g" & strLang & "1")
                Else
                    xmlNode = xml.SearchForTag(xmlNode, "config")
                    xmlNode = xml.SearchForTag(xmlNode, "systemblock")
                    oIMLockSettings.TITLEBlockString = oIMLockSettings.TITLEBlockString & "^" & xmlNode.GetChildContent("g" & strLang & "1")
                End If
            End If

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "application")
            If xmlNode.GetChildContent("cp") = "1" Then
                If oIMLockSettings.TITLEBlockString = "" Then
                    xmlNode = xml.SearchForTag(xmlNode, "config")
                    xmlNode = xml.SearchForTag(xmlNode, "systemblock")
                    oIMLockSettings.TITLEBlockString = xmlNode.GetChildContent("g" & strLang & "1")
                Else
                    xmlNode = xml.SearchForTag(xmlNode, "config")
                    xmlNode = xml.SearchForTag(xmlNode, "systemblock")
                    oIMLockSettings.TITLEBlockString = oIMLockSettings.TITLEBlockString & "^" & xmlNode.GetChildContent("g" & strLang & "1")
                End If
            End If

            ' Each blockitem under config/definitions/blocknodes is expected to have type, blocked
            ' and instructions children; a missing child makes FindChild return Nothing and ends
            ' the whole method through the Catch.
            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "definitions")
            xmlNode = xml.SearchForTag(xmlNode, "blocknodes")
            xmlNode = xmlNode.FindChild("blockitem")

            Dim strType As String
            Dim strBlocked As String
            Dim strInstruct As String
            ' Within one pass xmlNode always ends on a direct child of the current blockitem, so
            ' the single GetParent at the bottom returns to the blockitem whichever branch ran.
            ' The loop stops when NextSibling yields Nothing.
            Do Until xmlNode Is Nothing
                xmlNode = xmlNode.FindChild("type")
                strType = xmlNode.Content
                If Trim(strType) = "exe" Then
                    xmlNode = xmlNode.GetParent
                    xmlNode = xmlNode.FindChild("blocked")
                    strBlocked = xmlNode.Content
                    If strBlocked = "1" Then
                        xmlNode = xmlNode.GetParent
                        xmlNode = xmlNode.FindChild("instructions")
                        strInstruct = xmlNode.Content
                        ' The check is on the lowercased text, so "Game" becomes "game.exe",
                        ' "Notepad.EXE" stays as is apart from lowercasing, and any text already
                        ' containing ".exe" anywhere gets no suffix.
                        If InStr(LCase(strInstruct), ".exe") < 1 Then strInstruct = strInstruct & ".exe"

                        If oIMLockSettings.EXEBlockString = "" Then
                            oIMLockSettings.EXEBlockString = LCase(strInstruct)
                        Else
                            oIMLockSettings.EXEBlockString = oIMLockSettings.EXEBlockString & "^" & LCase(strInstruct)
                        End If
                    End If
                ElseIf Trim(strType) = "web" Then
                    ' Web entries keep their case and get no suffix; they go only to
                    ' URLBlockString.
                    xmlNode = xmlNode.GetParent
                    xmlNode = xmlNode.FindChild("blocked")
                    strBlocked = xmlNode.Content
                    If strBlocked = "1" Then
                        xmlNode = xmlNode.GetParent
                        xmlNode = xmlNode.FindChild("instructions")

                        If oIMLockSettings.URLBlockString = "" Then
                            oIMLockSettings.URLBlockString = xmlNode.Content
                        Else
                            oIMLockSettings.URLBlockString = oIMLockSettings.URLBlockString & "^" & xmlNode.Content
                        End If
                    End If

                ElseIf Trim(strType) = "both" Then
                    ' A "both" item's single instructions text is added to the URL list and to the
                    ' title list, but not to the executable list.
                    xmlNode = xmlNode.GetParent
                    xmlNode = xmlNode.FindChild("blocked")
                    strBlocked = xmlNode.Content
                    If strBlocked = "1" Then
                        xmlNode = xmlNode.GetParent
                        xmlNode = xmlNode.FindChild("instructions")
                        If oIMLockSettings.URLBlockString = "" Then
                            oIMLockSettings.URLBlockString = xmlNode.Content
                        Else
                            oIMLockSettings.URLBlockString = oIMLockSettings.URLBlockString & "^" & xmlNode.Content
                        End If

                        If oIMLockSettings.TITLEBlockString = "" Then
                            oIMLockSettings.TITLEBlockString = xmlNode.Content
                        Else
                            oIMLockSettings.TITLEBlockString = oIMLockSettings.TITLEBlockString & "^" & xmlNode.Content
                        End If
                    End If
                End If

                ' The next sibling is processed as a block item whatever its tag, so the
                ' blocknodes section is expected to hold only blockitem elements.
                xmlNode = xmlNode.GetParent
                xmlNode = xmlNode.NextSibling

            Loop

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "application")
            ' The PTB programs are added after the blockitem programs, under the same "^" rule.
            If oIMLockSettings.EXEBlockString = "" Then
                oIMLockSettings.EXEBlockString = xmlNode.GetChildContent("PTB")
            ElseIf xmlNode.GetChildContent("PTB") <> "" Then
                oIMLockSettings.EXEBlockString = oIMLockSettings.EXEBlockString & "^" & xmlNode.GetChildContent("PTB")
            End If
            oIMLockSettings.strAdHocURL = xmlNode.GetChildContent("WTB")
            oIMLockSettings.strNotify = xmlNode.GetChildContent("notify")

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "wtb")
            ' ReadData reopens and unzips the file for this one value; the two SearchForTag calls
            ' before it only move the local cursor.
            oIMLockSettings.gPatternMatch = ReadData("wtb", "patternmatch")

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "titleblock")
            oIMLockSettings.gTitlePMatch = xmlNode.GetChildContent("patternmatch")

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "donotblock")
            oIMLockSettings.gWhiteListPMatch = xmlNode.GetChildContent("patternmatch")
            oIMLockSettings.gDoNotBlockString = xmlNode.GetChildContent("dnbstring")

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "reports")
            oIMLockSettings.gLogpath = xmlNode.GetChildContent("directory")
            oIMLockSettings.gReportFormat = xmlNode.GetChildContent("format")

            Dim strActive As String
            Dim strReadPorn As String
            ' The list starts empty and every active language adds "^" before its text, so the
            ' result always begins with "^" when anything is active. With only english active and
            ' holding "a^b", strPorn becomes "^a^b".
            strActive = ""
            strReadPorn = ""
            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "active")
            strActive = xmlNode.GetChildContent("other")
            If strActive = "1" Then
                xmlNode = xml.SearchForTag(xmlNode, "config")
                xmlNode = xml.SearchForTag(xmlNode, "porn")
                strReadPorn = strReadPorn & "^" & xmlNode.GetChildContent("other")
            End If

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "active")
            strActive = xmlNode.GetChildContent("english")
            If strActive = "1" Then
                xmlNode = xml.SearchForTag(xmlNode, "config")
                xmlNode = xml.SearchForTag(xmlNode, "porn")
                strReadPorn = strReadPorn & "^" & xmlNode.GetChildContent("english")
            End If

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "active")
            strActive = xmlNode.GetChildContent("spanish")
            If strActive = "1" Then
                xmlNode = xml.SearchForTag(xmlNode, "config")
                xmlNode = xml.SearchForTag(xmlNode, "porn")
                strReadPorn = strReadPorn & "^" & xmlNode.GetChildContent("spanish")
            End If

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "active")
            strActive = xmlNode.GetChildContent("portuguese")
            If strActive = "1" Then

                xmlNode = xml.SearchForTag(xmlNode, "config")
                xmlNode = xml.SearchForTag(xmlNode, "porn")
                strReadPorn = strReadPorn & "^" & xmlNode.GetChildContent("portuguese")
            End If

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "active")
            strActive = xmlNode.GetChildContent("italian")
            If strActive = "1" Then
                xmlNode = xml.SearchForTag(xmlNode, "config")
                xmlNode = xml.SearchForTag(xmlNode, "porn")
                strReadPorn = strReadPorn & "^" & xmlNode.GetChildContent("italian")
            End If

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "active")
            strActive = xmlNode.GetChildContent("french")
            If strActive = "1" Then
                xmlNode = xml.SearchForTag(xmlNode, "config")
                xmlNode = xml.SearchForTag(xmlNode, "porn")
                strReadPorn = strReadPorn & "^" & xmlNode.GetChildContent("french")
            End If

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "active")
            strActive = xmlNode.GetChildContent("greek")
            If strActive = "1" Then
                xmlNode = xml.SearchForTag(xmlNode, "config")
                xmlNode = xml.SearchForTag(xmlNode, "porn")
                strReadPorn = strReadPorn & "^" & xmlNode.GetChildContent("greek")
            End If

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "active")
            strActive = xmlNode.GetChildContent("german")
            If strActive = "1" Then
                xmlNode = xml.SearchForTag(xmlNode, "config")
                xmlNode = xml.SearchForTag(xmlNode, "porn")
                strReadPorn = strReadPorn & "^" & xmlNode.GetChildContent("german")
            End If

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "active")
            strActive = xmlNode.GetChildContent("chinese")
            If strActive = "1" Then
                xmlNode = xml.SearchForTag(xmlNode, "config")
                xmlNode = xml.SearchForTag(xmlNode, "porn")
                strReadPorn = strReadPorn & "^" & xmlNode.GetChildContent("chinese")
            End If

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "active")
            strActive = xmlNode.GetChildContent("japanese")
            If strActive = "1" Then
                xmlNode = xml.SearchForTag(xmlNode, "config")
                xmlNode = xml.SearchForTag(xmlNode, "porn")
                strReadPorn = strReadPorn & "^" & xmlNode.GetChildContent("japanese")
            End If

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "active")
            strActive = xmlNode.GetChildContent("turkish")
            If strActive = "1" Then
                xmlNode = xml.SearchForTag(xmlNode, "config")
                xmlNode = xml.SearchForTag(xmlNode, "porn")
                strReadPorn = strReadPorn & "^" & xmlNode.GetChildContent("turkish")
            End If

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "active")
            strActive = xmlNode.GetChildContent("korean")
            If strActive = "1" Then
                xmlNode = xml.SearchForTag(xmlNode, "config")
                xmlNode = xml.SearchForTag(xmlNode, "porn")
                strReadPorn = strReadPorn & "^" & xmlNode.GetChildContent("korean")
            End If

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "active")
            strActive = xmlNode.GetChildContent("arabic")
            If strActive = "1" Then
                xmlNode = xml.SearchForTag(xmlNode, "config")
                xmlNode = xml.SearchForTag(xmlNode, "porn")
                strReadPorn = strReadPorn & "^" & xmlNode.GetChildContent("arabic")
            End If

            ' This inline list differs from GetPornStrings, where an active "other" entry is
            ' stored without a leading "^".
            oIMLockSettings.strPorn = strReadPorn

            ' Must run after the PTB merge: if EXEBlockString is still empty at this point it gets
            ' a filler first entry before the system programs are appended.
            GetWindowsSytemBlocking(oIMLockSettings)

            Dim strFlag As String
            strFlag = ""
            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "reports")
            strFlag = xmlNode.GetChildContent("logblocking")
            ' Only the exact text "1" turns a flag on; "true", " 1" or a missing child all give
            ' False.
            If strFlag = "1" Then
                oIMLockSettings.gBlockReportEnabled = True
            Else
                oIMLockSettings.gBlockReportEnabled = False
            End If
            strFlag = xmlNode.GetChildContent("logwebtitles")
            If strFlag = "1" Then
                oIMLockSettings.gWebReportEnabled = True
            Else
                oIMLockSettings.gWebReportEnabled = False
            End If

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "donotblock")
            strFlag = xmlNode.GetChildContent("blockallother")
            If strFlag = "1" Then
                oIMLockSettings.gBlockAllOthers = True
            Else
                oIMLockSettings.gBlockAllOthers = False
            End If

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "application")
            ' Reads the same notify child that was already stored in strNotify after the PTB
            ' merge.
            oIMLockSettings.strNotify = xmlNode.GetChildContent("notify")

            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, "notifications")
            ' Message tags follow the language code, so language "9" reads g91, g92 and g93 from
            ' the notifications section.
            oIMLockSettings.NotificationMsg1 = xmlNode.GetChildContent("g" & strLang & "1")
            oIMLockSettings.NotificationMsg2 = xmlNode.GetChildContent("g" & strLang & "2")
            oIMLockSettings.NotificationMsg3 = xmlNode.GetChildContent("g" & strLang & "3")

            xml = Nothing

            xmlNode = Nothing
        Catch ex As Exception
            ' No error is reported to the caller; the partly filled object below is returned as if
            ' loading had finished.
            xml = Nothing
            xmlNode = Nothing
        End Try

        Return oIMLockSettings
    End Function

    ''' <summary>
    ''' Builds the same language phrase list as the inline block in GetEXEBlockString, but through
    ''' ReadData, so the file is loaded and unzipped once for every flag and every list read, up to
    ''' 26 times.
    ''' </summary>
    Public Shared Sub GetPornStrings(ByRef oIMLockSettings As clsIMLockSettings)
        ' ReadData already turns its own failures into "", so a missing section simply leaves that
        ' language out and processing goes on.
        On Error Resume Next
        Dim strReadPorn As String
        strReadPorn = ""
        Dim strActive As String
        strActive = ""

        strActive = ReadData("active", "other")
        If strActive = "1" Then
            ' Assigned without a leading "^", so "other" = "a" plus english = "b" gives "a^b",
            ' while english alone gives "^b".
            strReadPorn = ReadData("porn", "other")
        End If

        strActive = ReadData("active", "english")
        If strActive = "1" Then
            strReadPorn = strReadPorn & "^" & ReadData("porn", "english")
        End If

        strActive = ReadData("active", "spanish")
        If strActive = "1" Then
            strReadPorn = strReadPorn & "^" & ReadData("porn", "spanish")
        End If

        strActive = ReadData("active", "portuguese")
        If strActive = "1" Then
            strReadPorn = strReadPorn & "^" & ReadData("porn", "portuguese")
        End If

        strActive = ReadData("active", "italian")
        If strActive = "1" Then
            strReadPorn = strReadPorn & "^" & ReadData("porn", "italian")
        End If

        strActive = ReadData("active", "french")
        If strActive = "1" Then
            strReadPorn = strReadPorn & "^" & ReadData("porn", "french")
        End If

        strActive = ReadData("active", "greek")
        If strActive = "1" Then
            strReadPorn = strReadPorn & "^" & ReadData("porn", "greek")
        End If

        strActive = ReadData("active", "german")
        If strActive = "1" Then
            strReadPorn = strReadPorn & "^" & ReadData("porn", "german")
        End If

        strActive = ReadData("active", "chinese")
        If strActive = "1" Then
            strReadPorn = strReadPorn & "^" & ReadData("porn", "chinese")
        End If

        strActive = ReadData("active", "japanese")
        If strActive = "1" Then
            strReadPorn = strReadPorn & "^" & ReadData("porn", "japanese")
        End If

        strActive = ReadData("active", "turkish")
        If strActive = "1" Then
            strReadPorn = strReadPorn & "^" & ReadData("porn", "turkish")
        End If

        strActive = ReadData("active", "korean")
        If strActive = "1" Then
            strReadPorn = strReadPorn & "^" & ReadData("porn", "korean")
        End If

        strActive = ReadData("active", "arabic")
        If strActive = "1" Then
            strReadPorn = strReadPorn & "^" & ReadData("porn", "arabic")
        End If

        oIMLockSettings.strPorn = strReadPorn

    End Sub

    ''' <summary>
    ''' Appends well-known Windows programs to the executable list according to four application
    ''' flags. Each ReadData call reloads the file, so this costs four separate loads.
    ''' </summary>
    Public Shared Sub GetWindowsSytemBlocking(ByRef oIMLockSettings As clsIMLockSettings)
        Dim strSolitaire, strRegedit, strMsconfig, strTaskmgr As String
        strSolitaire = ReadData("application", "st")
        strRegedit = ReadData("application", "rg")
        strMsconfig = ReadData("application", "msc")
        strTaskmgr = ReadData("application", "tm")
        ' A filler first entry keeps every appended name behind a "^" separator. The list never
        ' starts with an empty element, and after this method it is never empty.
        If oIMLockSettings.EXEBlockString = "" Then
            oIMLockSettings.EXEBlockString = "zzzzzzzz"
        End If
        If strSolitaire = "1" Then
            oIMLockSettings.EXEBlockString = oIMLockSettings.EXEBlockString & "^sol.exe"
        End If
        If strRegedit = "1" Then
            oIMLockSettings.EXEBlockString = oIMLockSettings.EXEBlockString & "^regedit.exe"
        End If
        If strMsconfig = "1" Then
            oIMLockSettings.EXEBlockString = oIMLockSettings.EXEBlockString & "^msconfig.exe"
        End If
        If strTaskmgr = "1" Then
            oIMLockSettings.EXEBlockString = oIMLockSettings.EXEBlockString & "^taskmgr.exe"
        End If
    End Sub

    ''' <summary>
    ''' Returns the text of child strNode inside section strNode1 under config, for example
    ''' ReadData("application", "st"). Any failure, including a missing section or an unreadable
    ''' file, returns "" instead of raising.
    ''' </summary>
    Public Shared Function ReadData(ByVal strNode1 As String, ByVal strNode As String) As String
        Dim xmlNode As Chilkat.Xml = Nothing
        Dim xml As New Chilkat.Xml
        Dim strVal As String
        strVal = ""
        Try
            ' The file choice here must match the one in GetEXEBlockString and WriteData so reads
            ' and writes hit the same file.
            If QueryValue("version") = "E" And QueryValue("mode") = "C" Then
                xml.LoadXmlFile(GlobalSettings.clientxml)
            Else
                xml.LoadXmlFile(GlobalSettings.homeloc)
            End If
            xml.UnzipTree()
            xmlNode = xml.SearchForTag(xmlNode, "config")
            xmlNode = xml.SearchForTag(xmlNode, strNode1)
            ' Only the first strNode1 section found after config is consulted; later sections with
            ' the same tag are ignored.
            strVal = xmlNode.GetChildContent(strNode)
            xmlNode = Nothing
            xml = Nothing
            Return strVal
        Catch ex As Exception
            ' The references are cleared on both paths and nothing is kept between calls, so every
            ' call starts from a fresh load.
            xmlNode = Nothing
            xml = Nothing
            Return strVal
        End Try
    End Function

    ''' <summary>
    ''' Returns the language code used to build tags such as "g91". The registry value "lan" is
    ''' compared as a number, so "0" or "00" both fall back to "9", and any other value is returned
    ''' unchanged.
    ''' </summary>
    Public Shared Function CheckLanguage() As String
        Dim strlan As String
        ' The integer 0 is stored as the text "0"; this value is overwritten by the registry read
        ' on the next line.
        strlan = 0
        strlan = QueryValue("lan")
        If strlan = 0 Then strlan = "9"
        Return strlan
    End Function

    ''' <summary>
    ''' Reads a value under the key path in GlobalSettings.regvalue. Registry.GetValue returns
    ''' Nothing when the value is absent, and the result is converted to String on return.
    ''' </summary>
    Public Shared Function QueryValue(ByVal strSetting) As String
        Return My.Computer.Registry.GetValue(GlobalSettings.regvalue, strSetting, Nothing)
    End Function

    ''' <summary>
    ''' Sets the text of child strNode in section strNode1 under config and saves the file again.
    ''' The tree is zipped first so that the UnzipTree in every reader restores it.
    ''' </summary>
    Public Shared Sub WriteData(ByVal strNode1 As String, ByVal strNode As String, ByVal strValue As String)
        Dim xmlNode As Chilkat.Xml = Nothing
        Dim xml As New Chilkat.Xml
        On Error GoTo catcherror
        If QueryValue("version") = "E" And QueryValue("mode") = "C" Then
            xml.LoadXmlFile(GlobalSettings.clientxml)
        Else
            xml.LoadXmlFile(GlobalSettings.homeloc)
        End If
        xml.UnzipTree()
        xmlNode = xml.SearchForTag(xmlNode, "config")
        xmlNode = xml.SearchForTag(xmlNode, strNode1)
        ' A missing child makes FindChild return Nothing, which jumps to catcherror before
        ' anything is saved, so the file on disk keeps its old content.
        xmlNode.FindChild(strNode).Content = strValue
        xml.ZipTree()
        ' The registry is queried again here, so the save goes to whichever file the "version" and
        ' "mode" values point to at this moment.
        If QueryValue("version") = "E" And QueryValue("mode") = "C" Then
            xml.SaveXml(GlobalSettings.clientxml)
        Else
            xml.SaveXml(GlobalSettings.homeloc)
        End If

' Reached both after a successful save and after any error, so the cleanup below runs in either
' case and no error reaches the caller.
catcherror:
        xmlNode = Nothing
        xml = Nothing
    End Sub

End Class

''' <summary>
''' Shared helpers that expose the settings file locations and the registry key path; three of them
''' forward the GlobalSettings values.
''' </summary>
Public Class clsSettings


    Public Shared Function xmlloc() As String
        Return "C:/ProgramData/iml/iml.xml"
    End Function

    Public Shared Function clientXML() As String
        Return GlobalSettings.clientxml
    End Function

    Public Shared Function homeLoc() As String
        Return GlobalSettings.homeloc
    End Function

    Public Shared Function ShareLoc() As String
        Return "C:/ProgramData/imlshare.xml"
    End Function

    Public Shared Function RegistryLoc() As String
        Return GlobalSettings.regvalue
    End Function

    ''' <summary>
    ''' Same body as clsReadXML.QueryValue, so both return the same value for the same setting name.
    ''' </summary>
    Public Shared Function QueryValue(ByVal strSetting) As String
        Return My.Computer.Registry.GetValue(GlobalSettings.regvalue, strSetting, Nothing)
    End Function

End Class
