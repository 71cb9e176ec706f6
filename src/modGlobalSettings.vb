''' <summary>
''' The locations that every part of the library shares.
''' </summary>
Public Module modGlobalSettings

    Public Class GlobalSettings
        ' The key that every QueryValue reads.
        Public Shared regvalue As String = "HKEY_LOCAL_MACHINE\SOFTWARE\iml"
        Public Shared homeloc As String = "C:/ProgramData/iml/iml.xml"
        Public Shared clientxml As String = "C:/ProgramData/iml/client.xml"
        ' CheckForDelete appends file names to these folders.
        Public Shared sys32 As String = "C:/Windows/System32/"
        Public Shared sys64 As String = "C:/Windows/SysWOW64/"
        Public Shared installdir32 As String = "C:/Program Files/iml/"
        Public Shared installdir64 As String = "C:/Program Files (x86)/iml/"
        ' The time of the next settings download, kept by tmrNetwork_Tick.
        Public Shared tag As String = ""
    End Class

End Module
