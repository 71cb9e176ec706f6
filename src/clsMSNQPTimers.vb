Imports System.IO
Imports libBIMLClient.modGlobalSettings.GlobalSettings
Imports Chilkat
Public Class clsMSNQPTimers
    ' The daily report and the settings sync run on these, from the moment the class is created.
    Private WithEvents tmrCheckStart As New System.Timers.Timer(30000) With {.Enabled = True}
    Private WithEvents tmrNetwork As New System.Timers.Timer(30000) With {.Enabled = True}

    Public Shared Function QueryValue(ByVal strSetting) As String
        Return My.Computer.Registry.GetValue(GlobalSettings.regvalue, strSetting, Nothing)
    End Function

    Sub Timer_Timer(ByVal oIMLockSettings As Object)
        On Error Resume Next
        Dim strRegUninstall As String = QueryValue("uninstall")

        Dim struninstall As String = ReadData("uninstall", "enabled")
        If struninstall = "1" Or strRegUninstall = "1" Then
            Exit Sub
        End If

        clsReadXML.ProcessRun(oIMLockSettings)
    End Sub

    Private Sub tmrCheckStart_Timer() Handles tmrCheckStart.Elapsed
        Dim nxtday As Boolean
        Dim strSendTime As String
        Dim strSend As String
        Dim strRegUninstall As String = QueryValue("uninstall")
        If strRegUninstall = "1" Then Exit Sub

        nxtday = clsUtils.CheckScheduler()
        strSendTime = ReadData("emailreports", "time")
        strSend = ReadData("emailreports", "send")
        If strSend = "1" Then
            If Hour(Now) = CInt(Left(strSendTime, 2)) Then

                If Minute(Now) = CInt(Right(strSendTime, 2)) Or Minute(Now) = CInt(Right(strSendTime, 2)) + 1 Then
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

        Dim attached As Boolean
        Dim blockedAtt As Boolean
        Dim webFilesAtt As Boolean
        Dim bodyHtm As String
        Dim bodytxt As String

        Dim strBlocked As String

        Dim strEmail As String
        Dim strUseR As String
        Dim strPath As String

        attached = False
        strPath = ReadData("reports", "directory")
        strEmail = ReadData("emailreports", "email")
        strBlocked = ReadData("emailreports", "blockedreport")
        If strBlocked = "1" Then
            blockedAtt = True
        Else
            blockedAtt = False
        End If

        strUseR = ReadData("emailreports", "usereport")
        If strUseR = "1" Then
            webFilesAtt = True
        Else
            webFilesAtt = False
        End If
        bodyHtm = ReportHTML()
        bodytxt = ReportEmailText()
        mailman.UnlockComponent("CHILKAT_MAIL_UNLOCK_CODE")
        mailman.SmtpHost = ReadData("smtp", "server")
        mailman.SmtpUsername = ReadData("smtp", "uid")
        mailman.SmtpPassword = ReadData("smtp", "pw")
        mailman.SmtpPort = ReadData("smtp", "port")
        mailman.ConnectTimeout = 5
        Dim email As New Chilkat.Email

        email.Subject = "IM Lock Report"
        email.SetHtmlBody(bodyHtm)
        email.AddPlainTextAlternativeBody(bodytxt)

        email.AddTo(strEmail, strEmail)
        email.FromAddress = "reports@imlock.example"
        email.FromName = "IM Lock"

        Dim thefolder As New DirectoryInfo(strPath)
        files = thefolder.GetFiles

        For Each oFileInfo In files


            If webFilesAtt Then
                If InStr(oFileInfo.Name, "_Web") Then

                    If DateDiff("d", oFileInfo.LastWriteTime(), Now()) < 1.1 Then
                        email.AddFileAttachment(strPath & "\" & oFileInfo.Name)
                        attached = True

                    End If

                End If
            End If

            If blockedAtt Then
                If InStr(oFileInfo.Name, "_Blocked") Then

                    If DateDiff("d", oFileInfo.LastWriteTime(), Now()) < 1.1 Then
                        email.AddFileAttachment(strPath & "\" & oFileInfo.Name)
                        attached = True

                    End If
                End If
            End If
        Next

        If attached Then
            email.ZipAttachments("report.zip")
        Else
            email.SetHtmlBody("No Activity For This Period:   " & vbCrLf & Date.Now.AddDays(-1).ToString & " - " & Now().Date.ToString)
            email.AddPlainTextAlternativeBody("No Activity For This Period:   " & vbCrLf & Date.Now.AddDays(-1).ToString & " - " & Now().Date.ToString)

        End If

        mailman.SendEmail(email)

        mailman = Nothing
        email = Nothing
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

        Dim strText As String

        strText = "Hello,"
        strText = strText & vbCrLf & vbCrLf
        strText = strText & "Thank you for using IM Lock Software. The report you requested is attached to this message in Zip file format."
        strText = strText & vbCrLf & vbCrLf
        strText = strText & "--------------------------------------------"
        strText = strText & vbCrLf

        strText = strText & "Your Report Details"
        strText = strText & vbCrLf
        strText = strText & "--------------------------------------------"
        strText = strText & vbCrLf
        strText = strText & "Scheduled to run: Every Day"
        strText = strText & vbCrLf
        strText = strText & "Time:  " & Now & vbCrLf & vbCrLf
        strText = strText & "To open your report:"
        strText = strText & vbCrLf
        strText = strText & "1. Be sure that you already have a Zip utility installed on your computer."
        strText = strText & vbCrLf
        strText = strText & "2. Open your report file from within this message by double-clicking"
        strText = strText & vbCrLf
        strText = strText & "the file in your e-mail program. You can also download the attachment"
        strText = strText & vbCrLf
        strText = strText & "to a location on your computer, locate the file, and open it by"
        strText = strText & vbCrLf
        strText = strText & "double-clicking on the file." & vbCrLf & vbCrLf
        strText = strText & "To run a new report or manage your report settings, please log in to"
        strText = strText & vbCrLf & "IM Lock Control Panel, Email Reports Tab." & vbCrLf
        strText = strText & "You can visit IM Lock on the web:"
        strText = strText & vbCrLf & vbCrLf


        strText = strText & "http://www.imlock.example" & vbCrLf & vbCrLf
        strText = strText & "Email: support@ imlock.example" & vbCrLf
        strText = strText & "Sincerely,"
        strText = strText & vbCrLf
        strText = strText & vbCrLf & "IM Lock Software" & vbCrLf
        strText = strText & vbCrLf & "------------------------"
        Return strText
    End Function

    Public Shared Function ReadData(ByVal strNode1 As String, ByVal strNode As String) As String
        Dim xmlSettings As New Chilkat.Xml
        Dim ConfigNode As New Chilkat.Xml
        Dim nodeContent As String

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

        On Error Resume Next
        Dim shareDate As String = ""
        Dim version As String = ReadData("application", "version")
        Dim strRegUninstall As String = QueryValue("uninstall")
        Dim xmlDate As String
        If strRegUninstall = "1" Then Exit Sub
        Dim shareTime As String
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
                        xmlDate = FileDateTime(clientxml)
                    End If
                    If File.Exists(clsSettings.ShareLoc()) Then
                        shareDate = FileDateTime(clsSettings.ShareLoc())
                    Else
                        If strOffline = "1" Then
                        End If
                    End If
                    If File.Exists(clsSettings.ShareLoc()) Then
                        shareTime = System.IO.File.GetLastWriteTime(clsSettings.ShareLoc())
                        If Not xmlDate = shareTime Then
                            FileCopy(strLine, clientxml)
                        End If
                    End If

                Else
                    If CDate(tag) < Now Then
                        tag = DateAdd(increment, CDbl(rate), Now)
                        DownloadURL(strSite)
                    End If
                End If
            End If
        End If
    End Sub

    Public Function DownloadURL(ByVal strURL As String) As Boolean

        Dim http As New Chilkat.Http
        Dim success As Boolean
        Dim strValid As Boolean

        On Error Resume Next


        success = http.UnlockComponent("CHILKAT_HTTP_UNLOCK_CODE")
        If Not success Then
            DownloadURL = False
            Exit Function

        End If
        strValid = CheckValidURL(strURL)
        If strValid Then
            success = http.Download(strURL, clientxml)
            If Not success Then
                DownloadURL = False
                Exit Function

            End If
            DownloadURL = True
        End If
    End Function
    Public Shared Function CheckValidURL(ByVal strURL As String) As Boolean
        Dim http As New Chilkat.Http
        Dim success As Boolean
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
        If Not success Then
            CheckValidURL = False
            Exit Function

        End If

        http.QuickGetStr(strURL)
        If http.LastStatus = 200 Then


            CheckValidURL = True

        Else

            CheckValidURL = False

        End If
    End Function


End Class
