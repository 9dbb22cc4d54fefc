''' <summary>
''' Under Mono on Linux, ImageMagick's native library carries its own copy of GLib. Once GDI+ has
''' loaded the system's GLib, the native library's calls into GLib would reach the system's copy
''' and abort the process, so it is loaded beforehand bound to its own symbols.
''' </summary>
Friend Module NativeLibraries

    Private Const RTLD_NOW As Integer = 2
    Private Const RTLD_DEEPBIND As Integer = 8

    Private Declare Function dlopen Lib "libdl.so.2" (File As String, Mode As Integer) As IntPtr

    Friend Sub BindMagickToItself()
        If Environment.OSVersion.Platform <> PlatformID.Unix Then Return
        Dim Arch As String = If(Runtime.InteropServices.RuntimeInformation.ProcessArchitecture = Runtime.InteropServices.Architecture.Arm64, "arm64", "x64")
        dlopen(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, $"libMagick.Native-Q8-{Arch}.dll.so"), RTLD_NOW Or RTLD_DEEPBIND)
    End Sub

End Module
