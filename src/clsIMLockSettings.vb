''' <summary>
''' The block lists, report settings and current page that the readers fill and the blocker uses.
''' Lists use "^" between entries.
''' </summary>
Public Class clsIMLockSettings
    Public TITLEBlockString As String
    Public RedirectURL As String
    Public IsSetToRun As String
    Public EXEBlockString As String
    Public URLBlockString As String
    Public strAdHocURL As String
    Public strNotify As String
    Public gPatternMatch As String
    Public gTitlePMatch As String
    Public gWhiteListPMatch As String
    Public gDoNotBlockString As String
    Public gLogpath As String
    Public gReportFormat As String
    Public strPorn As String
    Public NotificationMsg1 As String
    Public NotificationMsg2 As String
    Public NotificationMsg3 As String
    Public windowtitle As String
    Public URL As String
    Public gBlockReportEnabled As Boolean
    Public gWebReportEnabled As Boolean
    Public gBlockAllOthers As Boolean
End Class
