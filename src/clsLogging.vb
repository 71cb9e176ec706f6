''' <summary>
''' Appends "time,text" lines to the reports in gLogpath: the day's blocked pages (_Blocked) and
''' visited pages (_Web), which SendReportMail picks up, and the error log.
''' </summary>
Public Class clsLogging

    Public Shared Sub LogBlocking2(ByVal strText As String, ByVal oIMLockSettings As clsIMLockSettings)
        If oIMLockSettings.gBlockReportEnabled Then
            AppendLine(oIMLockSettings.gLogpath, Format(Now, "yyyyMMdd") & "_Blocked." & oIMLockSettings.gReportFormat, strText)
        End If
    End Sub

    Public Shared Sub LogWebTitles(ByVal strText As String, ByVal oIMLockSettings As clsIMLockSettings)
        If oIMLockSettings.gWebReportEnabled Then
            AppendLine(oIMLockSettings.gLogpath, Format(Now, "yyyyMMdd") & "_Web." & oIMLockSettings.gReportFormat, strText)
        End If
    End Sub

    Public Shared Sub ErrorLog(ByVal strText As String, ByVal oIMLockSettings As clsIMLockSettings)
        AppendLine(oIMLockSettings.gLogpath, "errors.log", strText)
    End Sub

    Private Shared Sub AppendLine(ByVal strPath As String, ByVal strFile As String, ByVal strText As String)
        System.IO.Directory.CreateDirectory(strPath)
        System.IO.File.AppendAllText(System.IO.Path.Combine(strPath, strFile), Now & "," & strText & vbCrLf)
    End Sub

End Class
