' Working replacement for the maker's OrganizicaLib, which can't be had: per-user saved settings.
Imports Microsoft.Win32

''' <summary>
''' String settings kept for the current user under Software\CompanyName\AppName in the registry
''' (Mono keeps its registry in the user's home folder).
''' </summary>
Public Class SystemRegistry

    Private ReadOnly KeyPath As String

    Public Sub New(AppName As String, CompanyName As String)
        KeyPath = $"Software\{CompanyName}\{AppName}"
    End Sub

    ''' <summary>
    ''' A key never written reads as Nothing.
    ''' </summary>
    Public Property Value(Key As String) As String
        Get
            Using AppKey As RegistryKey = Registry.CurrentUser.OpenSubKey(KeyPath)
                Return AppKey?.GetValue(Key)?.ToString()
            End Using
        End Get
        Set(NewValue As String)
            Using AppKey As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyPath)
                AppKey.SetValue(Key, NewValue)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Removes the application's key with all its values; nothing happens when there is none.
    ''' </summary>
    Public Sub DeleteApp()
        Registry.CurrentUser.DeleteSubKeyTree(KeyPath, False)
    End Sub

End Class
