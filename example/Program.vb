''' <summary>
''' Loads the settings, checks the window title and URL given as arguments, then leaves the report
''' and sync timers running until Enter is pressed.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim oIMLockSettings As clsIMLockSettings = clsReadXML.GetEXEBlockString()
        Console.WriteLine("Programs: " & oIMLockSettings.EXEBlockString)
        Console.WriteLine("Web: " & oIMLockSettings.URLBlockString)
        Console.WriteLine("Titles: " & oIMLockSettings.TITLEBlockString)
        oIMLockSettings.windowtitle = args(0)
        oIMLockSettings.URL = args(1)
        Console.WriteLine(If(clsIMLBlocker.BlockIMURLS(oIMLockSettings, "example"), "blocked", "allowed"))

        Dim oTimers As New clsMSNQPTimers
        Console.WriteLine("The report and sync timers are running; press Enter to stop.")
        Console.ReadLine()
    End Sub

End Module
