' Stand-in for the automation types of Internet Explorer (SHDocVw), a host program that is not
' here: only the shape that clsInternetExplorer uses. There is no COM under Mono, so nothing
' creates them.
Namespace SHDocVw

    Public Interface ShellWindows
        Inherits IEnumerable
    End Interface

    Public Interface InternetExplorer
        ReadOnly Property FullName As String
        ReadOnly Property LocationName As String
        ReadOnly Property LocationURL As String
        Sub Navigate(ByVal URL As String)
    End Interface

End Namespace
