Imports System.IO
Imports libBIMLClient.modGlobalSettings.GlobalSettings
Imports Chilkat
Public Class clsMSNQPTimers
    ' The daily report and the settings sync run on these, from the moment the class is created.
    Private WithEvents tmrCheckStart As New System.Timers.Timer(30000) With {.Enabled = True}
    Private WithEvents tmrNetwork As New System.Timers.Timer(30000) With {.Enabled = True}

    Public Shared Function QueryValue(ByVal strSetting) As String
        Dim Val As Object
        Val = My.Computer.Registry.GetValue(GlobalSettings.regvalue, strSetting, Nothing)
        Return Val
    End Function

    Sub Timer_Timer(ByVal oIMLockSettings As Object)
        On Error Resume Next
        Dim strVval As String = QueryValue("uninstall")

        Dim struninstall As String = ReadData("uninstall", "enabled")
        If struninstall = "1" Or strVval = "1" Then
            Exit Sub
        End If

        Dim oMSNSnanog As clsIMLockSettings = oIMLockSettings
        clsReadXML.ProcessRun(oMSNSnanog)
        oIMLockSettings = oMSNSnanog
    End Sub

    Private Sub tmrCheckStart_Timer() Handles tmrCheckStart.Elapsed
        Dim nxtday As Boolean
        Dim tstim As String
        Dim stsend As String
        Dim tnowtim As String
        Dim jump As Integer
        Dim diff As Integer
        Dim tnow As String
        Dim stSeg As String
        Dim strVval As String = QueryValue("uninstall")
        If strVval = "1" Then Exit Sub

        nxtday = clsUtils.CheckScheduler()
        tstim = ReadData("emailreports", "time")
        stsend = ReadData("emailreports", "send")
        If stsend = "1" Then
            If Hour(Now) = CInt(Left(tstim, 2)) Then

                If Minute(Now) = CInt(Right(tstim, 2)) Or Minute(Now) = CInt(Right(tstim, 2)) + 1 Then
                    If DateDiff("n", QueryValue("LastRun"), Now) > 10 Then
                        SendReportMail()
                        My.Computer.Registry.SetValue(GlobalSettings.regvalue, "LastRun", Now)
                    End If
                End If
            End If
        End If
    End Sub

    Sub SendReportMail()

        Dim files() As System.IO.FileInfo
        Dim oFileInfo As System.IO.FileInfo
        Dim mailman As New Chilkat.MailMan
        On Error Resume Next

        Dim webatt As Boolean
        Dim attach As Integer
        Dim strBlockedAtt As Boolean
        Dim strWebFilesAtt As Boolean
        Dim bodyHtm As String
        Dim bodytxt As String
        Dim attachments As String

        Dim attachment As String
        Dim c As Boolean
        Dim xo As Boolean
        Dim strReports As String
        Dim strEmailaddress As String
        Dim strBlocked As String

        Dim strEmail As String
        Dim strUseR As String
        Dim intReturnValue As Object
        Dim email As Object
        Dim strPath As String

        Dim success As Boolean
        Dim strResponse As String
        webatt = False
        strReports = ReadData("reports", "directory")
        strPath = strReports
        strEmailaddress = ReadData("emailreports", "email")
        strEmail = strEmailaddress
        strBlocked = ReadData("emailreports", "blockedreport")
        If strBlocked = "1" Then
            strBlockedAtt = True
        Else
            strBlockedAtt = False
        End If

        strUseR = ReadData("emailreports", "usereport")
        If strUseR = "1" Then
            strWebFilesAtt = True
        Else
            strWebFilesAtt = False
        End If
        bodyHtm = ReportHTML()
        bodytxt = ReportEmailText()
        mailman.UnlockComponent("CHILKAT_MAIL_UNLOCK_CODE")
        mailman.SmtpHost = ReadData("smtp", "server")
        mailman.SmtpUsername = ReadData("smtp", "uid")
        mailman.SmtpPassword = ReadData("smtp", "pw")
        mailman.SmtpPort = ReadData("smtp", "port")
        mailman.ConnectTimeout = 5
        Dim email2 = New Chilkat.Email

        email2.Subject = "IM Lock Report"
        email2.SetHtmlBody(bodyHtm)
        email2.AddPlainTextAlternativeBody(bodytxt)

        email2.AddTo(strEmail, strEmail)
        email2.FromAddress = "reports@imlock.example"
        email2.FromName = "IM Lock"

        Dim thefolder As New DirectoryInfo(strPath)
        files = thefolder.GetFiles

        For Each oFileInfo In files


            If strWebFilesAtt Then
                If InStr(oFileInfo.Name, "_Web") Then

                    If DateDiff("d", oFileInfo.LastWriteTime(), Now()) < 1.1 Then
                        attachment = email2.AddFileAttachment(strPath & "\" & oFileInfo.Name)
                        webatt = True

                    End If

                End If
            End If

            If strBlockedAtt Then
                If InStr(oFileInfo.Name, "_Blocked") Then

                    If DateDiff("d", oFileInfo.LastWriteTime(), Now()) < 1.1 Then
                        attachment = email2.AddFileAttachment(strPath & "\" & oFileInfo.Name)
                        webatt = True

                    End If
                End If
            End If
        Next

        If webatt Then
            email2.ZipAttachments("report.zip")
        Else
            email2.SetHtmlBody("No Activity For This Period:   " & vbCrLf & Date.Now.AddDays(-1).ToString & " - " & Now().Date.ToString)
            email2.AddPlainTextAlternativeBody("No Activity For This Period:   " & vbCrLf & Date.Now.AddDays(-1).ToString & " - " & Now().Date.ToString)

        End If

        email = mailman.SendEmail(email2)
        If email = 0 Then

        End If

        mailman = Nothing
        email2 = Nothing
    End Sub


    Public Function ReportHTML() As String

        Dim strHTML As String
        On Error Resume Next
        strHTML = ""
        strHTML = strHTML & "<p><font face=" & Chr(34) & "Arial" & Chr(34) & "size=" & Chr(34) & "2" & Chr(34) & ">"
        strHTML = strHTML & "Hello,<br>" & vbCrLf & "<br>" & vbCrLf & "Thank you for using IM Lock Software. The report you requested<br>" & vbCrLf
        strHTML = strHTML & "is attached to this message in Zip file format.&nbsp;<br>" & vbCrLf & "<br>" & vbCrLf
        strHTML = strHTML & "--------------------------------------------<br>" & vbCrLf
        strHTML = strHTML & "<font color=" & Chr(34) & "#0000FF" & Chr(34) & ">Your Report Details</font><br>" & vbCrLf
        strHTML = strHTML & "--------------------------------------------<br>" & vbCrLf
        strHTML = strHTML & "Scheduled to run: Every day<br>" & vbCrLf
        strHTML = strHTML & "Time: " & Now & "<br>" & vbCrLf & "<br>" & vbCrLf
        strHTML = strHTML & "To open your report:<br>" & vbCrLf & "<br>" & vbCrLf
        strHTML = strHTML & "1. Be sure that you already have a Zip utility installed on your<br>" & vbCrLf & "computer.<br>" & vbCrLf
        strHTML = strHTML & "2. Open your report file from within this message by double-clicking<br>" & vbCrLf & "the file in your e-mail program. You can also download the attachment<br>" & vbCrLf
        strHTML = strHTML & "to a location on your computer, locate the file, and open it by<br>" & vbCrLf & "double-clicking on the file.<br>" & vbCrLf & "<br>" & vbCrLf
        strHTML = strHTML & "To run a new report or manage your report settings, please log in to<br>"
        strHTML = strHTML & vbCrLf & "IM Lock Control Panel, Email Reports Tab.<br>" & vbCrLf & "<br>" & vbCrLf
        strHTML = strHTML & "<span style=" & Chr(34) & "background-color: #C0C0C0" & Chr(34) & ">You can visit IM Lock on the web:<br>" & vbCrLf

        strHTML = strHTML & "<a href=" & Chr(34) & "http://www.imlock.example" & Chr(34) & ">http://www.imlock.example</a><br>" & vbCrLf & "<br>" & vbCrLf
        strHTML = strHTML & "<b>Email: support@imlock.example</b></span><br>" & vbCrLf & "<br>" & vbCrLf & "Sincerely,<br>" & vbCrLf & "<br>" & vbCrLf
        strHTML = strHTML & "IM Lock Software<br>" & vbCrLf & "------------------------</font></p>"

        Return strHTML
    End Function
    Public Function ReportEmailText() As String

        Dim strHTML As String

        strHTML = ""

        strHTML = "Hello,"
        strHTML = strHTML & vbCrLf & vbCrLf
        strHTML = strHTML & "Thank you for using IM Lock Software. The report you requested is attached to this message in Zip file format."
        strHTML = strHTML & vbCrLf & vbCrLf
        strHTML = strHTML & "--------------------------------------------"
        strHTML = strHTML & vbCrLf

        strHTML = strHTML & "Your Report Details"
        strHTML = strHTML & vbCrLf
        strHTML = strHTML & "--------------------------------------------"
        strHTML = strHTML & vbCrLf
        strHTML = strHTML & "Scheduled to run: Every Day"
        strHTML = strHTML & vbCrLf
        strHTML = strHTML & "Time:  " & Now & vbCrLf & vbCrLf
        strHTML = strHTML & "To open your report:"
        strHTML = strHTML & vbCrLf
        strHTML = strHTML & "1. Be sure that you already have a Zip utility installed on your computer."
        strHTML = strHTML & vbCrLf
        strHTML = strHTML & "2. Open your report file from within this message by double-clicking"
        strHTML = strHTML & vbCrLf
        strHTML = strHTML & "the file in your e-mail program. You can also download the attachment"
        strHTML = strHTML & vbCrLf
        strHTML = strHTML & "to a location on your computer, locate the file, and open it by"
        strHTML = strHTML & vbCrLf
        strHTML = strHTML & "double-clicking on the file." & vbCrLf & vbCrLf
        strHTML = strHTML & "To run a new report or manage your report settings, please log in to"
        strHTML = strHTML & vbCrLf & "IM Lock Control Panel, Email Reports Tab." & vbCrLf
        strHTML = strHTML & "You can visit IM Lock on the web:"
        strHTML = strHTML & vbCrLf & vbCrLf


        strHTML = strHTML & "http://www.imlock.example" & vbCrLf & vbCrLf
        strHTML = strHTML & "Email: support@ imlock.example" & vbCrLf
        strHTML = strHTML & "Sincerely,"
        strHTML = strHTML & vbCrLf
        strHTML = strHTML & vbCrLf & "IM Lock Software" & vbCrLf
        strHTML = strHTML & vbCrLf & "------------------------"
        Return strHTML
    End Function

    Public Shared Function ReadData(ByVal strNode1 As String, ByVal strNode As String) As String
        Dim xmlSettings As New Chilkat.Xml
        Dim ConfigNode As New Chilkat.Xml
        Dim nodeContent As String
        Dim FindNode As String
        Dim strVal As String

        nodeContent = ""
        Try
            If QueryValue("version") = "E" And QueryValue("mode") = "C" Then
                xmlSettings.LoadXmlFile(clientxml)
            Else
                xmlSettings.LoadXmlFile(homeloc)
            End If
            xmlSettings.UnzipTree()
            ConfigNode = xmlSettings.SearchForTag(ConfigNode, "config")
            ConfigNode = xmlSettings.SearchForTag(ConfigNode, strNode1)
            nodeContent = ConfigNode.GetChildContent(strNode)

            ConfigNode = Nothing
            xmlSettings = Nothing
        Catch ex As Exception
            ConfigNode = Nothing
            xmlSettings = Nothing
            Return nodeContent
        End Try

        Return nodeContent

    End Function
    Public Sub CheckForDelete()
        Dim ldatadir As String
        ldatadir = Environment.SystemDirectory

        Dim strDscrvr64 As String
        Dim strDscrvr32 As String
        Dim strSev As String
        Dim strDatadir As String
        Dim strLocalsetupdir As String
        Dim exists As Boolean
        Dim strInstallDir As String
        Try
            exists = System.IO.Directory.Exists("C:/windows/SYSWOW64")

            If exists Then


                ldatadir = sys64
                strInstallDir = installdir64

            Else

                ldatadir = sys32
                strInstallDir = installdir32

            End If

            exists = System.IO.Directory.Exists(strInstallDir)

            If Not exists Then
                System.IO.Directory.CreateDirectory(strInstallDir)
            End If

            exists = IO.File.Exists(strInstallDir & "imlock.exe")
            If Not exists Then

                FileCopy(ldatadir & "imlock.exe", strInstallDir & "imlock.exe")
            End If
            If ReadData("application", "version") = "E" And QueryValue("mode") = "C" Then
                If Not IO.File.Exists(clientxml) Then
                    System.IO.File.Copy(ldatadir & "winiml.dat", clientxml)
                End If
                If Not IO.File.Exists(ldatadir & "iml.xml") Then
                    System.IO.File.Copy(clientxml, ldatadir & "iml.xml")
                End If
                If Not IO.File.Exists(homeloc) Then
                    System.IO.File.Copy(ldatadir & "winiml.dat", homeloc)
                End If
                If Not IO.File.Exists(ldatadir & "iml.xml") Then
                    System.IO.File.Copy(homeloc, ldatadir & "iml.xml")
                End If
            Else

                If Not IO.File.Exists(homeloc) Then
                    System.IO.File.Copy(ldatadir & "winiml.dat", homeloc)
                End If
                If Not IO.File.Exists(ldatadir & "iml.xml") Then
                    System.IO.File.Copy(homeloc, ldatadir & "iml.xml")
                End If

                If Not IO.File.Exists(homeloc) Then
                    System.IO.File.Copy(ldatadir & "winiml.dat", homeloc)
                End If
                If Not IO.File.Exists(ldatadir & "iml.xml") Then
                    System.IO.File.Copy(homeloc, ldatadir & "iml.xml")
                End If
            End If

            exists = IO.File.Exists(strInstallDir & "dsrviml.exe")
            If Not exists Then
                System.IO.File.Copy(ldatadir & "dsrviml.exe", strInstallDir & "dsrviml.exe")
            End If
            exists = IO.File.Exists(strInstallDir & "qimlsrv.exe")
            If Not exists Then
                System.IO.File.Copy(ldatadir & "qimlsrv.exe", strInstallDir & "qimlsrv.exe")
            End If
            exists = IO.File.Exists(ldatadir & "dsrviml.exe")
            If Not exists Then
                System.IO.File.Copy(strInstallDir & "dsrviml.exe", ldatadir & "dsrviml.exe")
            End If
            exists = IO.File.Exists(ldatadir & "qimlsrv.exe")
            If Not exists Then
                System.IO.File.Copy(strInstallDir & "qimlsrv.exe", ldatadir & "qimlsrv.exe")
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Sub tmrNetwork_Tick() Handles tmrNetwork.Elapsed

        Dim ttg As Object
        On Error Resume Next
        Dim d As Object
        Dim t As Object
        Dim getnow As Object
        Dim shrd As String = ""
        Dim version As String = ReadData("application", "version")
        Dim strVal As String = QueryValue("uninstall")
        Dim xmld As String
        If strVal = "1" Then Exit Sub
        Dim shrdt As String
        Dim success As Boolean
        Dim versiontype As String
        strVal = "0"
        Dim strOffline As String
        Dim strSite As String
        Dim strMode As String
        Dim strYear As String
        Dim strSerial As String
        Dim increment As Object
        Dim rate As Object
        Dim strTag As String
        Dim strLine As String

        strOffline = ReadData("networking", "offline")
        strYear = QueryValue("year")
        strMode = QueryValue("mode")
        strSite = QueryValue("url")
        strLine = QueryValue("path")
        strLine = Replace(strLine, vbLf, "")
        strLine = Replace(strLine, vbCr, "")
        strTag = QueryValue("Internet")

        strSerial = QueryValue("serial")
        strVal = "0"
        strOffline = ReadData("networking", "offline")
        strYear = QueryValue("year")
        strMode = QueryValue("mode")
        strSite = QueryValue("url")
        strLine = QueryValue("path")

        strTag = QueryValue("Internet")
        strSerial = QueryValue("serial")
        rate = QueryValue("rate")
        increment = QueryValue("increment")

        If tag = "" Then tag = Now
        If version = "E" Then
            If strMode = "C" Then
                If Not strTag = "1" Then
                    If File.Exists(clientxml) Then
                        xmld = FileDateTime(clientxml)
                    End If
                    If File.Exists(clsSettings.ShareLoc()) Then
                        shrd = FileDateTime(clsSettings.ShareLoc())
                    Else
                        If strOffline = "1" Then
                        End If
                    End If
                    If File.Exists(clsSettings.ShareLoc()) Then
                        shrdt = System.IO.File.GetLastWriteTime(clsSettings.ShareLoc())
                        If Not xmld = shrdt Then
                            FileCopy(strLine, clientxml)
                        End If
                    End If

                Else
                    If CDate(tag) < Now Then
                        ttg = DateAdd(increment, CDbl(rate), Now)
                        tag = ttg
                        success = DownloadURL(strSite)
                    End If
                End If
            End If
        End If
    End Sub

    Public Function DownloadURL(ByVal strURL As String) As Boolean

        Dim http As New Chilkat.Http
        Dim success As Boolean
        Dim strValid As Boolean
        Dim reqstr As String

        On Error Resume Next
        Dim status As Long


        success = http.UnlockComponent("CHILKAT_HTTP_UNLOCK_CODE")
        status = success
        If status = 0 Then
            DownloadURL = False
            Exit Function

        End If
        strValid = CheckValidURL(strURL)
        If strValid Then
            success = http.Download(strURL, clientxml)
            status = success
            If status = 0 Then
                DownloadURL = False
                Exit Function

            End If
            DownloadURL = True
        End If
    End Function
    Public Shared Function CheckValidURL(ByVal strURL As String) As Boolean
        Dim http As New Chilkat.Http
        Dim success As Boolean
        Dim reqstr As String
        Dim strDT As String
        Dim status As Long
        On Error Resume Next

        If InStr(strURL, "iml.xml") = 0 Then
            CheckValidURL = False
            Exit Function

        End If
        If InStr(strURL, "http://") = 0 Then
            CheckValidURL = False
            Exit Function

        End If

        success = http.UnlockComponent("CHILKAT_HTTP_UNLOCK_CODE")
        status = success
        If status = 0 Then
            CheckValidURL = False
            Exit Function

        End If

        reqstr = http.QuickGetStr(strURL)
        status = http.LastStatus
        If status = 200 Then


            CheckValidURL = True

        Else

            CheckValidURL = False

        End If
    End Function


End Class
