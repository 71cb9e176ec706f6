Public Class clsUtils

    ''' <summary>
    ''' True when no report has been sent today: LastRun is missing or of an earlier day.
    ''' </summary>
    Public Shared Function CheckScheduler() As Boolean
        Dim strLastRun As String = clsMSNQPTimers.QueryValue("LastRun")
        Return strLastRun = "" OrElse CDate(strLastRun).Date < Today
    End Function

End Class
