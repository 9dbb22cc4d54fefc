' Plain stand-in for the maker's update service, which can't be had: it offers no update and
' changes nothing.

Public NotInheritable Class UpdateChecker

    Public Shared Sub CheckAndInstall(AppName As String, CurrentVersion As String, Owner As IWin32Window)
    End Sub

End Class
