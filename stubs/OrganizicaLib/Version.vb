' Working replacement for the maker's OrganizicaLib, which can't be had: the library's version.

Public NotInheritable Class Version

    ''' <summary>
    ''' This library's own assembly version, as text.
    ''' </summary>
    Public Shared Function GetLibraryVersion() As String
        Return GetType(Version).Assembly.GetName().Version.ToString()
    End Function

End Class
