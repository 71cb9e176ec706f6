''' <summary>
''' Decides whether the page in windowtitle and URL is blocked, and tells the user.
''' </summary>
Public Class clsIMLBlocker

    ''' <summary>
    ''' The whitelist wins; then block-all-others; then the URL, title and keyword lists.
    ''' </summary>
    Public Shared Function BlockIMURLS(ByVal oIMLockSettings As clsIMLockSettings, ByVal strBrowser As String) As Boolean
        With oIMLockSettings
            clsLogging.LogWebTitles(.windowtitle & ", " & .URL & "," & strBrowser, oIMLockSettings)
            If ListMatches(.gDoNotBlockString, .gWhiteListPMatch, .windowtitle) Or ListMatches(.gDoNotBlockString, .gWhiteListPMatch, .URL) Then
                Return False
            End If
            If .gBlockAllOthers Then Return True
            Return ListMatches(.URLBlockString, .gPatternMatch, .URL) Or ListMatches(.strAdHocURL, .gPatternMatch, .URL) _
                Or ListMatches(.TITLEBlockString, .gTitlePMatch, .windowtitle) _
                Or ListMatches(.strPorn, "0", .windowtitle) Or ListMatches(.strPorn, "0", .URL)
        End With
    End Function

    ''' <summary>
    ''' Whether an entry of the "^" list matches strText, ignoring case: with strPatternMatch "1"
    ''' as a Like pattern over the whole text, else anywhere in it. Empty entries match nothing.
    ''' </summary>
    Private Shared Function ListMatches(ByVal strList As String, ByVal strPatternMatch As String, ByVal strText As String) As Boolean
        For Each strEntry As String In Split(strList, "^")
            If strEntry <> "" Then
                If strPatternMatch = "1" Then
                    If LCase(strText) Like LCase(strEntry) Then Return True
                ElseIf InStr(strText, strEntry, CompareMethod.Text) > 0 Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Public Shared Sub ShowNotification(ByVal oIMLockSettings As clsIMLockSettings)
        If oIMLockSettings.strNotify = "1" Then
            MsgBox(oIMLockSettings.NotificationMsg1 & vbCrLf & oIMLockSettings.NotificationMsg2 & vbCrLf & oIMLockSettings.NotificationMsg3)
        End If
    End Sub

End Class
