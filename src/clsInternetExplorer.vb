Imports SHDocVw


 
Public Class clsInternetExplorer

 Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As Long) As Long
 Declare Function ShowWindow Lib "user32" (ByVal hWnd As Long, ByVal nCmdShow As Long) As Long

 Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    Public Const SW_SHOWNORMAL As Long = 1


    <System.Runtime.InteropServices.DllImportAttribute("user32.dll", EntryPoint:="SetWindowPos", SetLastError:=True)> _
    Private Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Boolean
    End Function

    Private Shared ReadOnly HWND_TOPMOST As New IntPtr(-1)
    Private Shared ReadOnly HWND_NOTOPMOST As New IntPtr(-2)
    Private Const SWP_NOSIZE As Integer = &H1
    Private Const SWP_NOMOVE As Integer = &H2

    Public Shared Sub getAllRunningIEURLs(ByVal oIMLockSettings As clsIMLockSettings)
        Try
            ' read all intenet explorer urls and extract IM Servicename
            Dim ShellWindowsCLSID As New Guid("9BA05972-F6A8-11CF-A442-00A0C90A8F39")
            Dim shellType As Type = Type.GetTypeFromCLSID(ShellWindowsCLSID)
            Dim shellWindows As SHDocVw.ShellWindows = Activator.CreateInstance(shellType)
            ' ShellWindows also lists other shell windows, so only those whose executable path
            ' contains iexplore.exe are checked, compared in lower case.
            For Each ieWindow As SHDocVw.InternetExplorer In shellWindows
                Try
                    If InStr(LCase(ieWindow.FullName), "iexplore.exe") > 0 Then
                        ' The shared settings object is overwritten for each window so the blocker,
                        ' the log and the notification see the current page. After the loop it holds
                        ' the last window's values.
                        oIMLockSettings.windowtitle = ieWindow.LocationName
                        oIMLockSettings.URL = ieWindow.LocationURL
                        If clsIMLBlocker.BlockIMURLS(oIMLockSettings, "Internet Explorer") Then
                            ' An empty RedirectURL falls back to the default notice page.
                            If oIMLockSettings.RedirectURL <> "" Then
                                ieWindow.Navigate(oIMLockSettings.RedirectURL)
                            Else
                                ieWindow.Navigate("http://www.redirect-notice.example")
                            End If
                            clsLogging.LogBlocking2(oIMLockSettings.windowtitle & ", " & oIMLockSettings.URL & ",Internet Explorer", oIMLockSettings)
                            clsIMLBlocker.ShowNotification(oIMLockSettings)
                        End If
                    End If
                Catch ex As Exception
                    ' A window that fails, such as one closed during the loop, is logged and skipped,
                    ' so the other windows are still checked.
                    clsLogging.ErrorLog("Internet Explorer " & ex.Message, oIMLockSettings)
                End Try
            Next

        Catch ex As Exception
            ' An error outside a single window, such as failing to list them, ends this call. The
            ' message box is modal, so the log is written only after it is dismissed.
            MsgBox(ex.Message)
            clsLogging.ErrorLog("Internet Explorer " & ex.Message, oIMLockSettings)
        End Try

    End Sub


    Public Function MakeTopMost()

    End Function

    Public Function MakeNormal()


    End Function

    ''' <summary>
    ''' Shows, for each matching window, where iexplore.exe appears in its path. Nothing is blocked
    ''' here.
    ''' </summary>
    Public Shared Sub TestMe()
        Try
            ' read all intenet explorer urls and extract IM Servicename
            Dim ShellWindowsCLSID As New Guid("9BA05972-F6A8-11CF-A442-00A0C90A8F39")
            Dim shellType As Type = Type.GetTypeFromCLSID(ShellWindowsCLSID)
            Dim shellWindows As SHDocVw.ShellWindows = Activator.CreateInstance(shellType)
            For Each ieWindow As SHDocVw.InternetExplorer In shellWindows
                If InStr(LCase(ieWindow.FullName), "iexplore.exe") > 0 Then
                    MsgBox(InStr(LCase(ieWindow.FullName), "iexplore.exe"))
                End If
            Next

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

End Class
