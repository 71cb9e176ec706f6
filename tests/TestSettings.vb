' The tests share the registry key, GlobalSettings and the working folder, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestSettings

    ''' <summary>
    ''' Starts a test in a new, empty working folder holding C:/ProgramData/iml, with only the given
    ''' name and value pairs under the product's registry key.
    ''' </summary>
    Sub ResetMachine(ByVal ParamArray namesAndValues() As String)
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "libBIMLClient-tests", Guid.NewGuid().ToString("N"))).FullName
        Directory.CreateDirectory("C:/ProgramData/iml")
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\iml", False)
        For i As Integer = 0 To namesAndValues.Length - 1 Step 2
            Microsoft.Win32.Registry.SetValue(GlobalSettings.regvalue, namesAndValues(i), namesAndValues(i + 1))
        Next
    End Sub

    Sub WriteSettings(ByVal strPath As String, ByVal strSections As String)
        File.WriteAllText(strPath, "<config>" & strSections & "</config>")
    End Sub

End Module
